''' <summary>
''' Allowances and breaks, from usage rows written before the host starts.
''' </summary>
Public Class UsageTests
    ''' <summary>
    ''' A time, such as the end of an unlock, in the "year,month,day,hour,minute,second" form.
    ''' </summary>
    Private Shared Function Moment(time As DateTime) As String
        ' Unlike Stamp, this keeps the seconds.
        Return time.ToString("yyyy,M,d,H,m,s")
    End Function

    <Fact>
    Public Sub CountsTheSitesAndAppsOfABlockAgainstItsAllowance()
        FreshDatabases()
        ' break 30 gives a 30-minute allowance of 1800 s; file:/opt/x/Game.exe should match both
        ' its bare file name and its full path in lower case, folder: anything under it, win10: a
        ' windowsapps path ending in .player, and title: the lower-case window title.
        SaveSettings("{blocks:{Work:" & Block("'a.com'", ",break:'30',exceptions:['free.a.com'],apps:['file:/opt/x/Game.exe','folder:/opt/tools/','win10:player','title:Chat']") & "}}")
        Usage("data-browser", "stats", -1, "a.com", 50)
        ' a.com and sub.a.com share one minute, so their 100 s is capped at 60.
        Usage("data-browser", "stats", -1, "sub.a.com", 50)
        Usage("data-browser", "stats", -2, "a.com/path", 10)
        Usage("data-browser", "stats", -2, "free.a.com", 20)
        ' other.com is not in the block and adds nothing.
        Usage("data-browser", "stats", -2, "other.com", 40)
        Usage("data-helper", "statsApp", -3, "game.exe", 5)
        Usage("data-helper", "statsApp", -3, "/opt/x/game.exe", 5)
        Usage("data-helper", "statsApp", -4, "/opt/tools/run", 7)
        Usage("data-helper", "statsApp", -5, "c:/program files/windowsapps/vendor.player", 8)
        Usage("data-helper", "statsTitle", -6, "chat", 9)
        ' A strict row is ignored while statsStrict is unset.
        Usage("data-browser", "statsStrict", -7, "a.com", 30)
        Using host As New Host()
            Dim work As JObject = host.Entry("Work")
            ' 60 (a minute at most) + 10 + 20 - 20 (the exception) + 10 + 7 + 8 + 9; no strict rows.
            Assert.Equal("1800", CStr(work("allowance")))
            ' 1800 - 104 = 1696 seconds left.
            Assert.Equal(CStr(1800 - 104), CStr(work("allowanceRemaining")))
            ' While allowance remains, the sites move from blockList to allowanceUrlList and the
            ' title moves to allowanceTitleList.
            Assert.Equal({"a.com"}, Strings(work("allowanceUrlList")))
            Assert.Equal({"Chat"}, Strings(work("allowanceTitleList")))
            Assert.Empty(work("blockList"))
        End Using
    End Sub

    <Fact>
    Public Sub CountsTheStrictTablesOnlyWhenStatsStrictIsTrue()
        FreshDatabases()
        Usage("data-browser", "stats", -1, "a.com", 10)
        Usage("data-browser", "statsStrict", -2, "a.com", 20)
        Usage("data-helper", "statsAppStrict", -2, "game.exe", 5)
        ' With false, 1800 - 10 = 1790; with true, the strict site and app rows count too: 1800 -
        ' 10 - 20 - 5 = 1765.
        For Each strict As String() In {({"false", "1790"}), ({"true", "1765"})}
            SaveSettings("{blocks:{Work:" & Block("'a.com'", ",break:'30',apps:['file:/opt/game.exe']") & "},settings:{statsStrict:'" & strict(0) & "'}}")
            Using host As New Host()
                Assert.Equal(strict(1), CStr(host.Entry("Work")("allowanceRemaining")))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub BlocksWhenTheAllowanceIsUsedAndLocksItWithBlockAllowance()
        FreshDatabases()
        ' Used has break 1, a 60 s allowance, which the 60 s row below spends; blockAllowance
        ' should replace Left's password lock with break-usage and drop its password.
        SaveSettings("{blocks:{Used:" & Block("'a.com'", ",break:'1'") & ",Left:" & Block("'b.com'", ",break:'30',lock:'password',password:'x'") & "},settings:{blockAllowance:'true'}}")
        Usage("data-browser", "stats", -1, "a.com", 60)
        Using host As New Host()
            Dim blocks As JToken = host.Blocks()
            Assert.Equal({"a.com"}, Strings(blocks("Used")("blockList")))
            Assert.Equal("0", CStr(blocks("Used")("allowanceRemaining")))
            Assert.Equal("", CStr(blocks("Used")("lock")))
            Assert.Equal("break-usage", CStr(blocks("Left")("lock")))
            Assert.Equal("", CStr(blocks("Left")("password")))
        End Using
    End Sub

    <Fact>
    Public Sub CountsAnAllowancePeriodInARollingWindowOrSinceTheDailyReset()
        FreshDatabases()
        ' The daily reset lies 30 minutes back, so only rows after it count for Daily.
        Dim reset As DateTime = Now.AddMinutes(-30)
        ' allowance,3,m,60 means 3 minutes, or 180 s, over the last 60 minutes.
        SaveSettings("{blocks:{Rolling:" & Block("'a.com'", ",break:'allowance,3,m,60,0,0,0'") &
                     ",Daily:" & Block("'a.com'", ",break:'allowance,3,m,day,0," & reset.Hour & "," & reset.Minute & "'") & "}}")
        Usage("data-browser", "stats", -10, "a.com", 40)
        Usage("data-browser", "stats", -45, "a.com", 40)
        Usage("data-browser", "stats", -90, "a.com", 40)
        Using host As New Host()
            Dim blocks As JToken = host.Blocks()
            Assert.Equal("180", CStr(blocks("Rolling")("allowance")))
            ' Rolling counts the rows 10 and 45 minutes back, so 180 - 80 = 100; Daily counts only
            ' the one 10 minutes back, so 180 - 40 = 140.
            Assert.Equal("100", CStr(blocks("Rolling")("allowanceRemaining")))
            Assert.Equal("140", CStr(blocks("Daily")("allowanceRemaining")))
        End Using
    End Sub

    <Fact>
    Public Sub AlternatesPomodoroWorkAndBreak()
        FreshDatabases()
        ' break 2,3 means 2 minutes of work, then 3 of break: Working began a minute ago and has 1
        ' minute of work left; Resting began 3 minutes ago, past its 2 working minutes and 1 into
        ' its break, so 2 are left.
        SaveSettings("{blocks:{Working:" & Block("'a.com'", ",break:'2,3',pomodoroTime:'" & Stamp(Now.AddMinutes(-1)) & "'") &
                     ",Resting:" & Block("'a.com'", ",break:'2,3',pomodoroTime:'" & Stamp(Now.AddMinutes(-3)) & "'") & "}}")
        Using host As New Host()
            Dim blocks As JToken = host.Blocks()
            Assert.Equal({"work", "1"}, {CStr(blocks("Working")("pomodoroPeriodState")), CStr(blocks("Working")("pomodoroPeriodRemaining"))})
            Assert.Equal({"a.com"}, Strings(blocks("Working")("blockList")))
            Assert.Equal({"break", "2"}, {CStr(blocks("Resting")("pomodoroPeriodState")), CStr(blocks("Resting")("pomodoroPeriodRemaining"))})
            ' During the break the sites are not blocked.
            Assert.Empty(blocks("Resting")("blockList"))
        End Using
    End Sub

    <Fact>
    Public Sub EarnsARewardBreakFromTheAppTimeOfTheFrozenBlock()
        FreshDatabases()
        Dim reset As DateTime = Now.AddMinutes(-30)
        ' reward,1,2 with a daily reset 30 minutes back, so both usage rows fall in the counted
        ' period.
        SaveSettings("{blocks:{'Frozen Turkey':" & Block("'f.com'") & ",Earn:" & Block("'a.com'", ",break:'reward,1,2,day,0," & reset.Hour & "," & reset.Minute & "'") & "}}")
        Usage("data-helper", "statsApp", -2, "editor.exe", 200)
        Usage("data-browser", "stats", -1, "a.com", 60)
        Using host As New Host()
            Dim earn As JObject = host.Entry("Earn")
            ' floor((200 - 60) / 60) rewards of 2 minutes, less the 60 s spent on the block.
            Assert.Equal({"break", "3"}, {CStr(earn("pomodoroPeriodState")), CStr(earn("pomodoroPeriodRemaining"))})
            Assert.Equal({"a.com"}, Strings(earn("allowanceUrlList")))
        End Using
    End Sub

    <Fact>
    Public Sub UnlocksForRandomTextAndInsideTheDelayWindow()
        FreshDatabases()
        ' The unlock ends five minutes from now, to the second.
        Dim soon As String = Moment(Now.AddMinutes(5))
        Dim text As String = "randomText,5,7,3,break," & soon
        Dim delay As String = "delay,5,7,10,delay," & soon
        ' Later's end lies 30 minutes ahead, and the test expects that block to stay locked and
        ' blocking.
        Dim later As String = "delay,5,7,10,delay," & Moment(Now.AddMinutes(30))
        SaveSettings("{blocks:{Text:" & Block("'a.com'", ",break:'" & text & "',lock:'password',password:'x'") &
                     ",Delay:" & Block("'a.com'", ",break:'" & delay & "'") & ",Later:" & Block("'a.com'", ",break:'" & later & "'") & "}}")
        Using host As New Host()
            Dim blocks As JToken = host.Blocks()
            ' Each row holds a block name, its expected lock and its expected allowance; the lock
            ' is the whole break string.
            For Each unlock As String() In {({"Text", text, "7"}), ({"Delay", delay, "10"})}
                Dim entry As JToken = blocks(unlock(0))
                Assert.Equal(unlock(1), CStr(entry("lock")))
                Assert.Equal("", CStr(entry("password")))
                Assert.Equal(unlock(2), CStr(entry("allowance")))
                ' 300 s until soon, less the seconds that pass before the host works it out, hence
                ' the range 290 to 300.
                Assert.InRange(CInt(entry("allowanceRemaining")), 290, 300)
                Assert.Empty(entry("blockList"))
            Next
            Assert.Equal(later, CStr(blocks("Later")("lock")))
            Assert.Equal({"a.com"}, Strings(blocks("Later")("blockList")))
        End Using
    End Sub

    <Fact>
    Public Sub CountsSessionsFromRunsOfUsedMinutes()
        FreshDatabases()
        SaveSettings("{blocks:{Work:" & Block("'a.com'", ",break:'sessions,3,120,0,0,0,0'") & "}}")
        ' The rows at -20 and -19 are adjacent minutes and form one session, while -10 begins a
        ' second, so 3 - 2 = 1 session remains and the allowance reads x.
        For Each minutes As Integer In {-20, -19, -10}
            Usage("data-browser", "stats", minutes, "a.com", 30)
        Next
        Using host As New Host()
            Dim work As JObject = host.Entry("Work")
            Assert.Equal({"x", "1"}, {CStr(work("allowance")), CStr(work("allowanceRemaining"))})
            Assert.Equal({"a.com"}, Strings(work("allowanceUrlList")))
        End Using
    End Sub
End Class
