' Wraps a backup-configuration database behind one class that builds SQL text and opens its own
' connection for each call, using SQL Server, OLE DB or ODBC classes chosen by the Provider
' property. Most data methods follow the same path: PrepareAll creates and opens a
' provider-specific connection and command from Provider and ConnectionString and stores the
' connection in the public Conn field; the method then binds text values through AddParameter,
' executes, and disposes Conn in Finally. Methods that return an IDataReader leave their
' connection open under CommandBehavior.CloseConnection, so the caller releases it by closing the
' reader. Most failures are caught and handed to GenericExceptionHandler, which appends a line to
' the file at ErrorLogPath, and the method then returns its type's default value.
' IncludeExcludeFile combines the BackupSet helpers to climb parent directories before it inserts
' or updates a row.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Data.Common
Imports System.Collections
Imports System.IO

''' <summary>
''' This is the main class in the RBackupDAL. All of the functionality is in here. You create an instance of it and call methods.
''' You must set the Provider, ConnectionString and BUSetID before calling any of the methods.
''' You also need to set the ErrorLogPath and RBackupDALVersion if you want to log errors from this class.
''' </summary>
Public Class DataAccess
    ''' <summary>
    ''' Each PrepareAll(cmd, Conn) call reassigns this field, so it only refers to the connection of
    ''' the most recent call. Most methods dispose it in Finally. A later call replaces it while a
    ''' reader returned earlier still holds its own connection, so code outside the class must not
    ''' expect Conn to stay open between calls.
    ''' </summary>
    Public Conn As IDbConnection = Nothing
    ''' <summary>
    ''' CreateBackupsetPluginTable gives this an empty seven-column schema and PopulateAddedPlugins
    ''' replaces it with the set's stored plugin rows. InsertPlugins takes its table as an argument
    ''' rather than reading this field.
    ''' </summary>
    Public dtPlugin As DataTable = Nothing
    Dim _conn As IDbConnection
    Dim _connString As String
    Dim _provider As EnumProviders
    Dim _buSetId As Int32
    Dim _buSetName As String
    Dim _commandBehavior As System.Data.CommandBehavior
    Private _errorlogPath As String
    Private _version As String

    ''' <summary>
    ''' The enum EnumProviders is in RBConst.vb
    ''' </summary>
    Public Property Provider() As EnumProviders
        Get
            Return _provider
        End Get
        Set(ByVal Value As EnumProviders)
            ' This value decides which ADO.NET classes GetCommand, GetConnection and GetAdapter
            ' create, and whether AddParameter returns named or '?' placeholders, so it has to
            ' match the driver that ConnectionString is written for.
            _provider = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or get the connection string.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _connString
        End Get
        Set(ByVal Value As String)
            ' PrepareAll reads this on every call, so a change takes effect from the next method
            ' call; connections already handed out with a reader keep the old string.
            _connString = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or get how data readers get created.
    ''' </summary>
    ''' <value>CommandBehavior</value>
    ''' <returns>CommandBehavior</returns>
    Public Property ReaderCommandBehavior() As System.Data.CommandBehavior
        Get
            Return _commandBehavior
        End Get
        Set(ByVal Value As System.Data.CommandBehavior)
            _commandBehavior = Value
        End Set
    End Property

    ''' <summary>
    ''' Set to the ID of the backup set before calling any methods (when appropriate).
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    Public Property BUSetID() As Int32
        Get
            Return _buSetId
        End Get
        Set(ByVal Value As Int32)
            ' Only InsertPlugins and PopulateAddedPlugins read this value, as the SetNameID of the
            ' rows they touch; the other methods take the set ID as an argument.
            _buSetId = Value
        End Set
    End Property

    ''' <summary>
    ''' Set/get to or from the RBackupDAL.
    ''' </summary>
    Public Property BUSetName() As String
        Get
            Return _buSetName
        End Get
        Set(ByVal Value As String)
            _buSetName = Value
        End Set
    End Property

    ''' <summary>
    ''' Set/get to or from the RBackupDAL.
    ''' </summary>
    Public Property ErrorLogPath() As String
        Get
            Return _errorlogPath
        End Get
        Set(ByVal Value As String)
            ' WriteLog opens this path in append mode for every logged failure and creates the
            ' file when it is missing. If it is empty or Nothing, the FileStream constructor
            ' throws inside the Catch block, and that exception reaches the caller instead of
            ' being logged.
            _errorlogPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Set/Get from the RBackupDAL.
    ''' </summary>
    Public Property RBackupDALVersion() As String
        Get
            Return _version
        End Get
        Set(ByVal Value As String)
            ' Written as the second tab-separated field of each log line.
            _version = Value
        End Set
    End Property

    ''' <param name="provider">Sets the IDbCommand to the appropriate ADO .NET type for Microsoft SQL Server</param>
    ''' <returns>Returns a type that implements IDbCommand</returns>
    Shared Function GetCommand(ByVal provider As EnumProviders) As IDbCommand
        ' Maps the enum to the matching ADO.NET command class. Any value outside the three named
        ' cases falls back to OLE DB, the same fallback GetConnection and GetAdapter use, so
        ' command, connection and adapter always come from one provider.
        Select Case (provider)
            Case EnumProviders.ODBC
                Return New System.Data.Odbc.OdbcCommand()
            Case EnumProviders.SQLClient
                Return New System.Data.SqlClient.SqlCommand()
            Case EnumProviders.OLEDB
                Return New System.Data.OleDb.OleDbCommand()
            Case Else
                Return New System.Data.OleDb.OleDbCommand
        End Select
    End Function

    ''' <param name="provider">Sets the IDbConnection to the appropriate ADO .NET type for Microsoft SQL Server</param>
    ''' <returns>Returns a type that implements IDbConnection</returns>
    Shared Function GetConnection(ByVal provider As EnumProviders) As IDbConnection
        ' Returns an unopened connection with no connection string; the overload below sets the
        ' string and PrepareAll opens it.
        Select Case (provider)
            Case EnumProviders.ODBC
                Return New System.Data.Odbc.OdbcConnection
            Case EnumProviders.SQLClient
                Return New System.Data.SqlClient.SqlConnection()
            Case EnumProviders.OLEDB
                Return New System.Data.OleDb.OleDbConnection
            Case Else
                Return New System.Data.OleDb.OleDbConnection
        End Select
    End Function

    ''' <summary>
    ''' Returns an IDbConnection for the specified connection string
    ''' </summary>
    ''' <param name="strConnString">Connection string</param>
    ''' <param name="provider">The provider Microsoft SQL Server not ADO.NET data provider</param>
    ''' <returns>An IDbConnection</returns>
    Shared Function GetConnection(ByVal strConnString As String, ByVal provider As EnumProviders) As IDbConnection
        Dim newConn As IDbConnection = GetConnection(provider)
        newConn.ConnectionString = strConnString
        Return newConn
    End Function

    ''' <summary>
    ''' Returns an IDbDataAdaper for the specified provider
    ''' </summary>
    Shared Function GetAdapter(ByVal provider As EnumProviders) As IDbDataAdapter
        ' FillSchedule, FillDataset and PopulateAddedPlugins pair this adapter with a command from
        ' GetCommand. Both switch on the same Provider value, so their types match.
        Select Case (provider)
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
    ''' Gets the appropriate command and connection objects, sets the connectionstring from the DataAccess class instance.
    ''' Sets the command.connection and opens it.
    ''' </summary>
    Public Sub PrepareAll(ByRef cmd As IDbCommand, ByRef conn As IDbConnection)
        ' cmd and conn are ByRef, so callers that pass the Conn field end up with this new
        ' connection in it. Both are assigned before Open, so if Open throws, the caller's Finally
        ' still has a connection and a command to dispose. The connection comes back already open,
        ' so callers must not call Open again.
        conn = GetConnection(ConnectionString, Provider)
        cmd = GetCommand(Provider)
        cmd.Connection = conn
        conn.Open()
    End Sub

    ''' <summary>
    ''' Adds a text parameter to the command and returns the placeholder to use in the statement.
    ''' </summary>
    Private Function AddParameter(ByVal cmd As IDbCommand, ByVal value As String) As String
        Dim p As IDbDataParameter = cmd.CreateParameter()
        ' Names come from the current parameter count: a command's first call yields @p0, the next
        ' @p1, and so on. A command reused in a loop needs Parameters.Clear first, as
        ' IncludeExcludeFile and InsertPlugins do; otherwise numbering continues from the old
        ' count and the old values stay bound.
        Dim name As String = "@p" & cmd.Parameters.Count.ToString()
        p.ParameterName = name
        ' Every value is typed DbType.String whatever the target column, so only text columns are
        ' routed through this helper.
        p.DbType = DbType.String
        ' Nothing is stored as an empty string rather than a database null, so a missing text
        ' value never leaves NULL in the column.
        If value Is Nothing Then
            p.Value = String.Empty
        Else
            p.Value = value
        End If
        cmd.Parameters.Add(p)
        ' SqlClient binds by name, so the @pN name goes into the SQL. OLE DB and ODBC bind '?'
        ' marks by position, so every caller must call AddParameter in the same left-to-right
        ' order as its placeholders appear. VB evaluates concatenation operands left to right,
        ' which keeps that order. For example, InsertSet binds SetName, SQLInstanceName, SQLUser
        ' and SQLPass as @p0 to @p3, or as four '?' marks in that sequence.
        If Provider = EnumProviders.SQLClient Then
            Return name
        End If
        Return "?"
    End Function

