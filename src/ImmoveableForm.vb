''' <summary>
''' A form that can be locked in place: with Moveable False, the system Move command and caption
''' drags are swallowed.
''' </summary>
Public Class ImmoveableForm
    Inherits Form

    Public Property Moveable As Boolean = True

    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_SYSCOMMAND As Integer = &H112
        Const WM_NCLBUTTONDOWN As Integer = &HA1
        Const SC_MOVE As Long = &HF010
        Const HTCAPTION As Long = 2
        If Not Moveable Then
            If m.Msg = WM_SYSCOMMAND AndAlso (m.WParam.ToInt64() And &HFFF0L) = SC_MOVE Then Exit Sub
            If m.Msg = WM_NCLBUTTONDOWN AndAlso m.WParam.ToInt64() = HTCAPTION Then Exit Sub
        End If
        MyBase.WndProc(m)
    End Sub

End Class
