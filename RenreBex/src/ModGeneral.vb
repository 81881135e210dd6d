''' <summary>
''' General helpers shared by the program.
''' </summary>
Module ModGeneral

    ''' <summary>
    ''' Turns the escapes typed in a command-line message back into typography: "\n" becomes a new
    ''' line, e.g. "Event Title : \n\n- Opening Night - " gives the title, an empty line, then the
    ''' rest.
    ''' </summary>
    Public Function RestoreTypographics2(ByVal sText As String) As String

        Return sText.Replace("\n", vbLf)

    End Function

End Module