#Region "RWBA_SetNames"
    ''' <summary>
    ''' Inserts a record in the SetNames Table
    ''' </summary>
    ''' <param name="SetID">ID of the Backup Set INTEGER</param>
    ''' <param name="SetName">Name of the Backup Set VARCHAR(50)</param>
    ''' <param name="BUType">Integer</param>
    Public Sub InsertSet(ByVal SetID As Integer, ByVal SetName As String, ByVal BUType As Integer, Optional ByVal intAutoSelect As Integer = 0, Optional ByVal SQLInstanceName As String = "", Optional ByVal SQLUser As String = "", Optional ByVal SQLPass As String = "")
        ' Inserts one SetNames row with an ID chosen by the caller; nothing here checks whether
        ' that ID already exists. A failure is logged and the method returns normally, so the
        ' caller cannot tell from the call whether the row was written.
        Dim cmd As IDbCommand = Nothing
        Dim strSql As String
        Const sProcName As String = "RBackupDAL.DataAccess.InsertSet"
        Try
            PrepareAll(cmd, Conn)
            ' The numeric columns are concatenated straight into the text, while the four string
            ' columns go through AddParameter, so names containing quotes are stored as typed. The
            ' optional SQL fields default to empty strings and are written as such.
            strSql = "INSERT INTO SetNames(ID,Name,BUType,AutoSelect, SQLInstance, SQLUser, SQLPass) " & _
                                 "VALUES(" & SetID & "," & AddParameter(cmd, SetName) & "," & BUType & "," & intAutoSelect & "," & AddParameter(cmd, SQLInstanceName) & "," & AddParameter(cmd, SQLUser) & "," & AddParameter(cmd, SQLPass) & ")"
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            ' Conn holds this call's connection because PrepareAll was given the field, so
            ' disposing it here closes the connection whether the INSERT succeeded or failed.
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Updates the Name and BUTtype in the SetNames Table
    ''' </summary>
    ''' <param name="SetID">ID of the Backup Set INTEGER</param>
    ''' <param name="SetName">Name of the Backup Set VARCHAR(50)</param>
    ''' <param name="BUType">Integer</param>
    Public Sub UpdateSet(ByVal SetID As Integer, ByVal SetName As String, ByVal BUType As Integer, ByVal AutoSelect As Integer, ByVal SQLInstance As String, ByVal SQLUser As String, ByVal SQLPass As String)
        Dim cmd As IDbCommand = Nothing
        Dim strSql As String
        Const sProcName As String = "RBackupDAL.DataAccess.UpdateSet"
        Try
            PrepareAll(cmd, Conn)
            ' [Name], BUType and AutoSelect are always written; the three SQL connection columns
            ' are touched only when SQLInstance is non-empty.
            strSql = "UPDATE SetNames Set [Name]=" & AddParameter(cmd, SetName) & ", BUType=" & BUType & ", AutoSelect=" & AutoSelect
            ' With an empty SQLInstance, the stored instance, user and password are kept. With a
            ' non-empty one, an empty SQLUser or SQLPass blanks that column with a literal ''
            ' instead of keeping the old value. For example, SQLInstance 'X', SQLUser 'u1' and
            ' SQLPass '' store 'X', 'u1' and an empty password.
            If SQLInstance <> "" Then
                strSql &= ", SQLInstance=" & AddParameter(cmd, SQLInstance)
                If SQLUser <> "" Then
                    strSql &= ", SQLUser=" & AddParameter(cmd, SQLUser)
                Else
                    strSql &= ", SQLUser=''"
                End If
                If SQLPass <> "" Then
                    strSql &= ", SQLPass=" & AddParameter(cmd, SQLPass)
                Else
                    strSql &= ", SQLPass=''"
                End If
            End If
            strSql &= " Where ID=" & SetID
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Updates the name of a set
    ''' </summary>
    ''' <param name="SetID">ID of the Backup Set INTEGER</param>
    ''' <param name="SetName">Name of the Backup Set VARCHAR(50)</param>
    Public Sub UpdateSetName(ByVal SetID As Integer, ByVal SetName As String)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.UpdateSetName"
        Try
            PrepareAll(cmd, Conn)
            ' Only the Name column changes and the ID stays, so Schedule and BackupSet rows that
            ' refer to the set by SetNameID remain linked.
            Dim strSql As String = "UPDATE SetNames Set Name=" & AddParameter(cmd, SetName) & " Where ID=" & SetID
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a Backup Set from the SetNames Table
    ''' </summary>
    ''' <param name="SetID">ID of the Backup Set INTEGER</param>
    Public Sub DeleteSet(ByVal SetID As Integer)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.DeleteSet"
        Try
            PrepareAll(cmd, Conn)
            ' Removes only the SetNames row. Schedule, BackupSet, BackupAudit and Catalog rows for
            ' the same ID are removed by their own Delete methods, which the caller runs
            ' separately.
            Dim strSql As String = "Delete From SetNames Where ID=" & SetID
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Gets the ID of a set from the SetNames Table
    ''' </summary>
    ''' <param name="SetName">Name of the Backup Set VARCHAR(50)</param>
    ''' <returns>Integer</returns>
    Public Function GetSetID(ByVal SetName As String) As Integer
        Dim cmd As IDbCommand = Nothing
        Dim dr As IDataReader = Nothing
        Dim SetID As Integer = 0
        Const sProcName As String = "RBackupDAL.DataAccess.GetSetID"
        Try
            PrepareAll(cmd, Conn)
            'will hide the vmware, Full Image Backup or hyper-v set
            cmd.CommandText = "Select ID From SetNames Where Name=" & AddParameter(cmd, SetName) & " AND [Name] NOT IN ('vmware','Full Image Backup','hyper-v')"
            ' CloseConnection ties the connection to this reader, and the Finally both closes the
            ' reader and disposes Conn, so nothing stays open after the return.
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            ' If several rows share the name, the loop keeps the ID of the last one read. With no
            ' match, one of the three reserved names, or a failure, the result stays 0, so callers
            ' read 0 as not found.
            Do While dr.Read
                SetID = CType(dr(0), Integer)
            Loop
            Return SetID
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
                dr.Dispose()
            End If
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the value of a particular field for a row in the SetNames Table given the ID
    ''' </summary>
    ''' <param name="SetID">ID of the Backup Set INTEGER</param>
    ''' <param name="FieldName">Name of the field VARCHAR(30)</param>
    ''' <returns>IDataReader</returns>
    Public Function ReadSetName(ByVal SetID As Integer, ByVal FieldName As String) As IDataReader
        Dim cmd As IDbCommand = Nothing
        Dim dr As IDataReader = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.ReadSetName"
        Try
            PrepareAll(cmd, Conn)
            ' FieldName is pasted in as SQL text, not bound, so it can be one column, a
            ' comma-separated list or an expression. The reader comes back open and its connection
            ' closes only when the caller closes it. On failure the error is logged and Nothing is
            ' returned.
            Dim strSql As String = "Select " & FieldName & " From SetNames Where ID=" & SetID
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            ' Only the command is disposed here, because disposing Conn would close the connection
            ' under the reader being returned.
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates the Autoselect column in the Setnames table. This needs to be called once when the schedule is saved
    ''' for the first time and then when all the client files are being removed from the set.
    ''' </summary>
    ''' <param name="SetNameID">setnameid column from the schedule table.</param>
    Public Sub SetAutoSelect(ByVal SetNameID As Integer)
        Dim cmd As IDbCommand = Nothing
        ' Failures in this method are logged under the UpdateSet procedure name, so its log lines
        ' look like those of UpdateSet.
        Const sProcName As String = "RBackupDAL.DataAccess.UpdateSet"
        Dim strSql As String = String.Empty
        Dim count As Integer
        Dim rs As IDataReader
        Try
            'set autoselect to zero or one
            strSql = "Select Count(*) From BackupSet Where SetNameID=" & SetNameID & " and FilePath='HKEY_CLASSES_ROOT'"
            PrepareAll(cmd, Conn)
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            rs = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            ' An empty result leaves count at its default 0, which selects AutoSelect=0.
            If rs.Read() Then
                count = rs(0)
            End If
            ' The reader, command and first connection are released before PrepareAll runs again,
            ' because PrepareAll overwrites both cmd and Conn. Without these three lines, this
            ' method would lose its last reference to the first connection while it is still open.
            rs.Dispose()
            cmd.Dispose()
            Conn.Dispose()
            PrepareAll(cmd, Conn)
            If count = 0 Then
                strSql = "UPDATE SetNames Set AutoSelect=0 Where ID=" & SetNameID
            Else
                strSql = "UPDATE SetNames Set AutoSelect=1 Where ID=" & SetNameID
            End If
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Returns the number of sets in the SetNames table
    ''' </summary>
    ''' <returns>INTEGER</returns>
    Public Function GetSetCount() As Integer
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.GetSetCount"
        Dim Count As Integer = 0
        Dim strSql As String = String.Empty
        Try
            strSql = "Select Count(*) From SetNames"
            PrepareAll(cmd, Conn)
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            ' Convert.ToInt32 accepts whichever numeric type the provider returns for Count(*). On
            ' failure the error is logged and 0 is returned, because Count keeps its initial
            ' value.
            Count = Convert.ToInt32(cmd.ExecuteScalar)
            cmd.Dispose()
            Conn.Dispose()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return Count
    End Function

#End Region

#Region "RWBA_Schedule"

#Region "DataReader"
    ''' <summary>
    ''' Gets the values in the SetNames and Schedules for when you load the application.
    ''' </summary>
    ''' <returns>IDataReader</returns>
    Public Function LoadScheduleValues() As IDataReader
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.LoadScheduleValues"
        Dim rs As IDataReader = Nothing
        Try
            PrepareAll(cmd, Conn)
            Dim strSql As String
            ' The INNER JOIN returns only sets that have a Schedule row, one row per matching pair
            ' ordered by set ID, with the SetNames columns before the Schedule columns. The caller
            ' must close the reader, which also closes the connection; a failure returns Nothing.
            strSql = "SELECT SetNames.*,Schedule.* FROM SetNames INNER JOIN Schedule ON SetNames.ID = Schedule.SetNameID Order By SetNames.ID"
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            rs = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            Return rs
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function
#End Region

#Region "Insert/Update/Delete/Exec"
    ''' <summary>
    ''' Inserts a new Record in the Schedule Table
    ''' </summary>
    ''' <param name="buSetID"></param>
    Public Sub InsertSchedule(ByVal buSetID As Int64, ByRef intoptFreq As Integer, ByRef arrchkFreq() As Integer, ByRef arrchkWeekdays() As Integer, _
                              ByRef setDate As DateTime, ByRef setTime As DateTime, ByRef setServerTime As DateTime, ByRef setWindow As Integer, ByRef setStoreMethod As Integer, _
                              ByRef setPermanent As Integer, ByRef setPurgeDays As Integer, ByRef setSessionQuota As Integer, ByRef setSetsOnServer As Integer, _
                              ByRef setCompLevel As Integer, ByRef setEncryptMethod As Integer, ByRef lngPatchNumber As Integer, ByRef lngPatchThreshold As Integer, _
                              ByVal bTaskSch As Integer, ByVal strUser As String, ByVal strPass As String, ByVal strFlags As String, _
                              ByVal intSelection As Integer, ByVal intPurgeIfDeleted As Integer, ByVal lngpatchmode As Integer, ByRef lngShutdown As Integer, ByRef sNETReady As String)

        ' arrchkFreq needs at least six elements and arrchkWeekdays at least seven. A shorter
        ' array throws IndexOutOfRangeException, which is logged, and no row is written. Several
        ' arguments are ByRef, but none is assigned here, so the caller's variables are unchanged.
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.InsertSchedule"
        Try
            PrepareAll(cmd, Conn)
            Dim strSql As String
            ' The three DateTime values become text in the current culture's default format inside
            ' single quotes, so the database must parse that format. arrchkFreq(0) fills Every and
            ' indexes 1 to 5 fill First to Fifth; arrchkWeekdays(0) is Sun and index 6 is Sat.
            ' User, password, flags and NETReady are bound in that order, matching their
            ' placeholder order for positional providers.
            strSql = "Insert into Schedule (SetNameId, Frequency, SetDate, StartTime, ServerTime, Window, " & _
                                              "Every, [First], [Second], Third, Fourth, Fifth, " & _
                                              "Sun, Mon, Tue, Wed, Thu, Fri, Sat, StoreMethod, [Permanent], PurgeDays, SizeLimit, SetsOnServer, CompLevel, EncryptMethod, " & _
                                              "PatchNumber, PatchThreshold, UseTaskScheduler, WindowsUserName, WindowsPassword, SchedulerFlags, FileSelection, " & _
                                              "PurgeDeleted, PatchMode, [Shutdown], [NETReady]) " & _
                                              "Values (" & buSetID & "," & intoptFreq & ",'" & setDate & "','" & setTime & "','" & setServerTime & "'," & setWindow & "," & _
                                              arrchkFreq(0) & "," & arrchkFreq(1) & "," & arrchkFreq(2) & "," & arrchkFreq(3) & "," & arrchkFreq(4) & "," & arrchkFreq(5) & "," & _
                                              arrchkWeekdays(0) & "," & arrchkWeekdays(1) & "," & arrchkWeekdays(2) & "," & arrchkWeekdays(3) & "," & arrchkWeekdays(4) & "," & arrchkWeekdays(5) & "," & arrchkWeekdays(6) & "," & _
                                              setStoreMethod & "," & setPermanent & "," & setPurgeDays & "," & setSessionQuota & "," & setSetsOnServer & "," & setCompLevel & "," & setEncryptMethod & "," & lngPatchNumber & "," & _
                                              lngPatchThreshold & "," & bTaskSch & "," & AddParameter(cmd, strUser) & "," & AddParameter(cmd, strPass) & "," & AddParameter(cmd, strFlags) & "," & intSelection & "," & _
                                              intPurgeIfDeleted & "," & lngpatchmode & "," & lngShutdown & "," & AddParameter(cmd, sNETReady) & ")"
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Updates a record in the Schedule Table
    ''' </summary>
    ''' <param name="buSetID">ID of the Backup Set INTEGER</param>
    Public Sub UpdateSchedule(ByVal buSetID As Int64, ByRef intoptFreq As Integer, ByRef arrchkFreq() As Integer, ByRef arrchkWeekdays() As Integer, _
                              ByRef setDate As DateTime, ByRef setTime As DateTime, ByRef setServerTime As DateTime, ByRef setWindow As Integer, ByRef setStoreMethod As Integer, _
                              ByRef setPermanent As Integer, ByRef setPurgeDays As Integer, ByRef setSessionQuota As Integer, ByRef setSetsOnServer As Integer, _
                              ByRef setCompLevel As Integer, ByRef setEncryptMethod As Integer, ByRef lngPatchNumber As Integer, ByRef lngPatchThreshold As Integer, _
                              ByVal bTaskSch As Integer, ByVal strUser As String, ByVal strPass As String, ByVal strFlags As String, _
                              ByVal intSelection As Integer, ByVal intPurgeIfDeleted As Integer, ByVal lngpatchmode As Integer, ByRef lngShutdown As Integer, ByRef sNETReady As String)

        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.UpdateSchedule"
        Try
            PrepareAll(cmd, Conn)
            Dim strSql As String
            ' Rewrites every schedule column of the row whose SetNameId equals buSetID, with the
            ' same index and date-format rules as InsertSchedule. If no such row exists, the
            ' UPDATE affects nothing, raises no error and creates no row. User, password, flags
            ' and NETReady are again bound in that order.
            strSql = "Update Schedule Set [Frequency]=" & intoptFreq & ",[Every]=" & arrchkFreq(0) & _
                          ",[First]=" & arrchkFreq(1) & ",[Second]=" & arrchkFreq(2) & ",[Third]=" & arrchkFreq(3) & ",[Fourth]=" & arrchkFreq(4) & ",[Fifth]=" & arrchkFreq(5) & _
                          ",Sun=" & arrchkWeekdays(0) & ",Mon=" & arrchkWeekdays(1) & ",Tue=" & arrchkWeekdays(2) & ",Wed=" & arrchkWeekdays(3) & _
                          ",Thu=" & arrchkWeekdays(4) & ",Fri=" & arrchkWeekdays(5) & ",Sat=" & arrchkWeekdays(6) & ",setDate='" & setDate & "',StartTime='" & setTime & "',ServerTime='" & _
                          setServerTime & "',[Window]=" & setWindow & ",StoreMethod=" & setStoreMethod & ",[Permanent]=" & setPermanent & ",PurgeDays=" & setPurgeDays & _
                          ",SizeLimit=" & setSessionQuota & ",SetsOnServer=" & setSetsOnServer & ",CompLevel=" & setCompLevel & ",EncryptMethod=" & setEncryptMethod & _
                          ",PatchNumber=" & lngPatchNumber & ",PatchThreshold=" & lngPatchThreshold & ",UseTaskScheduler=" & bTaskSch & ",WindowsUserName=" & AddParameter(cmd, strUser) & _
                          ",WindowsPassword=" & AddParameter(cmd, strPass) & ",SchedulerFlags=" & AddParameter(cmd, strFlags) & ",FileSelection=" & intSelection & ",PurgeDeleted=" & intPurgeIfDeleted & ",PatchMode=" & lngpatchmode & _
                          ",[Shutdown]=" & lngShutdown & ",NETReady=" & AddParameter(cmd, sNETReady) & " Where SetNameId = " & buSetID
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a Schedule Record from the Schedule Table
    ''' </summary>
    ''' <param name="SetID">ID of the Backup Set INTEGER</param>
    Public Sub DeleteSchedule(ByVal SetID As Integer)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.DeleteSchedule"
        Try
            PrepareAll(cmd, Conn)
            ' Removes every Schedule row whose SetNameId matches and leaves the SetNames row in
            ' place.
            Dim strSql As String = "Delete From Schedule Where SetNameId=" & SetID
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Gets All Values from the Schedule and SetsName Table for a Set
    ''' </summary>
    ''' <param name="SetId">ID of the Schedule to be executed INTEGER</param>
    ''' <returns>IDataReader</returns>
    Public Function ExecSchedule(ByVal SetId As Integer) As IDataReader
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.ExecSchedule"
        Dim rs As IDataReader = Nothing
        Try
            PrepareAll(cmd, Conn)
            Dim strSql As String
            ' Same join as LoadScheduleValues narrowed to one set, so it yields no rows when that
            ' set has no Schedule row. The caller closes the reader to release the connection; on
            ' failure Nothing is returned.
            strSql = "SELECT SetNames.*,Schedule.* FROM SetNames INNER JOIN Schedule ON SetNames.ID = Schedule.SetNameID Where SetNames.ID=" & SetId & " Order By SetNames.ID"
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            rs = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            Return rs
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Takes a dataset and fills it with Schedule information. You can give the tables new names.
    ''' </summary>
    ''' <param name="SetID">The schedule you want to fill. INTEGER</param>
    ''' <param name="dataSet">The dataset you are passing to fill with</param>
    ''' <param name="tableNames">A string array containing the names to be used in the datset for the other tables.</param>
    Public Sub FillSchedule(ByVal SetID As Integer, ByVal dataSet As System.Data.DataSet, ByVal tableNames() As String)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.FillSchedule"
        Try
            ' A missing DataSet is rejected before any connection is opened. The
            ' ArgumentNullException is caught below, logged and not rethrown, so the caller sees a
            ' normal return.
            If (dataSet Is Nothing) Then
                Throw New ArgumentNullException("dataSet")
            End If
            PrepareAll(cmd, Conn)
            Dim strSql As String
            ' Rows come from SetNames together with any matching Schedule columns; the WHERE on
            ' SetNameID keeps only rows whose Schedule match has SetID.
            strSql = "SELECT SetNames.*, Schedule.* FROM SetNames LEFT JOIN " & _
                     "Schedule ON SetNames.ID = Schedule.SetNameID Where SetNameID=" & SetID & " ORDER BY SetNames.ID"

            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSql
            Dim d As IDbDataAdapter = GetAdapter(Provider)
            d.SelectCommand = cmd

            ' Fill the DataSet.
            If (Not tableNames Is Nothing) AndAlso (tableNames.Length > 0) Then
                Dim tableName As String = "Table"
                For i As Integer = 0 To tableNames.Length - 1
                    If (tableNames(i) Is Nothing OrElse tableNames(i).Length = 0) Then
                        Throw New ArgumentException("The tableNames parameter must contain a list of tables, a value was provided as null or empty string.", "tableNames")
                    End If
                    d.TableMappings.Add(tableName, tableNames(i))
                    tableName &= (i + 1).ToString()
                Next
            End If
            ' Fill leaves the connection open because PrepareAll already opened it; the Finally
            ' disposes it afterwards.
            d.Fill(dataSet)
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Gets the path and fileName for a backup schedule
    ''' </summary>
    ''' <param name="BUSetID">ID of the Backup Set INTEGER</param>
    ''' <remarks>Returns IDataReader</remarks>
    Public Function ExecBackupSet(ByVal BUSetID As Int32) As IDataReader
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.ExecBackupSet"
        Dim rs As IDataReader = Nothing

        Try
            PrepareAll(cmd, Conn)
            Dim strSql As String
            ' Returns the set's Type 2 and Type 3 rows and leaves out Type 1 extension rows and
            ' the WILDCARDS marker row; IncludeExcludeFile writes Type 3 for existing files and
            ' Type 2 for other paths. There is no Finally: on success the reader owns the
            ' connection until the caller closes it, and on failure the error is logged and
            ' Nothing is returned.
            strSql = "SELECT FilePath, FileName, Status FROM BackupSet Where SetNameID=" & BUSetID & " and (Type=2 or Type=3) and FilePath <> 'WILDCARDS'"
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            rs = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            cmd.Dispose()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        End Try
        Return rs
    End Function

    ''' <summary>
    ''' Gets the file extension entries for a backup schedule.
    ''' </summary>
    ''' <param name="BUSetID">ID of the Backup Set INTEGER</param>
    ''' <remarks>Returns IDataReader</remarks>
    Public Function ExecAutoSelect(ByVal BUSetID As Int32) As IDataReader
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.ExecAutoSelect"
        Dim rs As IDataReader = Nothing

        Try
            PrepareAll(cmd, Conn)
            Dim strSql As String
            ' Type 1 rows are the extension entries written by IncludeExcludeFileExt, so FileExt
            ' is selected here. The caller closes the reader to release the connection; a failure
            ' yields Nothing.
            strSql = "SELECT FilePath, FileName, FileExt, Status FROM BackupSet Where SetNameID=" & BUSetID & " and Type = 1"
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            rs = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            cmd.Dispose()

        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        End Try
        Return rs
    End Function
