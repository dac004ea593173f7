' Stand-in, compiled only off Windows, for the one member of System.Diagnostics.Process that the
' program calls: Mono cannot open a document with its associated program, so Start shows the file
' as a viewer would here, by writing its text to standard output.
Friend Class Process
    Public Shared Sub Start(fileName As String)
        Console.Write(IO.File.ReadAllText(fileName))
    End Sub
End Class
