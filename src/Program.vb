Imports MarcoPoloExport.def

Public Module Program

    ''' <summary>
    ''' MarcoPoloExport [/all]: prints the result text, exits 0 when the generation succeeded, 1 otherwise.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        Dim result As String = ""
        LoadSettings()
        Dim r As Boolean = MarcoPoloGenerate.StartGeneration(result, args.Contains("/all"))
        Console.WriteLine(result)
        Return If(r, 0, 1)
    End Function

End Module
