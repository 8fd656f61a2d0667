' Stand-in for the blocker program that the host starts for the extension's commands. It appends
' the arguments it was given, as one line, to blocker.log beside itself. It writes nothing to
' standard output and reads nothing from standard input, which it shares with the browser's pipe.
Module BlockerModule

    Sub Main(args As String())
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "blocker.log"), String.Join(" ", args) & Environment.NewLine)
    End Sub

End Module
