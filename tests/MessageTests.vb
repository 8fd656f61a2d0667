''' <summary>
''' What the host does with the extension's messages: usage it records, commands it forwards to
''' the blocker, and input it skips or ends on.
''' </summary>
Public Class MessageTests
    <Fact>
    Public Sub WritesTheReportedTimeWhenTheMinuteChanges()
        ' Starts no later than second 40, so the sends below and the row above fall in the minute
        ' captured next.
        FreshDatabases(40)
        Dim thisMinute As Long = Minute(0)
        ' An existing 10 s for this minute; the two stats messages differ only in case and should
        ' add 2 s each, giving 14.
        Usage("data-browser", "stats", 0, "example.com", 10)
        Using host As New Host()
            For Each message As String In {"stats@Example.COM", "stats@example.com", "strictStats@Strict.com", "titleStats@My Title", "titleStrictStats@Strict Title", "blocked@Blocked.com"}
                host.Send(message)
            Next
            Dim seconds As Func(Of String, String, Object) = Function(table, name) Execute("data-browser", "SELECT seconds FROM " & table & " WHERE date = @0 AND " & If(table.Contains("Title"), "title", "domain") & " = @1 AND user = @2", thisMinute, name, User)
            ' Polls for up to 70 s because the totals are written only once the minute turns; the
            ' scalar is compared as Long because SQLite returns a 64-bit integer.
            Assert.True(WaitFor(Function() Equals(seconds("stats", "example.com"), 14L), 70), "the minute's stats were not added to")
            Assert.Equal(2L, seconds("statsStrict", "strict.com"))
            Assert.Equal(2L, seconds("statsTitle", "my title"))
            Assert.Equal(2L, seconds("statsTitleStrict", "strict title"))
            ' The blocked row must carry a time within the captured minute, from thisMinute to
            ' thisMinute + 59 seconds.
            Assert.InRange(CLng(Execute("data-browser", "SELECT date FROM statsBlocked WHERE domain = 'blocked.com' AND user = @0", User)), thisMinute, thisMinute + 59)
        End Using
    End Sub

    <Fact>
    Public Sub StartsTheBlockerWithEachCommand()
        FreshDatabases()
        ' Each pair holds a message and the blocker line it must produce: fields are split on @,
        ' and a backslash inside a field turns into @, so My\Block reaches the blocker as
        ' My@Block.
        Dim commands As String()() = {({"open-blocker", ""}), ({"pause", "-pause CTMsgHostOrServiceHubHelper start"}),
                                      ({"add-block@My Block@Ex\AMPLE.com", "-add My Block -web ex@ample.com"}), ({"start-block@My\Block", "-start My@Block"}),
                                      ({"start-delay-break@Work", "-start-delay-break Work"}), ({"stop-delay-break@Work", "-stop-delay-break Work"}),
                                      ({"start-random-text-unblock@Work", "-start-random-text-unblock Work"})}
        Using host As New Host()
            For Each command As String() In commands
                ' Counting first puts the new line at index count.
                Dim count As Integer = BlockerLines().Length
                host.Send(command(0))
                Assert.True(WaitFor(Function() BlockerLines().Length > count), "the blocker was not started for " & command(0))
                Assert.Equal(command(1), BlockerLines()(count))
            Next
            ' Two messages in one write: the second one is read as well.
            Dim lines As Integer = BlockerLines().Length
            Dim second As Byte() = Encoding.UTF8.GetBytes("""pause""")
            ' The first frame's length, 14, is the 12 bytes of open-blocker plus its two quotes;
            ' the second frame follows in the same write.
            host.SendBytes(14, Encoding.UTF8.GetBytes("""open-blocker""").Concat(BitConverter.GetBytes(second.Length)).Concat(second).ToArray())
            Assert.True(WaitFor(Function() BlockerLines().Length = lines + 2), "a message sent with another was lost")
        End Using
    End Sub

    <Fact>
    Public Sub SkipsBadMessagesAndEndsWhenItsInputCloses()
        FreshDatabases()
        Using host As New Host()
            ' Waits for the start message so that the bad frames arrive while the host is reading.
            host.NextMessage()
            ' Twelve bytes that are not a JSON string.
            host.SendBytes(12, Encoding.UTF8.GetBytes("open-blocker"))
            ' A well-formed JSON string of 1 + 12 + 2034 + 1 = 2048 bytes, which the host should
            ' also skip.
            host.SendBytes(2048, Encoding.UTF8.GetBytes("""open-blocker" & New String(" "c, 2034) & """"))
            host.Send("open-blocker")
            Assert.True(WaitFor(Function() BlockerLines().Length > 0))
            ' Gives any late blocker line from the skipped frames time to show.
            Thread.Sleep(1500)
            Assert.Single(BlockerLines())
            host.Process.StandardInput.Close()
            Assert.True(host.Process.WaitForExit(10000))
            ' Closing the input must end the host on its own, with exit code 0.
            Assert.Equal(0, host.Process.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub WritesAFailureToTheErrorLog()
        FreshDatabases()
        ' Without the settings table the host's read fails; waiting for its message gives it time
        ' to log SQLite's error.
        Execute("data-app", "DROP TABLE settings")
        Using host As New Host()
            host.NextMessage()
            Assert.Contains("no such table: settings", File.ReadAllText(ErrorLog))
        End Using
    End Sub
End Class
