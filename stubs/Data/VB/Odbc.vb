' Stands in for System.Data.Odbc in Visual Basic projects: the same ODBC (unixODBC, driver SQLite3) underneath, with the
' Jet and T-SQL forms SQLite lacks translated first. Compiled into each VB project that uses it (a source type wins over
' System.Data's); the work is done by stubs/Data/DataStandIn. Only the members 008's RBackupDAL calls.
Imports System.Data
Imports DataStandIn

Namespace Global.System.Data.Odbc

    Public NotInheritable Class OdbcConnection
        Inherits StandInConnection(Of OdbcCommand, OdbcTransaction)

        Public Sub New()
            MyBase.New(False)
        End Sub

        Protected Overrides Function CreateException(ByVal err As StandInException) As Exception
            Return New OdbcException(err)
        End Function

        Protected Overrides Function CreateTransaction(ByVal level As IsolationLevel) As StandInTransaction
            Return New OdbcTransaction(Me, level)
        End Function
    End Class

    Public NotInheritable Class OdbcCommand
        Inherits StandInCommand(Of OdbcConnection, OdbcTransaction, OdbcParameter, OdbcParameterCollection, OdbcDataReader)

        Public Sub New()
            MyBase.New(Nothing, Nothing, Nothing)
        End Sub

        Protected Overrides ReadOnly Property BindByName As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Function CreateReader(ByVal source As ReaderSource) As StandInDataReader
            Return New OdbcDataReader(source)
        End Function
    End Class

    Public NotInheritable Class OdbcDataReader
        Inherits StandInDataReader

        Friend Sub New(ByVal source As ReaderSource)
            MyBase.New(source)
        End Sub
    End Class

    Public NotInheritable Class OdbcTransaction
        Inherits StandInTransaction(Of OdbcConnection)

        Friend Sub New(ByVal connection As OdbcConnection, ByVal level As IsolationLevel)
            MyBase.New(connection, level)
        End Sub
    End Class

    Public NotInheritable Class OdbcDataAdapter
        Inherits StandInDataAdapter(Of OdbcCommand)

        Public Sub New()
            MyBase.New(Nothing)
        End Sub
    End Class

    Public NotInheritable Class OdbcParameter
        Inherits StandInParameter
    End Class

    Public NotInheritable Class OdbcParameterCollection
        Inherits StandInParameterCollection(Of OdbcParameter)
    End Class

    Public NotInheritable Class OdbcException
        Inherits Common.DbException

        Private ReadOnly _errors As OdbcErrorCollection

        Friend Sub New(ByVal err As StandInException)
            MyBase.New(err.Message, err)
            _errors = New OdbcErrorCollection(err)
        End Sub

        Public ReadOnly Property Errors As OdbcErrorCollection
            Get
                Return _errors
            End Get
        End Property
    End Class

    Public NotInheritable Class OdbcErrorCollection
        Inherits StandInErrorCollection(Of OdbcError)

        Friend Sub New(ByVal err As StandInException)
            MyBase.New(err, Function(e) New OdbcError(e))
        End Sub
    End Class

    Public NotInheritable Class OdbcError
        Private ReadOnly _error As StandInError

        Friend Sub New(ByVal err As StandInError)
            _error = err
        End Sub

        Public ReadOnly Property Message As String
            Get
                Return _error.Message
            End Get
        End Property

        Public ReadOnly Property Source As String
            Get
                Return _error.Source
            End Get
        End Property
    End Class

End Namespace
