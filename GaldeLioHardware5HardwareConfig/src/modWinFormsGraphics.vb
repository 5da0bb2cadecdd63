''' <summary>
''' Drawing helpers for WinForms controls.
''' </summary>
Friend Module modWinFormsGraphics

    ''' <summary>
    ''' Turns double buffering on or off for a control, whose DoubleBuffered property is protected.
    ''' </summary>
    Public Sub EnableDoubleBuffering(control As Control, enable As Boolean)
        GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(control, enable, Nothing)
    End Sub
End Module
