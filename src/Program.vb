''' <summary>
''' Starts the program by running the importProfiles form until it closes.
''' </summary>
Module Program
    Sub Main()
        Application.Run(New importProfiles())
    End Sub
End Module
