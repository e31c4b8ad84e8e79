Imports System.Data.SqlClient
Public Class DBModule

    Private Const REG_CLIENT_SETTINGS As String = "Software\FennoVik, Inc.\Remote Backup\Settings"
    Private Const REG_CLIENT_SETTINGS_64 As String = "SOFTWARE\Wow6432Node\FennoVik, Inc.\Remote Backup\Settings"

    Public gConnectionString As String
    ''' <summary>
    ''' Every method shares this single connection. DB_Open reuses the same object and replaces its
    ''' connection string.
    ''' </summary>
    Public DB_SQL_Connection As New SqlConnection
    Private mytransaction As SqlTransaction
    ''' <summary>
    ''' Shared by the three *RecordstoDB wrappers, which reset it on each call.
    ''' </summary>
    Private AffectedRows As Integer = 0

    ''' <summary>
    ''' Builds the connection string and opens the shared connection. Returns True only once Open
    ''' succeeds. A SqlException is written to the log and gives False; any other exception reaches
    ''' the caller.
    ''' </summary>
    Public Function DB_Open(ByVal DB_Error_String As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Boolean

        Try

            If strUserName <> "" Then
                ' With persist security info=false, SqlClient drops the password from
                ' ConnectionString once the connection is open.
                gConnectionString = "Initial Catalog=" & strDBName & ";Data Source=" & strSerName & ";uid=" & strUserName & ";password=" & strPassword & ";persist security info=false;"
            Else
                gConnectionString = "Initial Catalog=" & strDBName & ";Data Source=" & strSerName & ";integrated security=SSPI;persist security info=false;"
            End If

            'Check whether the state of  connection is open ,if yes close it.

            If (DB_SQL_Connection.State = ConnectionState.Open) Then
                DB_Close()
            End If

            DB_SQL_Connection.ConnectionString = gConnectionString


            'open connection if close
            Me.DB_SQL_Connection.Open()
            Return True
        Catch ex As SqlException
            Dim strError As String = ""
            Dim iIndex As Integer = 0

            'Display error from an exception object.
            For iIndex = 0 To ex.Errors.Count - 1
                ' In Visual Basic "\n" is a backslash and an n, not a line break, so every entry
                ' stays on one line.
                strError = strError & "Index #" & CStr(iIndex) & "\n" & "Error: " & _
                ex.Errors(iIndex).ToString() & "\n"
            Next iIndex
            'errror detials
            DB_Error_String = strError
            LogEntry("Error on DB_Open : " & ex.Message.ToString())
            Return False
        End Try
    End Function

    Public Sub DB_Close()
        'Close connection
        Me.DB_SQL_Connection.Close()
    End Sub
    Public Sub DB_Begin_Transaction()
        ' The connection must already be open. While this transaction is pending, SqlClient
        ' rejects any command on this connection whose Transaction is not set, so every command
        ' here sets it.
        mytransaction = DB_SQL_Connection.BeginTransaction(IsolationLevel.ReadCommitted)


    End Sub
    Public Sub DB_Commit()
        ' Needs an earlier DB_Begin_Transaction; until then mytransaction is Nothing.
        mytransaction.Commit()
    End Sub
    Public Sub DB_RollBack()
        mytransaction.Rollback()
    End Sub
    Public Function AppendBS(ByVal strA As String) As String
        On Error Resume Next
        ' For example "C:\App" becomes "C:\App\", and "C:\App\" is returned unchanged. An empty
        ' string becomes "\".
        If Right(strA, 1) <> "\" Then
            AppendBS = strA & "\"
        Else
            AppendBS = strA
        End If
    End Function



    ''' <summary>
    ''' Appends one line to DBModule.log in the program's directory. On Error Resume Next means a
    ''' failed write never reaches the caller, so logging cannot hide the original database error.
    ''' </summary>
    Public Function LogEntry(ByRef sLine As String)
        On Error Resume Next
        Dim strFileName As String
        Dim iFn As String
        Dim logtext As String

        strFileName = AppendBS(My.Application.Info.DirectoryPath) & "DBModule" & ".log"

        iFn = FreeFile()
        ' Dir returns "" when the file does not exist, so the first entry creates it.
        If Dir(strFileName) = "" Then
            FileOpen(CInt(iFn), strFileName, OpenMode.Output)
        Else
            FileOpen(CInt(iFn), strFileName, OpenMode.Append)
        End If

        ' Each line is date, tab, time, tab, ":", tab, message.
        logtext = Today & vbTab & TimeOfDay & vbTab & ":" & vbTab & sLine

        PrintLine(CInt(iFn), logtext)
        FileClose(CInt(iFn))
    End Function




    ''----------------------------------------------------------------------------------
    ''Method           :   DB_Execute_Non_Query
    ''Parameters       :   DB_SP_Name
    ''                     DB_Total_Parameters
    ''                     DB_Error_String
    ''                     DB_Param_Array()
    ''
    ''Return Type      :   Integer
    ''Date,Time created:   
    ''Date,Time Modified: 
    ''Function         :   This procedue executes Insert, Update and
    ''                     Delete queries.
    ''----------------------------------------------------------------------------------
    Public Function DB_Execute_Non_Query(ByVal DB_SP_Name As String, ByVal DB_Total_Parameters As Integer, ByVal DB_Error_String As String, ByVal DB_Param_Array() As System.Data.SqlClient.SqlParameter) As Integer


        'set COMMAND object proiperties
        Dim DB_SQL_Command As System.Data.SqlClient.SqlCommand = New SqlCommand()

        DB_SQL_Command.Connection = DB_SQL_Connection
        ' Fifteen seconds, half the SqlClient default of thirty. Longer statements fail with a
        ' timeout SqlException.
        DB_SQL_Command.CommandTimeout = 15
        DB_SQL_Command.Transaction = mytransaction
        ' DB_SP_Name is run as SQL text, not as a procedure name.
        DB_SQL_Command.CommandType = CommandType.Text
        DB_SQL_Command.CommandText = DB_SP_Name
        'clear parameter
        DB_SQL_Command.Parameters.Clear()
        Dim Param_Count As Integer
        Dim RecordsAffected As Integer
        Dim strError As String
        Dim iIndex As Integer
        'add parameters
        If DB_Total_Parameters > 0 Then
            ' DB_Total_Parameters must not exceed the array length. A SqlParameter can belong to
            ' only one command's collection at a time.
            For Param_Count = 0 To DB_Total_Parameters - 1
                DB_SQL_Command.Parameters.Add(DB_Param_Array(Param_Count))
            Next
        End If
        'execute command
        Try
            ' ExecuteNonQuery also returns -1 for statements that are not INSERT, UPDATE or
            ' DELETE.
            RecordsAffected = DB_SQL_Command.ExecuteNonQuery()
            'dispose command object
            DB_SQL_Command.Dispose()
            DB_Error_String = ""
            Return RecordsAffected

        Catch ex As SqlException
            strError = ""


            'Display error from an exception object.
            For iIndex = 0 To ex.Errors.Count - 1
                strError = strError & "Index #" & CStr(iIndex) & "\n" & "Error: " & _
                ex.Errors(iIndex).ToString() & "\n"
            Next iIndex
            'errror detials
            DB_Error_String = strError
            ' -1 tells callers the statement failed; the details are in the log.
            RecordsAffected = -1
            LogEntry("Error on DB_Execute_Non_Query : " & ex.Message.ToString())
            Return RecordsAffected
        Finally
            DB_SQL_Command.Dispose()
        End Try


    End Function
    ''----------------------------------------------------------------------------------
    ''Method           :   DB_Execute_Query_Scalar
    ''Parameters       :   DB_SP_Name
    ''                     DB_Total_Parameters
    ''                     DB_Error_String
    ''                     DB_Param_Array()
    ''
    ''Return Type      :   String
    ''Date,Time created:   09-08-2006
    ''Date,Time Modified: 
    ''Function         :   This procedure returns a single value from the database.
    ''----------------------------------------------------------------------------------
    Public Function DB_Execute_Query_Scalar(ByVal DB_SP_Name As String, ByVal DB_Total_Parameters As Integer, ByVal DB_Error_String As String, ByVal DB_Param_Array() As System.Data.SqlClient.SqlParameter) As String

        'set COMMAND object proiperties
        Dim DB_SQL_Command As System.Data.SqlClient.SqlCommand = New SqlCommand()
        Dim strError As String
        Dim iIndex As Integer
        Try
            Dim DB_Response As String
            Dim Param_Count As Integer

            DB_SQL_Command.Connection = DB_SQL_Connection
            DB_SQL_Command.CommandTimeout = 15
            DB_SQL_Command.Transaction = mytransaction
            DB_SQL_Command.CommandType = CommandType.Text
            DB_SQL_Command.CommandText = DB_SP_Name

            'add parameters
            If DB_Total_Parameters > 0 Then
                For Param_Count = 0 To DB_Total_Parameters - 1
                    DB_SQL_Command.Parameters.Add(DB_Param_Array(Param_Count))
                Next
            End If
            'execute command
            Dim DB_Value As Object = DB_SQL_Command.ExecuteScalar()
            ' A database NULL is returned as Nothing, as for a query that returns no row.
            DB_Response = If(IsDBNull(DB_Value), Nothing, CType(DB_Value, String))
            DB_Error_String = ""
            Return DB_Response

        Catch ex As SqlException
            strError = ""
            'Display error from an exception object.
            For iIndex = 0 To ex.Errors.Count - 1
                strError = strError & "Index #" & CStr(iIndex) & "\n" & "Error: " & _
                ex.Errors(iIndex).ToString() & "\n"
            Next iIndex
            ' Failure returns the literal text "Error", which a caller cannot tell apart from a
            ' stored value "Error".
            Dim DB_Response As String = "Error"
            DB_Error_String = strError
            LogEntry("Error on DB_Execute_Query_Scalar : " & ex.Message.ToString())
            Return DB_Response
        Finally
            DB_SQL_Command.Dispose()
        End Try
    End Function
    ''----------------------------------------------------------------------------------
    ''Method           :   DB_Execute_Non_Query_Delete
    ''Parameters       :   DB_SP_Name
    ''                     DB_Total_Parameters
    ''                     DB_Error_String
    ''                     DB_Param_Array()
    ''
    ''Return Type      :   Integer
    ''Date,Time created:   09-08-2006 
    ''Date,Time Modified: 
    ''Function         :   This procedue Delete queries.
    ''----------------------------------------------------------------------------------
    Public Function DB_Execute_Non_Query_Delete(ByVal DB_SP_Name As String, ByVal DB_Total_Parameters As Integer, ByVal DB_Error_String As String, ByVal DB_Param_Array() As System.Data.SqlClient.SqlParameter) As Integer


        'set COMMAND object proiperties
        Dim RecordsAffected As Integer = 0
        Dim DB_SQL_Command As System.Data.SqlClient.SqlCommand = New SqlCommand()

        DB_SQL_Command.Connection = DB_SQL_Connection
        DB_SQL_Command.CommandTimeout = 15
        DB_SQL_Command.Transaction = mytransaction

        DB_SQL_Command.CommandType = CommandType.Text
        DB_SQL_Command.CommandText = DB_SP_Name
        'add parameters
        If DB_Total_Parameters > 0 Then
            Dim Param_Count As Integer

            For Param_Count = 0 To DB_Total_Parameters - 1
                DB_SQL_Command.Parameters.Add(DB_Param_Array(Param_Count))
            Next
        End If
        'execute command
        Try
            RecordsAffected = DB_SQL_Command.ExecuteNonQuery()
            'dispose command object
            DB_SQL_Command.Dispose()
            DB_Error_String = ""
            Return RecordsAffected

        Catch ex As SqlException
            Dim strError As String = ""
            Dim iIndex As Integer = 0

            'Display error from an exception object.
            For iIndex = 0 To ex.Errors.Count - 1
                strError = strError & "Index #" & CStr(iIndex) & "\n" & "Error: " & _
                ex.Errors(iIndex).ToString() & "\n"

            Next iIndex
            'errror detials
            DB_Error_String = strError
            RecordsAffected = -1

            ' SQL Server error 547 is a constraint conflict, typically a row that other rows still
            ' reference.
            If ex.Number = 547 Then
                LogEntry("Error on DB_Execute_Non_Query_Delete : Cannot delete this record." & vbCrLf & " First remove dependencies...")
            Else
                LogEntry("Error on DB_Execute_Non_Query_Delete : " & ex.Message.ToString())
            End If

            Return RecordsAffected
        Finally
            DB_SQL_Command.Dispose()
        End Try
    End Function

    ''----------------------------------------------------------------------------------------------
    ''Method           :   DB_Execute_Query_Reader
    ''Parameters       :   DB_SP_Name
    ''                     DB_Total_Parameters
    ''                     DB_Error_String
    ''                     DB_Param_Array()
    ''
    ''Return Type      :   SqlDataReader
    ''Date,Time created:   09-08-2006 
    ''Date,Time Modified: 
    ''Function         :   This procedue executes SELECT queries.
    ''----------------------------------------------------------------------------------------------
    Public Function DB_Execute_Query_Reader(ByVal DB_SP_Name As String, ByVal DB_Total_Parameters As Integer, ByVal DB_Error_String As String, ByVal DB_Param_Array() As System.Data.SqlClient.SqlParameter) As SqlDataReader

        'set COMMAND object proiperties
        Dim DB_SQL_Command As System.Data.SqlClient.SqlCommand = New SqlCommand()
        Dim strError As String
        Dim iIndex As Integer
        Try
            Dim DB_SQL_DataReader As SqlDataReader
            Dim Param_Count As Integer

            DB_SQL_Command.Connection = DB_SQL_Connection
            DB_SQL_Command.CommandTimeout = 15
            DB_SQL_Command.Transaction = mytransaction
            ' Unlike the other Execute methods, this one treats DB_SP_Name as a stored procedure
            ' name.
            DB_SQL_Command.CommandType = CommandType.StoredProcedure
            DB_SQL_Command.CommandText = DB_SP_Name

            'add parameters
            If DB_Total_Parameters > 0 Then
                For Param_Count = 0 To DB_Total_Parameters - 1
                    DB_SQL_Command.Parameters.Add(DB_Param_Array(Param_Count))
                Next
            End If
            'execute command
            DB_SQL_DataReader = DB_SQL_Command.ExecuteReader(CommandBehavior.Default)
            'return data reader object
            DB_Error_String = ""
            Return DB_SQL_DataReader

        Catch ex As SqlException
            strError = ""
            'Display error from an exception object.
            For iIndex = 0 To ex.Errors.Count - 1
                strError = strError & "Index #" & CStr(iIndex) & "\n" & "Error: " & _
                ex.Errors(iIndex).ToString() & "\n"
            Next iIndex
            Dim DB_SQL_DataReader As SqlDataReader = Nothing
            DB_Error_String = strError
            ' Logs the formatted error list rather than ex.Message.
            LogEntry("Error on DB_Execute_Query_Reader : " & DB_Error_String.ToString())
            Return DB_SQL_DataReader
        Finally
            DB_SQL_Command.Dispose()
        End Try
    End Function
    ''----------------------------------------------------------------------------------
    ''Method           :   InsertRecordstoDB
    ''Parameters       :   strQuery
    ''
    ''Return Type      :   Integer
    ''Date,Time created:   
    ''Date,Time Modified: 
    ''Function         :   This procedue inserts  the records into the table. 
    ''                     
    ''----------------------------------------------------------------------------------

    Public Function InsertRecordstoDB(ByVal strQuery As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Integer
        ' Reset first so that a failed DB_Open returns 0, while a failed statement returns -1. For
        ' example, an open failure gives 0, a rejected query gives -1, and an update of three rows
        ' gives 3.
        AffectedRows = 0
        Try
            If DB_Open("open", strDBName, strSerName, strUserName, strPassword) Then
                ' This one-element array holds Nothing. Because a count of 0 is passed, it is
                ' never read.
                Dim DB_Params(0) As System.Data.SqlClient.SqlParameter
                AffectedRows = DB_Execute_Non_Query(strQuery, 0, "", DB_Params)
                DB_Close()
            End If
            Return AffectedRows
        Catch ex As Exception

            ' Any non-SQL exception is swallowed: the connection is closed and the current AffectedRows is
            ' returned.
            DB_Close()
            Return AffectedRows
        End Try

    End Function

    ''-------------------------------------------------------------------------------------------------------
    ''Method           :   UpdateRecordstoDB
    ''Parameters       :   strQuery
    ''
    ''Return Type      :   Integer
    ''Date,Time created:   
    ''Date,Time Modified: 
    ''Function         :   This procedue Updates  the records into the table. 
    ''                     
    ''-------------------------------------------------------------------------------------------------------
    Public Function UpdateRecordstoDB(ByVal strQuery As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Integer
        ' Same flow as InsertRecordstoDB: 0 when the open fails, -1 when the statement fails.
        AffectedRows = 0
        Try
            If DB_Open("open", strDBName, strSerName, strUserName, strPassword) Then
                Dim DB_Params(0) As System.Data.SqlClient.SqlParameter
                AffectedRows = DB_Execute_Non_Query(strQuery, 0, "", DB_Params)
                DB_Close()
            End If

            Return AffectedRows
        Catch ex As Exception
            DB_Close()
            Return AffectedRows
        End Try

    End Function
    ''----------------------------------------------------------------------------------
    ''Method           :   DeleteRecordstoDB
    ''Parameters       :   strQuery
    ''
    ''Return Type      :   Integer
    ''Date,Time created:   
    ''Date,Time Modified: 
    ''Function         :   This procedue deletes  the records into the table. 
    ''                     
    ''----------------------------------------------------------------------------------

    Public Function DeleteRecordstoDB(ByVal strQuery As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Integer
        AffectedRows = 0
        Try
            If DB_Open("open", strDBName, strSerName, strUserName, strPassword) Then
                Dim DB_Params(0) As System.Data.SqlClient.SqlParameter
                ' Goes through the delete variant so that constraint conflicts get their own log
                ' message.
                AffectedRows = DB_Execute_Non_Query_Delete(strQuery, 0, "", DB_Params)
                DB_Close()
            End If

            Return AffectedRows
        Catch ex As Exception
            DB_Close()
            Return AffectedRows
        End Try

    End Function

End Class
