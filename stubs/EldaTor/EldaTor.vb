' Stand-in for the program EldaTor, which Update updates and restarts: it notes in EldaTor.log,
' in its working directory, that it was started and with which arguments, and exits.
Module EldaTor
    Sub Main(ByVal args() As String)
        IO.File.AppendAllText("EldaTor.log", "started " & String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
