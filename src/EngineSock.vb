Partial Module Engine

    ''' <summary>
    ''' Runs one socket statement (sub-operations 660 to 671). Placeholder until the sockets issue.
    ''' </summary>
    Public Function dorunsock(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As Int32
        Throw New NotImplementedException("dorunsock")
    End Function

    Public Function procsockdata(ByVal curprog As EngineObj.progdef) As String
        Throw New NotImplementedException("procsockdata")
    End Function

    Public Function procsockdata2(ByVal curprog As EngineObj.progdef, ByVal code As Integer) As Int32
        Throw New NotImplementedException("procsockdata2")
    End Function

End Module
