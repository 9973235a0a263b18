Module module1
    ''' <summary>
    ''' Starts the application with Form1 as the main form.
    ''' </summary>
    Public Sub Main()
        Dim GameForm As New Form1
        Application.Run(GameForm)
    End Sub
End Module
