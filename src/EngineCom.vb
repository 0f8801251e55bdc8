Partial Module Engine

    ''' <summary>
    ''' Serial statements and functions. Placeholders until the serial issue.
    ''' </summary>
    Public Function doruncom(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As Integer
        Throw New NotImplementedException("doruncom")
    End Function

    Public Function runcomdtr(ByVal curprog As EngineObj.progdef) As Integer
        Throw New NotImplementedException("runcomdtr")
    End Function

    Public Function runcomrts(ByVal curprog As EngineObj.progdef) As Integer
        Throw New NotImplementedException("runcomrts")
    End Function

    Public Function runcompurge(ByVal curprog As EngineObj.progdef) As Integer
        Throw New NotImplementedException("runcompurge")
    End Function

    Public Function runcomsuspend(ByVal curprog As EngineObj.progdef) As Integer
        Throw New NotImplementedException("runcomsuspend")
    End Function

    Public Function runcomgetpacket(ByVal curprog As EngineObj.progdef) As Integer
        Throw New NotImplementedException("runcomgetpacket")
    End Function

    Public Function runcomclose(ByVal curprog As EngineObj.progdef) As Integer
        Throw New NotImplementedException("runcomclose")
    End Function

    Public Function runcomoutput(ByVal curprog As EngineObj.progdef) As Integer
        Throw New NotImplementedException("runcomoutput")
    End Function

End Module
