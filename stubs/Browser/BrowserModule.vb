' Stand-in for the browser's part of native messaging. It starts the host exe named by its
' argument, sends each line of its standard input as one message (the line as a JSON string, its
' UTF-8 length as 4 bytes little-endian, then the bytes) and prints each message that the host
' sends, one a line. At the end of its input it closes the host's input and waits for the host.
Module BrowserModule

    Sub Main(args As String())
        Dim host As New Process()
        host.StartInfo = New ProcessStartInfo(Path.GetFullPath(args(0))) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        host.Start()
        Dim printer As New Threading.Thread(Sub() PrintMessages(New BinaryReader(host.StandardOutput.BaseStream)))
        printer.Start()

        Dim toHost As Stream = host.StandardInput.BaseStream
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Dim data As Byte() = Text.Encoding.UTF8.GetBytes("""" & line.Replace("\", "\\").Replace("""", "\""") & """")
            toHost.Write(BitConverter.GetBytes(data.Length), 0, 4)
            toHost.Write(data, 0, data.Length)
            toHost.Flush()
            line = Console.ReadLine()
        Loop

        toHost.Close()
        host.WaitForExit()
        printer.Join()
    End Sub

    ''' <summary>
    ''' Prints each framed message from the host until its output ends.
    ''' </summary>
    Private Sub PrintMessages(fromHost As BinaryReader)
        Try
            Do
                Console.WriteLine(Text.Encoding.UTF8.GetString(fromHost.ReadBytes(fromHost.ReadInt32())))
            Loop
        Catch ex As EndOfStreamException
        End Try
    End Sub

End Module