#End Region
#End Region

#Region "RWBA_BackupSet"

#Region "Delete"
    ''' <summary>
    ''' Deletes records from the Backupset Table
    ''' </summary>
    ''' <param name="SetID">ID of the Backup Set INTEGER</param>
    Public Sub DeleteBackupSet(ByVal SetID As Integer, Optional ByVal FType As Byte = 0)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.DeleteBackupSet"
        Try
            PrepareAll(cmd, Conn)
            ' With the default FType of 0, every BackupSet row of the set is removed, the same
            ' effect as DeleteBackupSetRecord. A positive FType narrows the delete to that Type,
            ' so FType 1 removes the same rows as DeleteFileExt.
            Dim strSql As String = "Delete From BackupSet Where SetNameID=" & SetID
            If FType > 0 Then
                strSql = strSql & " and Type=" & FType
            End If
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
        End Try
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Deletes extra added plugins from the Backupset Table
    ''' </summary>
    ''' <param name="SetID">ID of the Backup Set INTEGER</param>
    Public Sub DeleteBackupSetAddedPlugins(ByVal SetID As Integer)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.DeleteBackupSet"
        Try
            PrepareAll(cmd, Conn)
            ' Only the plugin rows, marked by FilePath 'ADDED_PLUGINS' as InsertPlugins callers
            ' store them, are removed; file and extension rows remain. Failures are logged under
            ' the DeleteBackupSet procedure name.
            Dim strSql As String = "Delete From BackupSet Where SetNameID=" & SetID & " and FilePath='ADDED_PLUGINS'"
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
        End Try
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Deletes records from the BackupAudit Table
    ''' </summary>
    ''' <param name="SetID">ID of the Backup Set INTEGER</param>
    Public Sub DeleteBackupAudit(ByVal SetID As Integer)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.DeleteBackupAudit"
        Try
            PrepareAll(cmd, Conn)
            ' Removes the set's audit rows, which GetRecentBackup reads, so afterwards the set can
            ' no longer appear in that method's result.
            Dim strSql As String = "Delete From BackupAudit Where SetNameID=" & SetID
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a Record(s) from the Catalog Table
    ''' </summary>
    ''' <param name="SetID">ID of the Backup Set INTEGER</param>
    Public Sub DeleteCatalog(ByVal SetID As Integer)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.Catalog"
        Try
            PrepareAll(cmd, Conn)
            ' Catalog is bracketed so the SQL reads it as a table name. Failures are logged under
            ' a procedure name ending in Catalog rather than DeleteCatalog.
            Dim strSql As String = "Delete From [Catalog] Where SetNameID=" & SetID
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

