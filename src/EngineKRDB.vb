Partial Module Engine

    ''' <summary>
    ''' Runs one record-store operation (sub-operations 650 to 659). Placeholder until the records issue.
    ''' </summary>
    Public Function runKRDB(ByVal curprog As EngineObj.progdef) As String
        Throw New NotImplementedException("runKRDB")
    End Function

End Module
