' Stand-in for the blocker program that the host starts for the extension's commands. It appends
' the arguments it was given, as one line, to blocker.log beside itself, holding a lock on the file
' while it writes so that copies started at once each keep their line. It writes nothing to
' standard output and reads nothing from standard input, which it shares with the browser's pipe.
Module BlockerModule

    Sub Main(args As String())
        Using log As New FileStream(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "blocker.log"), FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
            Do
                Try
                    log.Lock(0, Long.MaxValue)
                    Exit Do
                Catch ex As IOException
                    Threading.Thread.Sleep(10)
                End Try
            Loop
            log.Seek(0, SeekOrigin.End)
            Dim writer As New StreamWriter(log)
            writer.WriteLine(String.Join(" ", args))
            writer.Flush()
            log.Unlock(0, Long.MaxValue)
        End Using
    End Sub

End Module
