Partial Class Form1
    ''' <summary>
    ''' Runs the designer's InitializeComponent so that the form's controls exist before any other
    ''' code uses them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