#End Region

#Region "Insert"
    ''' <summary>
    ''' Updates the Status field for an item in the Backups
    ''' </summary>
    ''' <param name="Status">New Status BYTE</param>
    ''' <param name="rowID">ID of the record to be updated int</param>
    Public Sub UpdateStatusBackupSet(ByVal Status As Integer, ByVal rowID As Integer)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.UpdateStatusBackupSet"
        Try
            PrepareAll(cmd, Conn)
            ' Targets a single BackupSet row by its own ID rather than by set. IncludeExcludeFile
            ' passes an ID from CheckIncludeStatus and writes 2 in the branch marked include and 1
            ' in the branch marked exclude.
            Dim strSql As String = "UPDATE Backupset SET Status=" & Status & " Where ID=" & rowID
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Removes a Backup Set from the app from the BackupSet Table
    ''' </summary>
    ''' <param name="setID">ID of the Backup Set Integer</param>
    Public Sub DeleteBackupSetRecord(ByVal setID As Integer)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.DeleteBackupSetRecord"
        Try
            PrepareAll(cmd, Conn)
            ' Deletes every BackupSet row of the set regardless of Type or FilePath marker,
            ' including plugin, wildcard and registry-marker rows.
            Dim strSql As String = "DELETE From Backupset Where SetNameID=" & setID
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Checks if a record exists in the BackupSet for a file
    ''' </summary>
    ''' <param name="BSetID">ID of the Backup Set Integer</param>
    ''' <param name="FilePath">FilePath VARCHAR</param>
    ''' <param name="FileName">FileName VARCHAR</param>
    ''' <returns>INTEGER</returns>
    Public Function CheckIncludeStatus(ByVal BSetID As Integer, ByVal FilePath As String, ByVal FileName As String) As Int32
        Dim cmd As IDbCommand = Nothing
        Dim Count As Integer = 0
        Const sProcName As String = "RBackupDAL.DataAccess.CheckIncludeStatus"
        Try
            PrepareAll(cmd, Conn)
            ' Both values are trimmed before binding, so ' a.txt ' matches a stored 'a.txt'. A
            ' Nothing FilePath or FileName throws NullReferenceException, which is logged, and the
            ' method returns 0.
            Dim strSql As String = "SELECT ID FROM Backupset Where SetNameID=" & BSetID & " and FilePath=" & AddParameter(cmd, FilePath.Trim()) & " and FileName=" & AddParameter(cmd, FileName.Trim())
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
            Dim dr As IDataReader = cmd.ExecuteReader()
            ' With several matches, the ID of the last row read is returned. No match leaves 0,
            ' which IncludeExcludeFile takes as 'no row yet' and answers with an INSERT.
            Do While dr.Read
                Count = CInt(Int(dr("ID")))
            Loop
            dr.Close()
            dr.Dispose()
            Return Count
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Checks if a record exists for a Directory
    ''' </summary>
    ''' <param name="BSetID">ID of the Backup Set Integer</param>
    ''' <param name="FilePath">FilePath VARCHAR</param>
    ''' <param name="FileName">FileName VARCHAR</param>
    ''' <returns>BYTE</returns>
    Public Function CheckDirIncludeStatus(ByVal BSetID As Int32, ByVal FilePath As String, ByVal FileName As String) As Byte
        Dim cmd As IDbCommand = Nothing
        Dim Status As Byte = 0
        Const sProcName As String = "RBackupDAL.DataAccess.CheckDirIncludeStatus"
        Try
            PrepareAll(cmd, Conn)
            ' FileName is optional. When it is empty, the query filters by FilePath alone and the
            ' Status loop below is skipped, so the result is always 0 in that case.
            Dim strSql As String = "SELECT * FROM Backupset Where SetNameID=" & BSetID & " and FilePath=" & AddParameter(cmd, FilePath.Trim())
            If FileName <> "" Then strSql &= " and FileName=" & AddParameter(cmd, FileName.Trim())
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
            Dim dr As IDataReader = cmd.ExecuteReader()
            If FileName <> "" Then
                Do While dr.Read
                    ' Status is converted to Byte, so a NULL or a stored value above 255 throws;
                    ' the error is logged and 0 is returned. With several matching rows, the last
                    ' row's status wins.
                    Status = CType(dr("Status"), Byte)
                Loop
            End If
            dr.Close()
            dr.Dispose()
            Return Status
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds/Removes records as an ArrayList is passed in
    ''' </summary>
    ''' <param name="BUSetID">ID of the Backup Set INTEGER</param>
    ''' <param name="BUName">Name of the Set</param>
    ''' <param name="FileList">ArrayList</param>
    Public Sub IncludeExcludeFile(ByVal BUSetID As Int32, ByVal BUName As String, ByVal FileList As ArrayList)
        ' For each FileSelection, splits the path into a parent path and a name, then acts by
        ' IEStatus: it marks the item with Status 2, marks it with Status 1, or deletes its rows.
        ' Before writing a new row, it climbs the parent folders and the drive row and skips the
        ' write when an ancestor already carries the same status, so a choice on a folder covers
        ' its contents. A BUSetID of 0 makes the first two branches do nothing.
        Dim item As New FileSelection
        Dim cmd As IDbCommand = Nothing
        Dim fi As System.IO.FileInfo
        Dim di As DirectoryInfo
        Dim strFilePath, strFileName, strFileExt As String
        Dim fileID As Int32
        Dim dr As IDataReader
        Dim strQuery As String
        Dim strFolderCheck As String = ""
        Const sProcName As String = "RBackupDAL.DataAccess.IncludeExcludeFile"
        Dim fsel As Byte = 0
        strFilePath = ""
        strFileExt = ""
        strFileName = ""
        Dim strOSDrive As String = ""
        Dim strDirName As String = ""
        Dim strParentpath As String = ""
        strQuery = ""
        strOSDrive = ""
        Try
            ' The helper methods called in the loop open and dispose their own connections through
            ' the Conn field. cmd stays bound to the connection opened here, which Finally closes
            ' with cmd.
            PrepareAll(cmd, Conn)

            'Temp path
            Dim strtemppath As String = ""
            dr = ExecReader("TempPath", "Preferences")
            While dr.Read
                strtemppath = CType(dr("TempPath"), String)
            End While
            dr.Close()
            If FileList.Count = 0 Then
                ' An empty list means nothing is selected. Every row of the set is deleted except
                ' those whose FilePath is one of the four markers HKEY_CLASSES_ROOT, USER_TYPE,
                ' ADDED_PLUGINS and WILDCARDS.
                strQuery = "Delete From Backupset Where SetNameID=" & BUSetID & " and FilePath Not In ('HKEY_CLASSES_ROOT','USER_TYPE','ADDED_PLUGINS','WILDCARDS')"
                cmd.CommandType = CommandType.Text
                'If nothing is selected then delete entries from the DB
                cmd.CommandText = strQuery
                cmd.ExecuteNonQuery()
            End If

            ' For Each casts every element to FileSelection, so another type throws
            ' InvalidCastException. That exception is logged, stops the remaining items, and
            ' leaves the rows already written for earlier items in place.
            For Each item In FileList
                fileID = 0
                fsel = 0
                strQuery = ""
                strFilePath = ""
                strFileExt = ""
                strFileName = ""
                strOSDrive = ""
                strDirName = ""
                strParentpath = ""
                ' One command serves every item, so its parameters are cleared here. Otherwise
                ' AddParameter would number on from the previous item and leave that item's values
                ' bound.
                cmd.Parameters.Clear()
                fi = New System.IO.FileInfo(item.FilePath)
                di = New System.IO.DirectoryInfo(item.FilePath)

                ' An existing file is stored as its directory plus its name. For example,
                ' C:\Data\Docs\a.txt gives FilePath C:\Data\Docs, FileName a.txt and FileExt .txt;
                ' the parent fields become Docs and C:\Data\Docs, and the drive becomes C:\.
                If fi.Exists Then
                    strFilePath = fi.DirectoryName.ToString
                    strFileName = fi.Name.ToString
                    strFileExt = fi.Extension.ToString
                    di = New IO.DirectoryInfo(fi.DirectoryName.ToString)
                    strOSDrive = di.Root.ToString
                    strDirName = di.Name.ToString
                    strParentpath = di.FullName.ToString
                Else
                    ' Anything that is not an existing file is handled as a directory. A drive
                    ' root such as C:\ gets FilePath DISKDRIVE with the drive itself as FileName,
                    ' and its parent and drive fields stay empty.
                    strFileName = di.Name.ToString
                    Dim strfl As String = di.FullName
                    If di.Root.ToString = item.FilePath Then
                        strFilePath = "DISKDRIVE"
                    Else
                        ' The path is cut just before the separator that precedes the last
                        ' occurrence of the name. C:\Data\Docs has Docs at index 8, so
                        ' Substring(0, 7) gives C:\Data. For the top-level folder C:\Data the name
                        ' sits at index 3 and the result is C:, with no separator, which is why
                        ' the ancestor checks below trim a root to two characters.
                        strFilePath = strfl.Substring(0, strfl.LastIndexOf(strFileName.ToString) - 1)
                        strDirName = di.Parent.Name
                        strParentpath = di.Parent.FullName.ToString
                        strOSDrive = di.Root.ToString
                    End If
                End If
                fileID = 0
                ' The include branch first reuses an existing row for the same path and name by
                ' setting its Status to 2; only when no row exists does it look at the ancestors.
                If item.IEStatus = 1 Then
                    'include
                    If BUSetID <> 0 Then
                        fileID = CheckIncludeStatus(BUSetID, strFilePath, strFileName)
                        If fileID <> 0 Then
                            UpdateStatusBackupSet(2, fileID)
                        Else
                            ' For a file directly in a root, such as C:\a.txt, the directory
                            ' equals the drive, so there are no folders to climb and only the
                            ' drive check below runs.
                            If strOSDrive <> strFilePath Then
                                ' Each pass looks one level up and asks whether folder strDirName
                                ' is recorded under its parent with Status 2, stopping at the
                                ' first match. For C:\Data\Docs\a.txt, the first pass checks Docs
                                ' under C:\Data, the second checks Data under C:, and the loop
                                ' ends when strParentpath reaches C:\. For a drive root both
                                ' strings are empty, so no pass runs.
                                Do While strOSDrive <> strParentpath
                                    di = New DirectoryInfo(strParentpath.ToString)
                                    di = New DirectoryInfo(di.Parent.FullName.ToString)
                                    If di.FullName.ToString.Length = 3 Then '***IMPORTANT Do not remove the following line***
                                        ' A root such as C:\ is three characters long and is cut
                                        ' to C:, which matches the FilePath the directory branch
                                        ' stores for top-level folders; with the separator kept,
                                        ' top-level folders would not be found.
                                        strFolderCheck = di.FullName.ToString
                                        strFolderCheck = strFolderCheck.Substring(0, 2)
                                    Else
                                        strFolderCheck = di.FullName.ToString
                                    End If
                                    fsel = CheckDirIncludeStatus(BUSetID, strFolderCheck, strDirName)
                                    If fsel = 2 Then
                                        Exit Do
                                    End If
                                    di = New DirectoryInfo(strParentpath.ToString)

                                    di = New DirectoryInfo(di.Parent.FullName.ToString)
                                    strDirName = di.Name.ToString
                                    strParentpath = di.FullName.ToString
                                Loop
                            End If
                            If fsel <> 2 Then
                                strDirName = ""
                                ' When no folder matched, the drive row is checked: drives are
                                ' stored with FilePath DISKDRIVE and the drive path as FileName,
                                ' and strParentpath holds C:\ once the loop has finished. The
                                ' cleared strDirName is not part of this check.
                                fsel = CheckDirIncludeStatus(BUSetID, "DISKDRIVE", strParentpath)
                            End If
                            ' A row for the item itself is written only when neither a folder nor
                            ' the drive already has Status 2, so an item under an included folder
                            ' gets no row of its own.
                            If fsel <> 2 Then
                                fileID = CheckIncludeStatus(BUSetID, strFilePath, strFileName)
                                If fileID <> 0 Then
                                    UpdateStatusBackupSet(2, fileID)
                                Else
                                    ' Existing files are inserted as Type 3 with their extension
                                    ' and everything else as Type 2 without one. Status and
                                    ' Temp_Status are both 2 and Permanent is 'Y'. Parameters are
                                    ' added in FilePath, FileName, FileExt order to match the
                                    ' placeholders.
                                    If fi.Exists Then
                                        strQuery = "INSERT INTO Backupset(SetNameID,FilePath,FileName,FileExt,Type,Status,Permanent,Temp_Status) VALUES (" & BUSetID & "," & AddParameter(cmd, strFilePath) & "," & AddParameter(cmd, strFileName) & "," & AddParameter(cmd, strFileExt) & ",3,2,'Y',2)"
                                    Else
                                        strQuery = "INSERT INTO Backupset(SetNameID,FilePath,FileName,Type,Status,Permanent,Temp_Status) VALUES (" & BUSetID & "," & AddParameter(cmd, strFilePath) & "," & AddParameter(cmd, strFileName) & ",2,2,'Y',2)"
                                    End If
                                    If strQuery <> "" Then
                                        cmd.CommandType = CommandType.Text
                                        cmd.CommandText = strQuery
                                        cmd.ExecuteNonQuery()
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf item.IEStatus = 2 Then
                    'exclude
                    If BUSetID <> 0 Then

                        ' The exclude branch mirrors the include branch with Status 1. It does not
                        ' update an existing row before climbing, and it checks the drive row only
                        ' inside this block, so a file directly in a root skips both the folder
                        ' climb and the drive check.
                        If strOSDrive <> strFilePath Then
                            Do While strOSDrive <> strParentpath
                                di = New DirectoryInfo(strParentpath.ToString)
                                di = New DirectoryInfo(di.Parent.FullName.ToString)
                                If di.FullName.ToString.Length = 3 Then
                                    strFolderCheck = di.FullName.ToString
                                    strFolderCheck = strFolderCheck.Substring(0, 2)
                                Else
                                    strFolderCheck = di.FullName.ToString
                                End If
                                fsel = CheckDirIncludeStatus(BUSetID, strFolderCheck, strDirName)
                                ' Here the climb stops at the first ancestor whose status is 1, so
                                ' an item under an excluded folder gets no row of its own.
                                If fsel = 1 Then
                                    Exit Do
                                End If
                                di = New DirectoryInfo(strParentpath.ToString)

                                di = New DirectoryInfo(di.Parent.FullName.ToString)
                                strDirName = di.Name.ToString
                                strParentpath = di.FullName.ToString
                            Loop
                            If fsel <> 1 Then
                                strDirName = ""
                                fsel = CheckDirIncludeStatus(BUSetID, "DISKDRIVE", strParentpath)
                            End If
                        End If
                        If fsel <> 1 Then
                            fileID = CheckIncludeStatus(BUSetID, strFilePath, strFileName)
                            If fileID <> 0 Then
                                UpdateStatusBackupSet(1, fileID)
                            Else
                                ' An item that is neither an existing file nor an existing
                                ' directory gets no INSERT, because strQuery stays empty; an
                                ' existing row for it has already been set to 1 above.
                                If fi.Exists Then
                                    strQuery = "INSERT INTO Backupset(SetNameID,FilePath,FileName,FileExt,Type,Status,Permanent,Temp_Status) VALUES (" & BUSetID & "," & AddParameter(cmd, strFilePath) & "," & AddParameter(cmd, strFileName) & "," & AddParameter(cmd, strFileExt) & ",3,1,'Y',1)"
                                ElseIf di.Exists Then
                                    strQuery = "INSERT INTO Backupset(SetNameID,FilePath,FileName,Type,Status,Permanent,Temp_Status) VALUES (" & BUSetID & "," & AddParameter(cmd, strFilePath) & "," & AddParameter(cmd, strFileName) & ",2,1,'Y',1)"

                                End If
                                If strQuery <> "" Then
                                    cmd.CommandType = CommandType.Text
                                    cmd.CommandText = strQuery
                                    cmd.ExecuteNonQuery()
                                End If
                            End If
                        End If
                    End If

                ElseIf item.IEStatus = 3 Then

                    'delete entire path
                    strQuery = "Delete From Backupset Where SetNameID=" & BUSetID & " and FilePath=" & AddParameter(cmd, strFilePath) & " and FileName=" & AddParameter(cmd, strFileName)
                    ' Status 3 removes the item's own row by path and name, whatever its Status or
                    ' Type.
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = strQuery
                    cmd.ExecuteNonQuery()

                    If item.FileExt = "" Then
                        ' For an item without an extension, rows beneath it are also removed by
                        ' matching FilePath with LIKE on the name minus its last character
                        ' followed by %. For a drive named C:\ the pattern is C:%, which removes
                        ' every row stored under that drive. Parameters are cleared first because
                        ' the previous statement bound two.
                        cmd.Parameters.Clear()
                        strQuery = "Delete From Backupset Where SetNameID=" & BUSetID & " and FilePath like " & AddParameter(cmd, strFileName.Substring(0, strFileName.Length - 1) & "%")
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = strQuery
                        cmd.ExecuteNonQuery()
                    End If
                End If

            Next

        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            ' cmd.Connection is the connection opened at the start of this method, while the
            ' helper calls have replaced Conn with their own, so both are disposed here.
            If Not cmd Is Nothing AndAlso Not cmd.Connection Is Nothing Then cmd.Connection.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes File Extensions from the Backupset table
    ''' </summary>
    ''' <param name="BUSetID">ID of the Backup Set INTEGER</param>
    Public Sub DeleteFileExt(ByVal BUSetID As Int32)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.DeleteFileExt"
        Try
            PrepareAll(cmd, Conn)
            ' Removes only the set's Type 1 extension rows, the ones IncludeExcludeFileExt inserts
            ' and ExecAutoSelect reads.
            Dim strQuery As String = "DELETE from BackupSet Where SetNameID=" & BUSetID & " and Type=1"
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Add/Removes File Extensions
    ''' </summary>
    ''' <param name="BUSetID">ID of the Backup Set INTEGER</param>
    ''' <param name="FilePath">FilePath VARCHAR(255)</param>
    ''' <param name="FileName">FileName VARCHAR(numbers)</param>
    ''' <param name="FileExt">File Extension VARCHAR</param>
    ''' <param name="Status">Status TINYINT</param>
    Public Sub IncludeExcludeFileExt(ByVal BUSetID As Int32, ByVal FilePath As String, ByVal FileName As String, ByVal FileExt As String, ByVal Status As String)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.IncludeExcludeFileExt"
        Dim strQuery As String
        Try
            PrepareAll(cmd, Conn)
            ' One file at a time
            If BUSetID <> 0 Then

                ' Status arrives as a string and is converted for the numeric comparison. '1' or
                ' '2' inserts a Type 1 row with that Status and Temp_Status 2; any other number
                ' deletes the row matching path, name and extension. A non-numeric string throws
                ' InvalidCastException, which is logged.
                If Status = 1 Or Status = 2 Then
                    ' The Status string is pasted as SQL text, while FilePath, FileName and
                    ' FileExt are bound in that order.
                    strQuery = "INSERT INTO Backupset(SetNameID,FilePath,FileName,FileExt,Type,Status,Permanent,Temp_Status) VALUES (" & BUSetID & "," & AddParameter(cmd, FilePath) & "," & AddParameter(cmd, FileName) & "," & AddParameter(cmd, FileExt) & ",1," & Status & ",'Y',2)"
                Else
                    strQuery = "Delete From BackupSet Where SetNameId=" & BUSetID & " and FilePath=" & AddParameter(cmd, FilePath) & " and FileName=" & AddParameter(cmd, FileName) & " and FileExt=" & AddParameter(cmd, FileExt)
                End If
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strQuery
                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Executes an Insert Statement .
    ''' </summary>
    ''' <param name="strSql">Sql String that needs to be executed</param>
    ''' <returns>INTEGER</returns>
    Public Function InsertCommand(ByVal strSql As String) As Int32
        ' Runs a caller-built statement and returns the affected-row count, such as 1 for a
        ' single-row INSERT. On failure the error is logged and 0 is returned.
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.InsertCommand"
        Dim ret As Int32
        Try
            PrepareAll(cmd, Conn)
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            ret = cmd.ExecuteNonQuery()
            Return ret
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Executes a Delete Statement
    ''' </summary>
    ''' <param name="strSql">Sql string that needs to be executed</param>
    ''' <returns>INTEGER</returns>
    Public Function DeleteCommand(ByVal strSql As String) As Int32
        ' Behaves like InsertCommand, except that the empty Catch logs nothing and the function
        ' ends with its default result 0.
        Dim cmd As IDbCommand = Nothing
        Dim ret As Int32
        Try
            PrepareAll(cmd, Conn)
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            ret = cmd.ExecuteNonQuery()
            Return ret
        Catch ex As Exception
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Executes an update statement
    ''' </summary>
    ''' <param name="strSql">Sql String that needs to be executed</param>
    ''' <returns>INTEGER</returns>
    Public Function UpdateCommand(ByVal strSql As String) As Int32
        ' Returns the affected-row count, or 0 when the statement throws, without logging. A
        ' result of 0 can therefore mean either no matching rows or a failure.
        Dim cmd As IDbCommand = Nothing
        Dim ret As Int32
        Try
            PrepareAll(cmd, Conn)
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            ret = cmd.ExecuteNonQuery()
            Return ret
        Catch ex As Exception
            Return 0
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function
#End Region

