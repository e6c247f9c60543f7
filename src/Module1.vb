''' <summary>
''' Starts the program by showing a new Form1 and running its message loop until that window closes.
''' </summary>
Module Module1

    Sub Main()
        Application.Run(New Form1())
    End Sub

End Module
