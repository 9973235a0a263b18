Module module1
    ''' <summary>
    ''' Starts the application with Form4 as the main form.
    ''' </summary>
    Public Sub Main()
        Dim GameForm As New Form4
        Application.Run(GameForm)
    End Sub
End Module
