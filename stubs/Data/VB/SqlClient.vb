' Stands in for System.Data.SqlClient in Visual Basic projects (no SQL Server runs here): compiled into each VB project that
' uses it (a source type wins over System.Data's). Each database is a SQLite file in the folder the SQLSERVER_STANDIN_DIR
' setting names; the work is done by stubs/Data/DataStandIn. Only the members 009's DBModule calls.
Imports System.Data
Imports DataStandIn

Namespace Global.System.Data.SqlClient

    Public NotInheritable Class SqlConnection
        Inherits StandInConnection(Of SqlCommand, SqlTransaction)

        Public Sub New()
            MyBase.New(True)
        End Sub

        Protected Overrides Function CreateException(ByVal err As StandInException) As Exception
            Return New SqlException(err)
        End Function

        Protected Overrides Function CreateTransaction(ByVal level As IsolationLevel) As StandInTransaction
            Return New SqlTransaction(Me, level)
        End Function
    End Class

    Public NotInheritable Class SqlCommand
        Inherits StandInCommand(Of SqlConnection, SqlTransaction, SqlParameter, SqlParameterCollection, SqlDataReader)

        Public Sub New()
            MyBase.New(Nothing, Nothing, Nothing)
        End Sub

        Protected Overrides ReadOnly Property BindByName As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function CreateReader(ByVal source As ReaderSource) As StandInDataReader
            Return New SqlDataReader(source)
        End Function
    End Class

    Public NotInheritable Class SqlDataReader
        Inherits StandInDataReader

        Friend Sub New(ByVal source As ReaderSource)
            MyBase.New(source)
        End Sub
    End Class

    Public NotInheritable Class SqlTransaction
        Inherits StandInTransaction(Of SqlConnection)

        Friend Sub New(ByVal connection As SqlConnection, ByVal level As IsolationLevel)
            MyBase.New(connection, level)
        End Sub
    End Class

    Public NotInheritable Class SqlParameter
        Inherits StandInParameter
    End Class

    Public NotInheritable Class SqlParameterCollection
        Inherits StandInParameterCollection(Of SqlParameter)
    End Class

    Public NotInheritable Class SqlException
        Inherits Common.DbException

        Private ReadOnly _errors As SqlErrorCollection

        Friend Sub New(ByVal err As StandInException)
            MyBase.New(err.Message, err)
            _errors = New SqlErrorCollection(err)
        End Sub

        Public ReadOnly Property Errors As SqlErrorCollection
            Get
                Return _errors
            End Get
        End Property

        Public ReadOnly Property Number As Integer
            Get
                Return _errors(0).Number
            End Get
        End Property
    End Class

    Public NotInheritable Class SqlErrorCollection
        Inherits StandInErrorCollection(Of SqlError)

        Friend Sub New(ByVal err As StandInException)
            MyBase.New(err, Function(e) New SqlError(e))
        End Sub
    End Class

    Public NotInheritable Class SqlError
        Private ReadOnly _error As StandInError

        Friend Sub New(ByVal err As StandInError)
            _error = err
        End Sub

        Public ReadOnly Property Number As Integer
            Get
                Return _error.Number
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return GetType(SqlError).FullName & ": " & _error.Message
        End Function
    End Class

End Namespace
