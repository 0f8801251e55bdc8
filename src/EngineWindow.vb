Partial Module Engine

    ''' <summary>
    ''' Runs one window statement (sub-operations 550 to 613). Placeholder until the window issue.
    ''' </summary>
    Public Sub runwindow(ByVal curprog As EngineObj.progdef)
        Throw New NotImplementedException("runwindow")
    End Sub

End Module
