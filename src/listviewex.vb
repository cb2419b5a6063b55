''' <summary>
''' Hides the ListView's horizontal scrollbar by clearing WS_HSCROLL from the window style each time
''' Windows asks for the non-client size. DebuggerStepThrough makes the debugger step over this
''' class.
''' </summary>
<System.Diagnostics.DebuggerStepThrough()> _
Public Class ListViewEx
    Inherits ListView


    Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, _
        ByVal nIndex As Integer) As Integer
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, _
        ByVal nIndex As Integer, ByVal dwNewInteger As Integer) _
        As Integer

    Const WM_NCCALCSIZE As Integer = &H83
    Const GWL_STYLE As Integer = -16
    Const WS_HSCROLL As Integer = &H100000

    Private ReadOnly showVerScrollBar As Boolean = True
    Private ReadOnly showHorScrollBar As Boolean = True


    Protected Overrides Sub WndProc( _
        ByRef m As System.Windows.Forms.Message)
        ' The bit is cleared before MyBase.WndProc, so the size calculation leaves no room for a
        ' horizontal bar; the style is rewritten only when the bit is set.
        If m.Msg = WM_NCCALCSIZE Then
            Dim style As Integer = GetWindowLong(Me.Handle.ToInt32, GWL_STYLE)
            If (style And WS_HSCROLL) <> 0 Then
                SetWindowLong(Me.Handle.ToInt32, GWL_STYLE, style And Not WS_HSCROLL)
            End If
        End If
        MyBase.WndProc(m)
    End Sub


End Class