#Region "DataReader"
    ''' <summary>
    ''' Executes a select statement and returns a datareader.
    ''' </summary>
    ''' <param name="FieldName">Field(s) Name to be selected VARCHAR</param>
    ''' <param name="TableName">Name of Table</param>
    ''' <param name="OrderByField">Field to be sorted as</param>
    ''' <returns>IDatareader</returns>
    Public Function ExecReader(ByVal FieldName As String, ByVal TableName As String, Optional ByVal OrderByField As String = "") As IDataReader
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.ExecReader"
        Dim rs As IDataReader = Nothing
        Try
            PrepareAll(cmd, Conn)
            Dim strSql As String
            ' FieldName, TableName and OrderByField are pasted into the SQL as given, so they can
            ' hold column lists, qualified names or several ORDER BY keys. The reader comes back
            ' open and its connection closes when the caller closes it; a failure is logged and
            ' Nothing is returned.
            If OrderByField = "" Then
                strSql = "SELECT " & FieldName & " From " & TableName
            Else
                strSql = "SELECT " & FieldName & " From " & TableName & " Order by " & OrderByField
            End If
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            rs = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            Return rs
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works like ExecReader but leaves out rows whose [Name] is one of the three reserved set
    ''' names that GetSetID also hides, so TableName must have a Name column. Failures are logged
    ''' under the ExecReader procedure name.
    ''' </summary>
    Public Function ExecReader_BN(ByVal FieldName As String, ByVal TableName As String, Optional ByVal OrderByField As String = "") As IDataReader
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.ExecReader"
        Dim rs As IDataReader = Nothing
        Try
            PrepareAll(cmd, Conn)
            Dim strSql As String
            ' With an OrderByField, the filter is placed before ORDER BY, as SQL requires.
            If OrderByField = "" Then
                strSql = "SELECT " & FieldName & " From " & TableName & " WHERE [Name] NOT IN ('vmware','Full Image Backup','hyper-v')"
            Else
                strSql = "SELECT " & FieldName & " From " & TableName & " WHERE [Name] NOT IN ('vmware','Full Image Backup','hyper-v') Order by " & OrderByField
            End If
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            rs = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            Return rs
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function
#End Region

