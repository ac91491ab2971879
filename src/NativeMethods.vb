Namespace TorreRio
Friend Class NativeMethods
    ''' <summary>
    ''' Result is negative while the key is held down at the moment of the call. user32 is not
    ''' there under Mono: the answer comes from the modifier keys Windows Forms keeps (Shift,
    ''' Control, Alt, left and right alike); any other key reads as up.
    ''' </summary>
    Public Shared Function GetAsyncKeyState(ByVal vKey As Integer) As Short
        Dim keyModifier As Keys = Keys.None
        Select Case CType(vKey, Keys)
            Case Keys.ShiftKey, Keys.LShiftKey, Keys.RShiftKey : keyModifier = Keys.Shift
            Case Keys.ControlKey, Keys.LControlKey, Keys.RControlKey : keyModifier = Keys.Control
            Case Keys.Menu, Keys.LMenu, Keys.RMenu : keyModifier = Keys.Alt
        End Select
        Return If(keyModifier <> Keys.None AndAlso (Control.ModifierKeys And keyModifier) = keyModifier, Short.MinValue, 0S)
    End Function
End Class
End Namespace
