' Builds ADO.NET connections, commands and data adapters for one of three providers, ODBC, the SQL
' Server client or OLE DB. It returns them through the provider-neutral IDbConnection, IDbCommand
' and IDbDataAdapter interfaces. The shared Provider and ConnectionString fields hold process-wide
' settings that PrepareAll reads, so both must be assigned before any data call that goes through
' it. PrepareAll combines the factories to hand back an opened connection with a command bound to
' it.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Public Enum EnumProviders
    ODBC
    SQLClient
    OLEDB
End Enum

Public Class DBConnection
    ''' <summary>
    ''' Shared by every caller in the process; changing it redirects all later PrepareAll calls.
    ''' </summary>
    Public Shared Provider As EnumProviders
    Public Shared ConnectionString As String
    Public Shared ReaderCommandBehavior As CommandBehavior


    Public Shared Function GetCommand(ByVal provider As EnumProviders) As IDbCommand
        Select Case provider
            Case EnumProviders.ODBC
                Return New System.Data.Odbc.OdbcCommand
            Case EnumProviders.SQLClient
                Return New System.Data.SqlClient.SqlCommand
            Case EnumProviders.OLEDB
                Return New System.Data.OleDb.OleDbCommand
            ' Reached only when an integer outside the three enum members is cast to
            ' EnumProviders; such a value gets an OLE DB object.
            Case Else
                Return New System.Data.OleDb.OleDbCommand
        End Select
    End Function

    Public Shared Function GetConnection(ByVal provider As EnumProviders) As IDbConnection
        Select Case provider
            Case EnumProviders.ODBC
                Return New System.Data.Odbc.OdbcConnection
            Case EnumProviders.SQLClient
                Return New System.Data.SqlClient.SqlConnection
            Case EnumProviders.OLEDB
                Return New System.Data.OleDb.OleDbConnection
            Case Else
                Return New System.Data.OleDb.OleDbConnection
        End Select
    End Function

    Public Shared Function GetConnection(ByVal strConnString As String, ByVal provider As EnumProviders) As IDbConnection
        Dim conn As IDbConnection
        conn = GetConnection(provider)
        ' The connection is returned unopened; opening is left to the caller, as PrepareAll does.
        conn.ConnectionString = strConnString
        Return conn
    End Function

    Public Shared Function GetAdapter(ByVal provider As EnumProviders) As IDbDataAdapter
        Select Case provider
            Case EnumProviders.ODBC
                Return New System.Data.Odbc.OdbcDataAdapter
            Case EnumProviders.SQLClient
                Return New System.Data.SqlClient.SqlDataAdapter
            Case EnumProviders.OLEDB
                Return New System.Data.OleDb.OleDbDataAdapter
            Case Else
                Return New System.Data.OleDb.OleDbDataAdapter
        End Select
    End Function

    ''' <summary>
    ''' Both arguments are ByRef outputs, and whatever they held is replaced. The connection is
    ''' opened here, so the caller owns both objects and must dispose them. If Open throws, conn and
    ''' cmd are already assigned, so the caller's Finally can still dispose them.
    ''' </summary>
    Public Shared Sub PrepareAll(ByRef cmd As IDbCommand, ByRef conn As IDbConnection)
        conn = GetConnection(ConnectionString, Provider)
        cmd = GetCommand(Provider)
        cmd.Connection = conn
        conn.Open()
    End Sub

End Class
