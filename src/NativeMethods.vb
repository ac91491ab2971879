Namespace TorreRio
Friend Class NativeMethods
    ''' <summary>
    ''' Result is negative while the key is held down at the moment of the call. The keyboard state
    ''' comes from Windows Forms (Control.ModifierKeys), which keeps whether Shift or Control is
    ''' down but not which key of the pair: the left and right keys both read the pair's state.
    ''' Other keys read as up.
    ''' </summary>
    Public Shared Function GetAsyncKeyState(ByVal vKey As Integer) As Short
        Dim keyModifier As Keys = If(vKey = Keys.LShiftKey Or vKey = Keys.RShiftKey, Keys.Shift, If(vKey = Keys.LControlKey Or vKey = Keys.RControlKey, Keys.Control, Keys.None))
        Return If((Control.ModifierKeys And keyModifier) <> Keys.None, Short.MinValue, 0S)
    End Function
End Class
End Namespace