#End Region

#Region "Etc."
    ''' <summary>
    ''' Takes a dataset and fills it.
    ''' </summary>
    ''' <param name="commandText">The select statement to be used</param>
    ''' <param name="dataSet">The dataset that needs to be filled</param>
    Public Sub FillDataset(ByVal commandText As String, ByRef dataSet As System.Data.DataSet)
        Dim cmd As IDbCommand = Nothing
        Try
            ' Runs a caller-supplied SELECT through a provider adapter and adds the result sets to
            ' the DataSet under the adapter's default table names. Exceptions are swallowed
            ' without logging, so the caller receives no error.
            PrepareAll(cmd, Conn)
            cmd.CommandType = CommandType.Text
            cmd.CommandText = commandText
            Dim d As IDbDataAdapter = GetAdapter(Provider)
            d.SelectCommand = cmd
            d.Fill(dataSet)
        Catch ex As Exception
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Gets the Max Id for a Particular Table and Returns a INTEGER.
    ''' </summary>
    ''' <param name="FieldName">Field(s) Name to be selected VARCHAR</param>
    ''' <param name="TableName">Name of Table</param>
    ''' <returns>INTEGER</returns>
    Public Function GetMaxID(ByVal FieldName As String, ByVal TableName As String) As Integer
        Dim cmd As IDbCommand = Nothing
        Dim dr As IDataReader = Nothing
        Dim MaxId As Integer = 0
        Const sProcName As String = "RBackupDAL.DataAccess.GetMaxID"
        Try
            PrepareAll(cmd, Conn)
            Dim strSql As String = "Select Max(" & FieldName & ") From " & TableName
            cmd.CommandText = strSql
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            ' An aggregate without GROUP BY returns one row even for an empty table, with a null
            ' maximum, so this loop runs once.
            Do While dr.Read
                ' The result is one above the current maximum, so a maximum of 41 gives 42 and an
                ' empty table gives 1. On failure the error is logged and 0 is returned.
                MaxId = CType(If(IsDBNull(dr(0)), 0, dr(0)) + 1, Integer)
            Loop
            Return MaxId
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the IDataReader.
    ''' </summary>
    ''' <param name="sQuery">Sql statement needs to be executed</param>
    ''' <returns>IDataReader</returns>
    Public Function GetReader(ByVal sQuery As String) As IDataReader
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.GetRecentBackup"
        Dim dr As IDataReader = Nothing
        Try
            PrepareAll(cmd, Conn)
            ' Executes a caller-built query and returns its open reader, which the caller must
            ' close to release the connection. Failures are logged under the GetRecentBackup
            ' procedure name, and Nothing is returned.
            cmd.CommandText = sQuery
            cmd.CommandType = CommandType.Text
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a IDataReader of information of the most recent backup
    ''' </summary>
    ''' <returns>IDataReader</returns>
    Public Function GetRecentBackup() As IDataReader
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.GetRecentBackup"
        Dim dr As IDataReader = Nothing
        Try
            PrepareAll(cmd, Conn)
            Dim strSql As String
            ' The subquery finds the latest DateStamp among rows with Status 6. The outer query
            ' then returns every BackupAudit row with that exact stamp without filtering on
            ' Status, so it can return more than one row. With no Status 6 rows, the subquery
            ' yields null and no row matches.
            strSql = "SELECT SetNameID, DateStamp, Transferred, TransferredBytes FROM BackupAudit Where DateStamp=(Select Max(DateStamp) from BackupAudit Where Status=6)"
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a datareader of information of the next backup
    ''' </summary>
    ''' <returns>IDataReader</returns>
    Public Function GetNextBackup() As IDataReader
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.GetNextBackup"
        Dim dr As IDataReader = Nothing
        Try
            PrepareAll(cmd, Conn)
            ' Returns every schedule except those with Frequency 4, earliest StartTime first with
            ' SetNameID breaking ties. The first row read is the earliest start; nothing here
            ' compares against the current time.
            Dim strSql As String = "SELECT SetNameID,StartTime FROM Schedule Where Frequency <> 4 Order By StartTime, SetNameID"
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the Values from the Preference Table
    ''' </summary>
    ''' <returns>STRING</returns>
    Public Function ReadClientLocks() As String
        Dim cmd As IDbCommand = Nothing
        Dim dr As IDataReader = Nothing
        Dim b As String = ""
        Const sProcName As String = "RBackupDAL.DataAccess.ReadClientLocks"
        Try
            PrepareAll(cmd, Conn)
            ' The value lives in the HowHeard column of Preferences. With several rows the last
            ' one read wins. A NULL makes the cast throw, which is logged; with no rows, a NULL
            ' first row or a failure the result is the empty string.
            cmd.CommandText = "Select HowHeard From Preferences"
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            Do While dr.Read
                b = CType(dr(0), String)
            Loop
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
                dr.Dispose()
            End If
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return b
    End Function

    ''' <summary>
    ''' Saves the string passed in to the Preference Table
    ''' </summary>
    ''' <param name="sValue">STRING</param>
    ''' <returns>BOOLEAN</returns>
    Public Function SaveClientLocks(ByVal sValue As String) As Boolean
        ' Uses a local connection instead of the Conn field, so Conn keeps whatever the previous
        ' call left in it. The UPDATE has no WHERE clause and writes HowHeard in every Preferences
        ' row. After logging a failure it returns False, otherwise True.
        Dim localConn As IDbConnection = Nothing
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.SaveClientLocks"
        Try
            PrepareAll(cmd, localConn)
            cmd.CommandText = "Update Preferences Set HowHeard=" & AddParameter(cmd, sValue)
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
            Return False
        Finally
            If Not localConn Is Nothing Then localConn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return True
    End Function

    Private Sub GenericExceptionHandler(ByVal ex As Exception, ByVal ProcName As String, ByVal strVersion As String)
        ' Picks a formatter by the exception's runtime type, so provider errors list each error
        ' record. Any other exception, including the argument exceptions thrown in this class, is
        ' logged as one line with its message.
        If TypeOf ex Is SqlClient.SqlException Then
            SQLExceptionHandler(CType(ex, SqlClient.SqlException), ProcName, strVersion)
        ElseIf TypeOf ex Is OleDb.OleDbException Then
            OLEDBExceptionHandler(CType(ex, OleDb.OleDbException), ProcName, strVersion)
        ElseIf TypeOf ex Is Odbc.OdbcException Then
            ODBCExceptionHandler(CType(ex, Odbc.OdbcException), ProcName, strVersion)
        Else
            WriteLog(Date.Now.ToString, strVersion, "[Failure] in Procedure: " & ProcName.ToString & " : " & ex.Message.ToString, ErrorLogPath)
        End If
    End Sub
    Private Sub SQLExceptionHandler(ByVal ex As SqlClient.SqlException, ByVal ProcName As String, ByVal strversion As String)
        Dim err As SqlClient.SqlError
        Dim sb As New System.Text.StringBuilder
        ' Each SqlError adds message, server and source lines followed by a dashed separator, and
        ' all of them go into one log entry after the procedure name.
        For Each err In ex.Errors
            sb.AppendFormat("Error: {0}{1}", err.Message, System.Environment.NewLine)
            sb.AppendFormat("Server: {0}{1}", err.Server, System.Environment.NewLine)
            sb.AppendFormat("Source: {0}{1}", err.Source, System.Environment.NewLine)
            sb.Append("-----------------------------------------------")
        Next
        WriteLog(Date.Now.ToString, strversion, "[Failure] in Procedure: " & ProcName.ToString & " : " & sb.ToString, ErrorLogPath)
    End Sub

    Private Sub OLEDBExceptionHandler(ByVal ex As System.Data.OleDb.OleDbException, ByVal ProcName As String, ByVal strversion As String)
        Dim sb As New System.Text.StringBuilder
        ' OleDbError carries no server name, so each block holds only message and source.
        For Each err As System.Data.OleDb.OleDbError In ex.Errors()
            sb.AppendFormat("Error: {0}{1}", err.Message, System.Environment.NewLine)
            sb.AppendFormat("Source: {0}{1}", err.Source, System.Environment.NewLine)
            sb.Append("-----------------------------------------------")
        Next
        WriteLog(Date.Now.ToString, strversion, "[Failure] in Procedure: " & ProcName.ToString & " : " & sb.ToString, ErrorLogPath)
    End Sub


    Private Sub ODBCExceptionHandler(ByVal ex As System.Data.Odbc.OdbcException, ByVal ProcName As String, ByVal strversion As String)
        Dim sb As New System.Text.StringBuilder
        For Each err As System.Data.Odbc.OdbcError In ex.Errors()
            sb.AppendFormat("Error: {0}{1}", err.Message, System.Environment.NewLine)
            sb.AppendFormat("Source: {0}{1}", err.Source, System.Environment.NewLine)
            sb.Append("-----------------------------------------------")
        Next
        WriteLog(Date.Now.ToString, strversion, "[Failure] in Procedure: " & ProcName.ToString & " : " & sb.ToString, ErrorLogPath)
    End Sub

    Private Shared Sub WriteLog(ByVal dtLogCreated As String, ByVal clientVersion As String, ByVal logDescription As String, ByVal ErrorLogPath As String)
        ' FileMode.Append creates the file when it is missing and writes at its end. The line is
        ' the date string, a tab, the version, a tab and the description, and closing the writer
        ' also closes the stream. If opening the file throws, the exception leaves WriteLog and,
        ' when called from a Catch block, reaches the caller of the data method.
        Dim f As New FileStream(ErrorLogPath, FileMode.Append)
        Dim w As New StreamWriter(f, System.Text.Encoding.Default)
        Dim strWhole As String
        strWhole = dtLogCreated & Chr(9) & clientVersion & Chr(9) & logDescription : w.WriteLine(strWhole) : w.Close()
    End Sub

    Private Shared Sub WriteLog(ByVal dtLogCreated As String, ByVal logDescription As String, ByVal ErrorLogPath As String)
        ' Same as the overload above but without the version field.
        Dim f As New FileStream(ErrorLogPath, FileMode.Append)
        Dim w As New StreamWriter(f, System.Text.Encoding.Default)
        Dim strWhole As String
        strWhole = dtLogCreated & Chr(9) & logDescription : w.WriteLine(strWhole) : w.Close()
    End Sub

    Private Shared Sub WriteLog(ByVal logDescription As String, ByVal ErrorLogPath As String)
        ' Writes only the description, with no date or version.
        Dim f As New FileStream(ErrorLogPath, FileMode.Append)
        Dim w As New StreamWriter(f, System.Text.Encoding.Default)
        Dim strWhole As String
        strWhole = logDescription : w.WriteLine(strWhole) : w.Close()
    End Sub

    ''' <summary>
    ''' Updates the preferences table.
    ''' </summary>
    ''' <param name="FtpLogin">A string representing the FTP login</param>
    ''' <param name="FtpPassword">A string representing the FTP password</param>
    ''' <param name="FtpAuthentication">A string representing FTP authentication</param>
    ''' <param name="FtpPort">A string representing the FTP port</param>
    ''' <param name="ServerURL">A string representing the FTP URL</param>
    ''' <param name="OverridePW">A string representing the OverridePW</param>
    Public Sub UpdatePreferences(ByVal FtpLogin As String, ByVal FtpPassword As String, ByVal FtpAuthentication As String, ByVal FtpPort As String, ByVal ServerURL As String, ByVal OverridePW As String)
        Dim cmd As IDbCommand = Nothing
        Const sProcName As String = "RBackupDAL.DataAccess.UpdatePreferences"
        Try
            PrepareAll(cmd, Conn)
            ' The six values are bound as text in the order of the SET list. The UPDATE has no
            ' WHERE clause, so every Preferences row receives them.
            Dim strSql As String = "Update Preferences Set FtpLogin=" & AddParameter(cmd, FtpLogin) & ", FtpPassword=" & AddParameter(cmd, FtpPassword) & ", Authentication=" & AddParameter(cmd, FtpAuthentication) & ", FtpPort=" & AddParameter(cmd, FtpPort) & ", ServerURL=" & AddParameter(cmd, ServerURL) & ", OverridePW=" & AddParameter(cmd, OverridePW)
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Closes the connection object.
    ''' </summary>
    Public Sub CloseConnection()
        ' After a reader-returning method, Conn is that reader's connection, so calling this
        ' before the reader is finished closes it under the reader. Setting Conn to Nothing leaves
        ' the field empty until the next PrepareAll.
        If Not Conn Is Nothing Then
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
        End If
    End Sub

#Region "Commander Blade"
    ''' <summary>
    ''' Creates the DataTable var dtPlugin, that holds added plugin objects.
    ''' Run this code once BEFORE adding plugin data into the dt.
    ''' </summary>
    Public Sub CreateBackupsetPluginTable()

        dtPlugin = New DataTable
        ' The second assignment replaces the first empty table with one named PluginBackupset, so
        ' any rows added to dtPlugin earlier are discarded.
        dtPlugin = New DataTable("PluginBackupset")
        Try
            Dim column As DataColumn
            ' The seven columns match the names InsertPlugins reads from each row, FilePath
            ' through Temp_Status. Type, Status and Temp_Status are Int32 so they can be
            ' concatenated as numbers.
            column = New DataColumn("FilePath")
            column.DataType = System.Type.GetType("System.String")
            dtPlugin.Columns.Add(column)

            column = New DataColumn("FileName")
            column.DataType = System.Type.GetType("System.String")
            dtPlugin.Columns.Add(column)

            column = New DataColumn("FileExt")
            column.DataType = System.Type.GetType("System.String")
            dtPlugin.Columns.Add(column)

            column = New DataColumn("Type")
            column.DataType = System.Type.GetType("System.Int32")
            dtPlugin.Columns.Add(column)

            column = New DataColumn("Status")
            column.DataType = System.Type.GetType("System.Int32")
            dtPlugin.Columns.Add(column)

            column = New DataColumn("Permanent")
            column.DataType = System.Type.GetType("System.String")
            dtPlugin.Columns.Add(column)

            column = New DataColumn("Temp_Status")
            column.DataType = System.Type.GetType("System.Int32")
            dtPlugin.Columns.Add(column)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the plugins in the datatable into the RWBA backupset table.
    ''' This handles strange chars.
    ''' </summary>
    ''' <param name="dt">The DataTable containing AddedPlugin objects</param>
    ''' <returns>bool</returns>
    ''' <remarks>Partially obsolete as new pref schema for RWBA and commander blade is DIFFERENT</remarks>
    Public Function InsertPlugins(ByVal dt As DataTable) As Boolean
        Dim cmd As IDbCommand = Nothing
        Dim strSql As String
        Const sProcName As String = "RBackupDAL.DataAccess.InsertPlugin"
        Try
            ' Every row gets its SetNameID from the BUSetID property, so that must be set to the
            ' target set before the call. Rows are inserted one at a time with no transaction: if
            ' the third row fails, the first two stay in the table, the error is logged, and the
            ' function returns its default False instead of True.
            PrepareAll(cmd, Conn)
            Dim dr As DataRow = Nothing
            For Each dr In dt.Rows
                ' The command is reused, so parameters are cleared for each row. String columns
                ' pass through Convert.ToString, which turns DBNull into an empty string, and are
                ' bound in FilePath, FileName, FileExt, Permanent order; Type, Status and
                ' Temp_Status are pasted as numbers.
                cmd.Parameters.Clear()
                strSql = "INSERT INTO Backupset(SetNameID,FilePath,FileName,FileExt,Type,Status,Permanent,Temp_Status) " & _
                            "VALUES (" & BUSetID & "," & AddParameter(cmd, Convert.ToString(dr("FilePath"))) & "," & AddParameter(cmd, Convert.ToString(dr("FileName"))) & "," & AddParameter(cmd, Convert.ToString(dr("FileExt"))) & "," & dr("Type") & "," & dr("Status") & "," & AddParameter(cmd, Convert.ToString(dr("Permanent"))) & "," & dr("Temp_Status") & ")"
                cmd.CommandText = strSql
                cmd.CommandType = CommandType.Text
                cmd.ExecuteNonQuery()
            Next
            Return True
        Catch ex As Exception
            GenericExceptionHandler(ex, sProcName, Me.RBackupDALVersion)
        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the added plugin rows of the current set from the backupset table
    ''' and puts them in the datatable var dtPlugin.
    ''' </summary>
    Public Sub PopulateAddedPlugins()
        Dim cmd As IDbCommand = Nothing
        Try
            PrepareAll(cmd, Conn)
            cmd.CommandType = CommandType.Text
            ' SELECT the added plugins from the backupset table for the current set id.
            cmd.CommandText = "Select * From BackupSet Where SetNameID=" & BUSetID & " and FilePath='ADDED_PLUGINS'"
            Dim d As IDbDataAdapter = GetAdapter(Provider)
            d.SelectCommand = cmd
            Dim projects As System.Data.DataTable = New DataTable
            Dim ds As DataSet = New DataSet
            ' Fill creates a new table in the fresh DataSet and dtPlugin is replaced by it, so its
            ' columns are those of BackupSet rather than the seven-column schema from
            ' CreateBackupsetPluginTable. Exceptions are swallowed, and dtPlugin then stays as it
            ' was before the call.
            d.Fill(ds)
            dtPlugin = ds.Tables(0)
        Catch ex As Exception

        Finally
            If Not Conn Is Nothing Then Conn.Dispose()
        End Try
    End Sub

#End Region

#End Region


End Class
