' Stand-in for Microsoft.VisualBasic.Compatibility.VB6 (the VB6 compatibility library, not to be had
' here): only Support.CopyArray and FixedLengthString with its Value, the members 006 daldelio calls.
Option Strict On

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        ''' <summary>A copy of the array (its elements shallow-copied); Nothing for Nothing.</summary>
        Public Function CopyArray(ByVal Source As Object) As Object
            If Source Is Nothing Then Return Nothing
            Return DirectCast(Source, System.Array).Clone()
        End Function

    End Module

    ''' <summary>A VB6 fixed-length string: it holds MaxChars characters, at first all Chr(0); a shorter
    ''' value is padded with spaces, a longer one cut.</summary>
    Public Class FixedLengthString

        Private ReadOnly m_nMaxChars As Integer
        Private m_strValue As String

        Public Sub New(ByVal MaxChars As Integer)
            m_nMaxChars = MaxChars
            m_strValue = New String(ChrW(0), MaxChars)
        End Sub

        Public Property Value() As String
            Get
                Return m_strValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                m_strValue = If(value.Length >= m_nMaxChars, value.Substring(0, m_nMaxChars), value.PadRight(m_nMaxChars))
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return m_strValue
        End Function

    End Class

End Namespace
