''' <summary>
''' Holds one file entry as a path, name and extension plus a status value, with plain get/set
''' properties and no logic of its own. IEStatus is exposed as Integer but stored as a Byte, so
''' setting a value outside 0 to 255 makes CByte throw an OverflowException.
''' </summary>
Public Class FileSelection

    Private _strFilePath As String
    Private _strFileName As String
    Private _strFileExt As String
    Private _IEStatus As Byte

    Public Property FilePath() As String
        Get
            Return _strFilePath
        End Get
        Set(ByVal value As String)
            _strFilePath = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _strFileName
        End Get
        Set(ByVal value As String)
            _strFileName = value
        End Set
    End Property

    Public Property FileExt() As String
        Get
            Return _strFileExt
        End Get
        Set(ByVal value As String)
            _strFileExt = value
        End Set
    End Property

    Public Property IEStatus() As Integer
        Get
            Return _IEStatus
        End Get
        Set(ByVal value As Integer)
            _IEStatus = CByte(value)
        End Set
    End Property

End Class
