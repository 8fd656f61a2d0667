<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Sets up the data files that the host reads, from the schema, and starts the built host.
''' </summary>
Module HostHarness
    Public ReadOnly BuildFolder As String = Path.GetDirectoryName(New Uri(GetType(HostHarness).Assembly.CodeBase).LocalPath).Replace("/tests/bin/", "/src/bin/") & "/"
    Public ReadOnly DataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Cold Turkey\"
    Public ReadOnly ErrorLog As String = DataFolder & "logs\error.log"
    Public ReadOnly BlockerLog As String = BuildFolder & "blocker.log"
    Public ReadOnly User As String = Environment.UserName

    ''' <summary>
    ''' Makes the three databases anew from the schema and removes the logs. It first waits while
    ''' the day is under ten minutes old or the minute nearly over, so that inputs set relative
    ''' to now land in the window that the host counts.
    ''' </summary>
    Public Sub FreshDatabases(Optional lastSecond As Integer = 54)
        Do While Now.TimeOfDay.TotalMinutes < 10 OrElse Now.Second > lastSecond
            Thread.Sleep(500)
        Loop
        For Each name As String In {"data-app", "data-browser", "data-helper"}
            File.Delete(DataFolder & name & ".db")
            Execute(name, File.ReadAllText(BuildFolder & "../../../schema/" & name & ".sql"))
        Next
        File.Delete(ErrorLog)
        File.Delete(BlockerLog)
    End Sub

    ''' <summary>
    ''' Runs SQL on a database, with values as the parameters @0, @1 and so on.
    ''' </summary>
    Public Function Execute(database As String, sql As String, ParamArray values As Object()) As Object
        Using connection As New SQLiteConnection("Data Source=" & DataFolder & database & ".db")
            connection.Open()
            Using command As New SQLiteCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@" & i, values(i))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Stores settings, written in Json.NET's lenient form, as the blocker does.
    ''' </summary>
    Public Sub SaveSettings(json As String)
        Execute("data-app", "INSERT OR REPLACE INTO settings (key, value) VALUES ('settings', @0)", JObject.Parse(json).ToString(Formatting.None))
    End Sub

    ''' <summary>
    ''' An enabled continuous block for all users, started yesterday; more members replace these.
    ''' </summary>
    Public Function Block(web As String, Optional more As String = "") As String
        Return "{enabled:'true',type:'continuous',break:'none',users:'all',startTime:'" & Stamp(Now.AddDays(-1)) & "',web:[" & web & "]" & more & "}"
    End Function

    ''' <summary>
    ''' A time in the settings' "year,month,day,hour,minute" form.
    ''' </summary>
    Public Function Stamp(time As DateTime) As String
        Return time.ToString("yyyy,M,d,H,m")
    End Function

    ''' <summary>
    ''' Local seconds since 1970 of the start of the minute that lies minutes away from this one.
    ''' </summary>
    Public Function Minute(minutes As Integer) As Long
        Return CLng((Now.Date.AddHours(Now.Hour).AddMinutes(Now.Minute + minutes) - New DateTime(1970, 1, 1)).TotalSeconds)
    End Function

    ''' <summary>
    ''' Adds a usage row (date, name, seconds, user) for this user.
    ''' </summary>
    Public Sub Usage(database As String, table As String, minutes As Integer, name As String, seconds As Integer)
        Execute(database, "INSERT INTO " & table & " VALUES (@0, @1, @2, @3)", Minute(minutes), name, seconds, User)
    End Sub

    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim deadline As DateTime = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > deadline Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Function Strings(token As JToken) As String()
        Return token.ToObject(Of String())()
    End Function

    Public Function BlockerLines() As String()
        Return If(File.Exists(BlockerLog), File.ReadAllLines(BlockerLog), New String() {})
    End Function
End Module

''' <summary>
''' The built host, started and spoken to as the browser does: framed messages both ways.
''' </summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly Process As Process
    Private ReadOnly messages As New BlockingCollection(Of JObject)

    Public Sub New(Optional exe As String = Nothing)
        Process = Process.Start(New ProcessStartInfo(If(exe, BuildFolder & "CTMsgHostEdge.exe")) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        Dim output As New BinaryReader(Process.StandardOutput.BaseStream)
        Dim reader As New Thread(
            Sub()
                Try
                    Do
                        messages.Add(JObject.Parse(Encoding.UTF8.GetString(output.ReadBytes(output.ReadInt32()))))
                    Loop
                Catch ex As EndOfStreamException
                End Try
            End Sub) With {.IsBackground = True}
        reader.Start()
    End Sub

    ''' <summary>
    ''' The next message, or a failure after the given seconds.
    ''' </summary>
    Public Function NextMessage(Optional seconds As Integer = 15) As JObject
        Dim message As JObject = Nothing
        Assert.True(messages.TryTake(message, seconds * 1000), "the host sent no message")
        Return message
    End Function

    ''' <summary>
    ''' The next message's entries, one a block.
    ''' </summary>
    Public Function Blocks() As JToken
        Return NextMessage()("blockListInfo")("blocks")
    End Function

    ''' <summary>
    ''' The next message's entry for a block.
    ''' </summary>
    Public Function Entry(name As String) As JObject
        Return Blocks()(name)
    End Function

    ''' <summary>
    ''' Sends raw bytes under a length, then gives the host time to take them alone.
    ''' </summary>
    Public Sub SendBytes(length As Integer, data As Byte())
        Dim input As Stream = Process.StandardInput.BaseStream
        input.Write(BitConverter.GetBytes(length), 0, 4)
        input.Write(data, 0, data.Length)
        input.Flush()
        Thread.Sleep(400)
    End Sub

    Public Sub Send(text As String)
        Dim data As Byte() = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(text))
        SendBytes(data.Length, data)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Process.HasExited Then Process.Kill()
    End Sub
End Class
