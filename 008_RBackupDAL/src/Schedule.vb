' Reads schedule rows from the Schedule table joined to SetNames. The GetSchedule overloads return
' only schedules that are due, while GetSchedules returns all joined rows with both tables'
' columns. Each method opens its own connection through DBConnection.PrepareAll, fills a DataSet
' through the adapter and takes its first table. The connection and command are disposed in
' Finally, and errors are rethrown to the caller after that cleanup. The due-date filter is
' embedded as text built from Today, and the string overload of GetSchedule chooses its literal
' form.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Globalization
Public Class Schedule

    ''' <summary>
    ''' Returns schedules whose SetNameID has a match in SetNames, since the inner join drops
    ''' unmatched rows. Frequency must not be 4, and SetDate must be today or earlier. Rows are
    ''' sorted by StartTime, then by SetNameID, so rows with equal start times come back in a fixed
    ''' order.
    ''' </summary>
    Public Shared Function GetSchedule() As DataTable
        Dim da As IDbDataAdapter, cmd As IDbCommand, conn As IDbConnection, DA_Access As New DataAccess()
        conn = Nothing
        cmd = Nothing
        Dim dt As DataTable = Nothing
        Dim ds As DataSet

        Try
            DBConnection.PrepareAll(cmd, conn)
            cmd.CommandType = CommandType.Text
            ' The #...# delimiters are the Access date literal form. Today is turned into text
            ' in month-first order, independent of the current culture.
            cmd.CommandText = "SELECT Schedule.* FROM Schedule Inner Join SetNames  ON Schedule.SetNameID=SetNames.ID Where Schedule.Frequency <> 4 and  Schedule.SetDate <= #" & Today.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "# Order By Schedule.StartTime, Schedule.SetNameID"
            da = DA_Access.GetAdapter(DBConnection.Provider)
            da.SelectCommand = cmd
            dt = New DataTable
            ds = New DataSet
            da.Fill(ds)
            dt = ds.Tables(0)
        Catch exp As Exception
            ' Throw without an argument keeps the original stack trace; the Finally block still
            ' disposes the connection and command as the exception leaves.
            Throw
        Finally
            If Not (conn Is Nothing) Then
                conn.Dispose()
            End If
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try
        Return dt
    End Function


    Public Shared Function GetSchedules() As DataTable
        Dim da As IDbDataAdapter, cmd As IDbCommand, conn As IDbConnection, DA_Access As New DataAccess()
        conn = Nothing
        cmd = Nothing
        Dim dt As DataTable = Nothing
        Dim ds As DataSet

        Try
            DBConnection.PrepareAll(cmd, conn)
            cmd.CommandType = CommandType.Text
            ' No date or frequency filter is applied here. Every schedule that has a matching set
            ' is returned, with the SetNames columns first.
            cmd.CommandText = "SELECT SetNames.*,Schedule.* FROM SetNames INNER JOIN Schedule ON SetNames.ID = Schedule.SetNameID"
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
        ' Unlike GetSchedule, this returns a copy: a new table with the same schema and rows,
        ' detached from the DataSet that was filled.
        Return dt.Copy()
    End Function

    ''' <summary>
    ''' strDBType picks the date literal. "1" compares SetDate against a quoted yyyyMMdd string. Any
    ''' other value, including Nothing, uses the #MM/dd/yyyy# form of the parameterless overload.
    ''' </summary>
    Public Shared Function GetSchedule(ByVal strDBType As String) As DataTable
        Dim da As IDbDataAdapter, cmd As IDbCommand, conn As IDbConnection, DA_Access As New DataAccess()
        conn = Nothing
        cmd = Nothing
        Dim dt As DataTable = Nothing
        Dim ds As DataSet

        Try
            DBConnection.PrepareAll(cmd, conn)

            cmd.CommandType = CommandType.Text
            If strDBType = "1" Then
                ' The eight-digit year-month-day text has a fixed width with the most significant
                ' part first. A text comparison against SetDate values stored in the same form
                ' therefore orders them by date.
                cmd.CommandText = "SELECT Schedule.* FROM Schedule Inner Join SetNames  ON Schedule.SetNameID=SetNames.ID Where Schedule.Frequency <> 4 and  Schedule.SetDate <= '" & Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "' Order By Schedule.StartTime, Schedule.SetNameID"
            Else
                cmd.CommandText = "SELECT Schedule.* FROM Schedule Inner Join SetNames  ON Schedule.SetNameID=SetNames.ID Where Schedule.Frequency <> 4 and  Schedule.SetDate <= #" & Today.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "# Order By Schedule.StartTime, Schedule.SetNameID"
            End If

            da = DA_Access.GetAdapter(DBConnection.Provider)
            da.SelectCommand = cmd
            dt = New DataTable
            ds = New DataSet
            da.Fill(ds)
            dt = ds.Tables(0)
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
        Return dt
    End Function
End Class
