' Holds one string, which the constructor sets and Name then reads or replaces.
Namespace TorreRio
Public Class CStringItem

    Private _str As String

    Sub New(ByVal str As String)
        Me._str = str
    End Sub

    ''' <summary>
    ''' Name uses the constructor's string as its own storage, so setting it overwrites that string.
    ''' </summary>
    Public Property Name() As String
        Get
            Return _str
        End Get
        Set(ByVal value As String)
            _str = value
        End Set
    End Property

End Class
End Namespace
