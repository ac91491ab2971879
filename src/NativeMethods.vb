Namespace TorreRio
Friend Class NativeMethods
    ''' <summary>
    ''' Result is negative while the key is held down at the moment of the call.
    ''' </summary>
    Public Declare Ansi Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Short
End Class
End Namespace
