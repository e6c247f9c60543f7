Module Module1

    ''' <summary>
    ''' Empty, so running this entry point ends at once.
    ''' </summary>
    Sub Main()

    End Sub

End Module
