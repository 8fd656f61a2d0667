' Runs as a browser native messaging host: it reads length-prefixed UTF-8 messages from standard
' input, turns reports of blocked pages and of time spent on sites and titles into per-minute
' counts, and writes those counts to SQLite once the minute changes. It also turns the saved block
' settings into one JSON string of active blocks, allowances, breaks and locks, and writes it to
' standard output in the same length-prefixed form. Main's read loop and a one-second timer share
' the count dictionaries (guarded by statsLock), appSettings, browserString and rebuildSeconds.
' Requests to start, pause or change blocks go to the blocker executable in the host's own folder.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Cryptography

Module CTMsgHostChromeModule
    ''' <summary>
    ''' Write time of data-app.db as last seen by UpdateBrowserString; any difference from the
    ''' file's current time triggers a settings reload and a resend.
    ''' </summary>
    Private lastSettingsWriteTime As DateTime
    ''' <summary>
    ''' Current block settings. LoadSettings replaces it only after a successful read and parse, so
    ''' a failed reload keeps the previous settings in use by SetBrowserString and the usage
    ''' queries.
    ''' </summary>
    Private appSettings As New Settings
    ''' <summary>
    ''' Text "true" or "false", copied verbatim into the JSON for the browser. SetIncognito can only
    ''' change it to "true"; nothing sets it back.
    ''' </summary>
    Private ignoreIncognito As String = "false"
    ''' <summary>
    ''' Field initializers run in order, so this first string embeds ignoreIncognito's starting
    ''' "false". Main replaces it through SetBrowserString before anything is sent, and the shape of
    ''' this string must stay in step with the one SetBrowserString builds.
    ''' </summary>
    Private browserString As String = "{""version"": ""5"", ""blockListInfo"": {""blocks"":{}}, ""paused"": ""false"", ""statsEnabled"": ""false"", ""statsEnabledIncognito"": ""false"", ""statsStrict"": ""false"", ""blockEmbedded"": ""false"", ""blockCharity"": ""false"", ""blockInactive"": ""false"", ""forceAllowFile"": ""false"", ""isPro"": ""free"", ""ignoreIncognito"": """ & ignoreIncognito & """}"
    ''' <summary>
    ''' Seconds counted in the current minute, keyed by lowercased domain. The read loop adds to
    ''' this and the other counters, and WriteStatsToDatabase empties them all once a minute.
    ''' </summary>
    Private stats As New Dictionary(Of String, Integer)
    Private statsTitle As New Dictionary(Of String, Integer)
    Private statsStrict As New Dictionary(Of String, Integer)
    Private statsTitleStrict As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Lowercased domain mapped to the whole-second timestamps of its blocked reports, one list
    ''' entry per report, each written later as its own statsBlocked row.
    ''' </summary>
    Private blocked As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Held by the read loop while it adds to the dictionaries above, and by WriteStatsToDatabase
    ''' while it copies and clears them on the timer thread.
    ''' </summary>
    Private statsLock As New Object
    ''' <summary>
    ''' Seconds within a minute (0 to 59) at which UpdateBrowserString rebuilds regardless of the
    ''' minute gate. SetBrowserString replaces it with an empty list on each run and adds the start
    ''' or end second of the unlock windows it finds.
    ''' </summary>
    Private rebuildSeconds As New List(Of Integer)
    ''' <summary>
    ''' -1 never equals Now.Minute, so the minute test passes on the first tick.
    ''' </summary>
    Private lastBrowserStringUpdateMinute As Integer = -1
    ''' <summary>
    ''' Starts at the current minute so the first stats flush waits for the next minute change
    ''' instead of running on the first tick.
    ''' </summary>
    Private lastStatsUpdateMinute As Integer = Now.Minute
    ''' <summary>
    ''' Elapsed is raised on a thread-pool thread, so UpdateBrowserString runs alongside the
    ''' blocking read loop in Main; statsLock is what keeps the shared counters consistent between
    ''' the two.
    ''' </summary>
    Private updateBrowserStringTimer As New Timers.Timer
    ''' <summary>
    ''' Receives this host's stats, statsTitle, statsStrict, statsTitleStrict and statsBlocked rows,
    ''' and is queried for site usage by GetSecondsSpentOn and GetSessionsFor.
    ''' </summary>
    Private dbBrowser As New SQLiteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Cold Turkey\data-browser.db;Version=3;")
    ''' <summary>
    ''' Queried for application and title usage (statsApp, statsTitle, statsAppStrict,
    ''' statsTitleStrict); this module only reads from it.
    ''' </summary>
    Private dbHelper As New SQLiteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Cold Turkey\data-helper.db;Version=3;")
    ''' <summary>
    ''' Holds the settings row read by LoadSettings; the file's last write time is the change signal
    ''' UpdateBrowserString watches.
    ''' </summary>
    Private dbApp As New SQLiteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Cold Turkey\data-app.db;Version=3;")
    ''' <summary>
    ''' Last raw message returned by Read: the text, "" when input ended, or "error".
    ''' </summary>
    Private input As String = ""

    ''' <summary>
    ''' Startup order is required: the databases must be open before LoadSettings reads dbApp,
    ''' SetIncognito must set ignoreIncognito before SetBrowserString embeds it, and the first
    ''' string is sent before the timer starts so the browser has data at once. After that, reading
    ''' happens on this thread and rebuilding on the timer thread.
    ''' </summary>
    Sub Main()
        OpenDatabases()
        LoadSettings()
        SetIncognito()
        SetBrowserString()
        SendDataToBrowser()
        StartTimers()
        ' The loop only ends through EndGracefully, whose End stops the process.
        Do
            ' Blocks until a whole message arrives or standard input ends.
            input = Read()
            Try
                ' Read returns "" only when no length bytes could be read, which happens once the
                ' browser closes the pipe.
                If input = "" Then
                    EndGracefully()
                ElseIf input = "error" Then
                    'wait
                Else
                    Dim withQuotes = input.Substring(input.IndexOf(""""), input.LastIndexOf("""") - input.IndexOf(""""))
                    Dim extracted As String = withQuotes.Trim(""""c).Replace("\""", """").Replace("\\@", "\\")

                    ' Prefixes are tested in this order and only the first match runs; a message
                    ' with no known prefix does nothing.
                    If extracted.StartsWith("blocked@") Then
                        Dim domain As String = Tools.Split(extracted, "@")(1).ToLowerInvariant()
                        ' Whole seconds since 1970 taken from the local clock (Now, not UTC) with
                        ' milliseconds dropped. Every timestamp in this module uses this same
                        ' local scale, so stored dates and query bounds line up.
                        Dim time As String = (New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second, 0) - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
                        ' Held only while the dictionary changes, so WriteStatsToDatabase never
                        ' copies it halfway through an add.
                        SyncLock statsLock
                            If blocked.ContainsKey(domain) Then
                                blocked(domain).Add(time)
                            Else
                                blocked.Add(domain, New List(Of String)(New String() {time}))
                            End If
                        End SyncLock

                    ElseIf extracted.StartsWith("stats@") Then
                        Dim domain As String = Tools.Split(extracted, "@")(1).ToLowerInvariant()

                        SyncLock statsLock
                            If stats.ContainsKey(domain) Then
                                ' Each report counts as 2 seconds of use in the current minute:
                                ' three reports for one domain make 6.
                                stats(domain) += 2
                            Else
                                stats.Add(domain, 2)
                            End If
                        End SyncLock

                    ElseIf extracted.StartsWith("strictStats@") Then
                        ' Same counting as stats@, kept apart so it is written to statsStrict.
                        Dim domain As String = Tools.Split(extracted, "@")(1).ToLowerInvariant()

                        SyncLock statsLock
                            If statsStrict.ContainsKey(domain) Then
                                statsStrict(domain) += 2
                            Else
                                statsStrict.Add(domain, 2)
                            End If
                        End SyncLock

                    ElseIf extracted.StartsWith("titleStats@") Then
                        ' Keys here are lowercased titles rather than domains; they are written to
                        ' statsTitle.
                        Dim title As String = Tools.Split(extracted, "@")(1).ToLowerInvariant()

                        SyncLock statsLock
                            If statsTitle.ContainsKey(title) Then
                                statsTitle(title) += 2
                            Else
                                statsTitle.Add(title, 2)
                            End If
                        End SyncLock

                    ElseIf extracted.StartsWith("titleStrictStats@") Then
                        ' Strict title counts, written to statsTitleStrict.
                        Dim title As String = Tools.Split(extracted, "@")(1).ToLowerInvariant()

                        SyncLock statsLock
                            If statsTitleStrict.ContainsKey(title) Then
                                statsTitleStrict(title) += 2
                            Else
                                statsTitleStrict.Add(title, 2)
                            End If
                        End SyncLock

                    ElseIf extracted.StartsWith("open-blocker") Then
                        ' The executable path is built from the folder holding this host, so both
                        ' must sit side by side.
                        System.Diagnostics.Process.Start(System.AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe")

                    ElseIf extracted.StartsWith("pause") Then
                        ' Fixed arguments only; nothing from the message reaches this command
                        ' line.
                        System.Diagnostics.Process.Start(System.AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-pause CTMsgHostOrServiceHubHelper start")

                    ElseIf extracted.StartsWith("add-block@") Then
                        ' Fields 1 and 2 are the block name and the site; a message with fewer
                        ' fields makes the indexing throw and is dropped. Only the site is
                        ' lowercased.
                        Dim extractedBlock As String = Tools.Split(extracted, "@")(1)
                        Dim extractedWeb As String = Tools.Split(extracted, "@")(2).ToLowerInvariant()

                        ' Each field gets its two backslashes turned back into @ and is wrapped by
                        ' QuoteArgument, so spaces and quotes in a block name reach the blocker as
                        ' one argument.
                        System.Diagnostics.Process.Start(System.AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-add " & QuoteArgument(extractedBlock.Replace("\\", "@").Replace("\""""""", "\""")) & " -web " & QuoteArgument(extractedWeb.Replace("\\", "@").Replace("\""""""", "\""")))

                    ElseIf extracted.StartsWith("start-block@") Then
                        ' Only the block name is used; any further fields are ignored.
                        Dim extractedBlock As String = Tools.Split(extracted, "@")(1)

                        System.Diagnostics.Process.Start(System.AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-start " & QuoteArgument(extractedBlock.Replace("\\", "@").Replace("\""""""", "\""")))

                    ElseIf extracted.StartsWith("start-delay-break@") Then
                        ' Same name handling as start-block@, passed with a different switch.
                        Dim extractedBlock As String = Tools.Split(extracted, "@")(1)

                        System.Diagnostics.Process.Start(System.AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-start-delay-break " & QuoteArgument(extractedBlock.Replace("\\", "@").Replace("\""""""", "\""")))

                    ElseIf extracted.StartsWith("stop-delay-break@") Then
                        Dim extractedBlock As String = Tools.Split(extracted, "@")(1)

                        System.Diagnostics.Process.Start(System.AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-stop-delay-break " & QuoteArgument(extractedBlock.Replace("\\", "@").Replace("\""""""", "\""")))

                    ElseIf extracted.StartsWith("start-random-text-unblock@") Then
                        Dim extractedBlock As String = Tools.Split(extracted, "@")(1)

                        System.Diagnostics.Process.Start(System.AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-start-random-text-unblock " & QuoteArgument(extractedBlock.Replace("\\", "@").Replace("\""""""", "\""")))
                    End If
                End If
            Catch ex As Exception
                'ignore
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Stops the timer before closing, so no new tick starts a query on a connection being closed;
    ''' Cancel interrupts any command still running first. Errors are ignored because the process
    ''' ends either way, and End stops it even while the timer thread is busy.
    ''' </summary>
    Private Sub EndGracefully()
        Try
            updateBrowserStringTimer.Stop()
            dbApp.Cancel()
            dbBrowser.Cancel()
            dbHelper.Cancel()
            dbApp.Close()
            dbBrowser.Close()
            dbHelper.Close()
        Catch ex As Exception
            'ignore
        End Try
        End
    End Sub

    Private Sub StartTimers()
        Try
            ' A one-second tick lets UpdateBrowserString react within a second to settings changes
            ' and to rebuildSeconds. Heavier work inside is gated by the minute.
            updateBrowserStringTimer.Interval = 1000
            updateBrowserStringTimer.AutoReset = True
            ' AddressOf a parameterless Sub is accepted for the (sender, e) Elapsed handler
            ' because Visual Basic allows dropping unused delegate parameters.
            AddHandler updateBrowserStringTimer.Elapsed, AddressOf UpdateBrowserString
            updateBrowserStringTimer.Start()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All three opens share one Try, so a failure on dbBrowser leaves dbHelper and dbApp closed
    ''' too; later queries on a closed connection throw and are logged by their callers.
    ''' </summary>
    Private Sub OpenDatabases()
        Try
            dbBrowser.Open()
            dbHelper.Open()
            dbApp.Open()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any one of five independent checks can set ignoreIncognito to "true". Each has its own Try,
    ''' so a missing key, a non-integer value or an unreadable file only skips that check. Since no
    ''' check sets "false", their order does not change the result.
    ''' </summary>
    Private Sub SetIncognito()
        Try
            ' Reads the browser policy value InPrivateModeAvailability; a value of 1 in either the
            ' machine or the user hive sets the flag.
            If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing AndAlso GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability") IsNot Nothing Then
                If CType(GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability"), Integer) = 1 Then
                    ignoreIncognito = "true"
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing AndAlso GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability") IsNot Nothing Then
                If CType(GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability"), Integer) = 1 Then
                    ignoreIncognito = "true"
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' A second policy value, InPrivateEnabled, sets the flag when it is 0, again in either
            ' hive.
            If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing AndAlso GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled") IsNot Nothing Then
                If CType(GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled"), Integer) = 0 Then
                    ignoreIncognito = "true"
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing AndAlso GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled") IsNot Nothing Then
                If CType(GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled"), Integer) = 0 Then
                    ignoreIncognito = "true"
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' Windows parental-control settings: the flag is also set when the current user's SID
            ' entry has IsManagedUser, Enabled and ActivityReportingEnabled all true.
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Microsoft\Windows\Parental Controls\settings\settings.bin") Then
                Dim content As String
                Try
                    ' NUL characters are removed before parsing. A read failure falls back to an
                    ' empty object, whose missing ChildAccounts makes the lookup below throw into
                    ' the outer Catch, leaving the flag unchanged.
                    content = File.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Microsoft\Windows\Parental Controls\settings\settings.bin").Replace(Chr(0), "")
                Catch ex As Exception
                    content = "{}"
                End Try

                Dim settingsBin As JObject = JsonConvert.DeserializeObject(Of JObject)(content)
                ' The SID of the account running this host is the key under ChildAccounts; a user
                ' with no entry throws and is skipped the same way.
                Dim sid = UserPrincipal.Current.Sid.ToString()
                If CBool(settingsBin("ChildAccounts")(sid)("IsManagedUser")) AndAlso CBool(settingsBin("ChildAccounts")(sid)("Enabled")) AndAlso CBool(settingsBin("ChildAccounts")(sid)("ActivityReportingEnabled")) Then
                    ignoreIncognito = "true"
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Turns a string of hexadecimal digit pairs back into text: each pair is one byte, the key is
    ''' subtracted modulo 256, and the bytes are read as UTF-8. Example with key 10: pair 4A (74)
    ''' gives byte 64, and pair 05 gives (5 - 10 + 256) Mod 256 = 251. An odd trailing digit is
    ''' ignored because the pair count uses integer division.
    ''' </summary>
    Private Function DeobfuscateString(obfuscated As String, key As Integer) As String
        ' Helper function to split string into pairs of hex values
        Dim hexPairs As String() = Enumerable.Range(0, obfuscated.Length \ 2).Select(Function(i) obfuscated.Substring(i * 2, 2)).ToArray()
        ' Convert hex to binary ascii
        Dim binaryAscii As New List(Of Byte)
        For Each value As String In hexPairs
            Dim binaryCode As Integer = (Convert.ToInt32(value, 16) - key + 256) Mod 256
            binaryAscii.Add(CByte(binaryCode))
        Next
        ' Convert back to string binary ascii values
        Return (System.Text.Encoding.UTF8.GetString(binaryAscii.ToArray()))
    End Function

    ''' <summary>
    ''' Reads the settings JSON only from a database whose user_version is 4; any other version
    ''' leaves appSettings as it was. A stored value starting with CTB carries a two-digit decimal
    ''' key in characters 3 and 4 and hex text after them, which the hex helper above turns into
    ''' JSON; other values are parsed as JSON directly.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            Dim userVersionCommand As New SQLiteCommand("PRAGMA user_version", dbApp)
            Dim userVersion As Integer = userVersionCommand.ExecuteScalar()
            If userVersion = 4 Then
                Dim command As New SQLiteCommand("SELECT value from settings where key = 'settings'", dbApp)
                ' TryCast gives Nothing when no row exists or the value is not text, and the check
                ' below then skips parsing.
                Dim settingsJSON = TryCast(command.ExecuteScalar(), String)

                If settingsJSON IsNot Nothing AndAlso settingsJSON <> "" Then
                    Dim deobfuscated As String = settingsJSON

                    If settingsJSON.StartsWith("CTB") Then
                        ' Example: a value beginning CTB07 uses key 7 and reads the hex from index
                        ' 5 on.
                        Dim key As Integer = System.Int32.Parse(settingsJSON.Substring(3, 2))
                        deobfuscated = DeobfuscateString(settingsJSON.Substring(5), key)
                    End If

                    ' appSettings serves only as the type template; the parsed object replaces it,
                    ' so a setting missing from the JSON does not keep its previous value.
                    appSettings = JsonConvert.DeserializeAnonymousType(deobfuscated, appSettings)
                End If
            End If

        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Timer handler, run every second. It flushes the minute's counts when the minute changes,
    ''' then rebuilds and resends the browser string when the condition below holds; otherwise a
    ''' tick costs one file-time check. Errors are logged and the next tick tries again.
    ''' </summary>
    Private Sub UpdateBrowserString()
        Try
            ' The file's last write time is the change signal: any difference from
            ' lastSettingsWriteTime triggers a reload, even when the settings text itself is
            ' unchanged.
            Dim settingsLastWriteTime As DateTime = System.IO.File.GetLastWriteTime(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Cold Turkey\data-app.db")

            ' Only the minute number is compared, so the flush runs on the first tick of each new
            ' minute; WriteStatsToDatabase files those counts under the minute that just ended.
            If Now.Minute <> lastStatsUpdateMinute Then
                lastStatsUpdateMinute = Now.Minute
                WriteStatsToDatabase()
            End If

            ' AndAlso binds tighter than OrElse. The list is rebuilt when the minute changed and
            ' at least 3 seconds of it have passed, or the settings file changed, or the current
            ' second is in rebuildSeconds. lastSettingsWriteTime starts at DateTime.MinValue, so the
            ' first tick always rebuilds. Example: for an unlock ending at 14:30:20 the rebuild
            ' happens at 14:30:20 rather than 14:31:03.
            If Now.Minute <> lastBrowserStringUpdateMinute AndAlso Now.Second >= 3 OrElse DateTime.Compare(settingsLastWriteTime, lastSettingsWriteTime) <> 0 OrElse rebuildSeconds.Contains(Now.Second) Then
                ' The markers are updated before the rebuild, so the same trigger is not seen
                ' again on the next tick even if the rebuild fails.
                lastBrowserStringUpdateMinute = Now.Minute
                lastSettingsWriteTime = settingsLastWriteTime
                ' Reload, rebuild, send: SendDataToBrowser writes whatever browserString
                ' SetBrowserString left, so this order cannot change.
                LoadSettings()
                SetBrowserString()
                SendDataToBrowser()
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds browserString from appSettings at the current time. Each block is judged active or
    ''' not (continuous, or inside one of today's schedule slots), then its break rule decides
    ''' whether its sites go into the block lists, the allowance lists or neither, what remaining
    ''' time is reported, and which lock the browser enforces. Unlock windows with a fixed end add
    ''' their second to rebuildSeconds. Any exception falls back to an empty block list with the
    ''' current flags.
    ''' </summary>
    Private Sub SetBrowserString()
        Try
            ' Every non-reserved block gets an entry, even when disabled, meant for another user,
            ' or inactive; such entries stay empty BlockInfo objects.
            Dim BLI As New BlockListInfo
            ' Reset here so only unlocks found in this pass keep forcing rebuilds.
            rebuildSeconds = New List(Of Integer)
            If appSettings IsNot Nothing Then
                For Each Block As KeyValuePair(Of String, Block) In appSettings.Blocks
                    ' The reserved key tested here, alone or followed by a comma, is left out of
                    ' the browser data altogether; GetSecondsSpentOn and GetSessionsFor count all
                    ' application use for such keys.
                    If Block.Key <> "Frozen Turkey" AndAlso Not Block.Key.StartsWith("Frozen Turkey,") Then
                        Dim extractedBlock As New BlockInfo
                        If Block.Value.Enabled = "true" Then
                            ' Users selects who the block applies to: all; custom, only the listed
                            ' user names; allcustom, everyone except them. Names are compared with
                            ' Environment.UserName exactly as stored.
                            If Block.Value.Users = "all" Or
                                (Block.Value.Users = "custom" AndAlso Block.Value.CustomUsers.Contains(Environment.UserName)) Or
                                (Block.Value.Users = "allcustom" AndAlso Not Block.Value.CustomUsers.Contains(Environment.UserName)) Then
                                Dim active As Boolean = False
                                Dim period As String = "none"
                                ' StartTime holds year,month,day,hour,minute separated by commas;
                                ' it is the earliest moment any usage window may reach back to.
                                Dim startTime As DateTime = New DateTime(Int32.Parse(Tools.Split(Block.Value.StartTime, ",")(0)), Int32.Parse(Tools.Split(Block.Value.StartTime, ",")(1)), Int32.Parse(Tools.Split(Block.Value.StartTime, ",")(2)), Int32.Parse(Tools.Split(Block.Value.StartTime, ",")(3)), Int32.Parse(Tools.Split(Block.Value.StartTime, ",")(4)), 0)
                                ' A DateTime set to Nothing is DateTime.MinValue; later code tests
                                ' Compare(x, Nothing) to tell whether a schedule slot or a
                                ' pomodoro start was found.
                                Dim startTimeToday As DateTime = Nothing
                                Dim endTimeToday As DateTime = Nothing
                                Dim pomodoroStart As DateTime = Nothing

                                'pomodoro time to set break
                                If Block.Value.PomodoroTime <> "" Then
                                    ' Same five-field format as StartTime; when present it
                                    ' realigns the pomodoro cycle below.
                                    pomodoroStart = New DateTime(Int32.Parse(Tools.Split(Block.Value.PomodoroTime, ",")(0)), Int32.Parse(Tools.Split(Block.Value.PomodoroTime, ",")(1)), Int32.Parse(Tools.Split(Block.Value.PomodoroTime, ",")(2)), Int32.Parse(Tools.Split(Block.Value.PomodoroTime, ",")(3)), Int32.Parse(Tools.Split(Block.Value.PomodoroTime, ",")(4)), 0)
                                End If

                                Dim randomTextLock As String = Nothing
                                Dim delayLock As String = Nothing
                                ' Set only while a usage-based unlock is running and the global
                                ' BlockAllowance setting is "true"; it then turns the lock into
                                ' break-usage.
                                Dim strictChangeAllowanceOrSessions As Boolean = False

                                'check if it needs to be active
                                If Block.Value.Type = "continuous" Then
                                    active = True
                                    period = Block.Value.Break
                                Else
                                    For Each sched As Schedule In Block.Value.Schedule
                                        ' StartTime is day,hour,minute, with day matched against
                                        ' Now.DayOfWeek (Sunday is 0); EndTime's fields 1 and 2
                                        ' are its hour and minute, and its day field is not read.
                                        Dim schedStartTime As String() = Tools.Split(sched.StartTime, ",")
                                        Dim schedEndTime As String() = Tools.Split(sched.EndTime, ",")

                                        If Int32.Parse(schedStartTime(0)) = Now.DayOfWeek Then
                                            Dim schedEndH As Integer = Int32.Parse(schedEndTime(1))
                                            Dim schedEndM As Integer = Int32.Parse(schedEndTime(2))

                                            Dim start As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Int32.Parse(schedStartTime(1)), Int32.Parse(schedStartTime(2)), 0)
                                            Dim [end] As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, schedEndH, schedEndM, 0)
                                            ' An end of 0:00 means the midnight closing the day: a
                                            ' 22:00 to 0:00 slot ends at tomorrow's 0:00, so 23:15
                                            ' falls inside. Any other end earlier than the start
                                            ' gives an empty range that never matches.
                                            If schedEndH = 0 AndAlso schedEndM = 0 Then
                                                [end] = [end].AddDays(1)
                                            End If

                                            ' Start inclusive, end exclusive; the first matching
                                            ' slot wins and supplies today's start and end.
                                            If start <= Now AndAlso Now < [end] Then
                                                active = True
                                                period = sched.Break
                                                startTimeToday = start
                                                endTimeToday = [end]
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If

                                ' Inactive blocks skip everything below and keep an empty entry.
                                If active Then
                                    'Browser usage
                                    Dim blockAllowance As Boolean = False
                                    ' Default usage window, from the block's start until now; each
                                    ' break rule below narrows it.
                                    Dim startCounting As DateTime = startTime
                                    Dim stopCounting As DateTime = Now
                                    Dim allowanceInEffect As Boolean = False

                                    ' Fields after allowance: amount, unit (h means hours,
                                    ' anything else minutes), reset, weekday, hour, minute. Reset
                                    ' is either a positive number of minutes for a rolling window
                                    ' or one of day, week, month and schedule. Example: amount 2
                                    ' with unit h gives 120 minutes, 7,200 seconds.
                                    If period.StartsWith("allowance,") Then
                                        Dim paramsList As String() = Tools.Split(period.Substring(period.IndexOf(",") + 1), ",")
                                        Dim allowanceAmount As String = paramsList(0)
                                        Dim allowancePerX As String = paramsList(1)
                                        Dim allowanceResetAfter As String = paramsList(2)
                                        Dim allowanceDay As String = paramsList(3)
                                        Dim allowanceHour As String = paramsList(4)
                                        Dim allowanceMinute As String = paramsList(5)

                                        Dim allowance As Integer = 0
                                        Dim allowanceResetAfterInt As Integer = 0
                                        ' TryParse leaves 0 on bad text, so an unreadable amount
                                        ' means no allowance and an unreadable reset falls through
                                        ' to the named resets.
                                        Integer.TryParse(allowanceAmount, allowance)
                                        Integer.TryParse(allowanceResetAfter, allowanceResetAfterInt)

                                        If allowancePerX = "h" Then
                                            allowance = (allowance * 60)
                                        End If

                                        ' Rolling window: the last N minutes, but not before
                                        ' today's slot start for scheduled blocks or the block
                                        ' start otherwise. Example: reset 60 at 10:20 with a slot
                                        ' from 10:00 counts 10:00 to 10:20.
                                        If allowanceResetAfterInt > 0 Then 'minutes, hours
                                            stopCounting = Now
                                            startCounting = stopCounting.AddMinutes(-allowanceResetAfterInt)
                                            If DateTime.Compare(startTimeToday, Nothing) <> 0 Then
                                                If startCounting < startTimeToday Then
                                                    startCounting = startTimeToday
                                                End If
                                            ElseIf startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        ElseIf allowanceResetAfter = "day" Then
                                            Dim allowanceHourInt As Integer = 0
                                            Dim allowanceMinuteInt As Integer = 0
                                            Integer.TryParse(allowanceHour, allowanceHourInt)
                                            Integer.TryParse(allowanceMinute, allowanceMinuteInt)

                                            ' Daily reset at hour:minute: if that time today is
                                            ' still ahead, the window starts at the same time
                                            ' yesterday. Example: a 06:00 reset seen at 04:00
                                            ' counts from yesterday 06:00.
                                            startCounting = New DateTime(Now.Year, Now.Month, Now.Day, allowanceHourInt, allowanceMinuteInt, 0)
                                            If startCounting > Now Then
                                                startCounting = startCounting.AddDays(-1)
                                            End If
                                            If startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        ElseIf allowanceResetAfter = "week" Then
                                            Dim allowanceDayInt As Integer = 0
                                            Dim allowanceHourInt As Integer = 0
                                            Dim allowanceMinuteInt As Integer = 0
                                            Integer.TryParse(allowanceDay, allowanceDayInt)
                                            Integer.TryParse(allowanceHour, allowanceHourInt)
                                            Integer.TryParse(allowanceMinute, allowanceMinuteInt)

                                            ' Days back to the last reset weekday. Example: reset
                                            ' on day 1 at 09:00 and now day 3 gives 2, so counting
                                            ' starts two days ago at 09:00; on day 1 before 09:00
                                            ' the difference of 0 becomes 7, a week back.
                                            Dim diffInDays As Integer = (7 + Now.DayOfWeek - allowanceDayInt) Mod 7
                                            If diffInDays = 0 Then
                                                If New DateTime(Now.Year, Now.Month, Now.Day, allowanceHourInt, allowanceMinuteInt, 0) > Now Then
                                                    diffInDays = 7
                                                End If
                                            End If

                                            startCounting = Now.AddDays(-diffInDays).Date
                                            startCounting = startCounting.AddHours(allowanceHourInt)
                                            startCounting = startCounting.AddMinutes(allowanceMinuteInt)
                                            If startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        ElseIf allowanceResetAfter = "month" Then
                                            ' A month reset counts from midnight on the first of
                                            ' this month.
                                            startCounting = New DateTime(Now.Year, Now.Month, 1, 0, 0, 0, 0)
                                            If startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        ElseIf allowanceResetAfter = "schedule" Then
                                            ' Counts from today's slot start only, with no clamp
                                            ' to the block start.
                                            startCounting = startTimeToday
                                            stopCounting = Now
                                        End If

                                        ' Allowance minus seconds already used in the window.
                                        ' Example: 30 minutes with 1,250 s used leaves 1,800 -
                                        ' 1,250 = 550 seconds.
                                        Dim secondsAllowed As Integer = (allowance * 60) - GetSecondsSpentOn(Block.Key, startCounting, stopCounting)

                                        ' While time remains, the sites move to the allowance
                                        ' lists; once it runs out the block applies normally and
                                        ' the browser still gets the total with 0 remaining.
                                        If secondsAllowed > 0 Then
                                            allowanceInEffect = True
                                            blockAllowance = True
                                            If appSettings.Settings.BlockAllowance = "true" Then
                                                strictChangeAllowanceOrSessions = True
                                            End If
                                            extractedBlock.Allowance = (allowance * 60).ToString()
                                            extractedBlock.AllowanceRemaining = secondsAllowed.ToString()
                                        Else
                                            extractedBlock.Allowance = (allowance * 60).ToString()
                                            extractedBlock.AllowanceRemaining = "0"
                                        End If
                                    ElseIf period.StartsWith("reward,") Then
                                        ' Reward rule fields: minutes of other use needed per
                                        ' reward, minutes unlocked per reward, reset (day, week or
                                        ' month), weekday, hour, minute. The window code mirrors
                                        ' the allowance rule, without the rolling and schedule
                                        ' resets.
                                        Dim paramsList As String() = Tools.Split(period.Substring(period.IndexOf(",") + 1), ",")
                                        Dim unlockForEveryX As String = paramsList(0)
                                        Dim unlockForEveryXAmount As String = paramsList(1)
                                        Dim resetAfter As String = paramsList(2)
                                        Dim resetAfterDay As String = paramsList(3)
                                        Dim resetAfterHour As String = paramsList(4)
                                        Dim resetAfterMinute As String = paramsList(5)

                                        Dim unlockForEveryXInt As Integer = 0
                                        Dim unlockForEveryXAmountInt As Integer = 0
                                        Integer.TryParse(unlockForEveryX, unlockForEveryXInt)
                                        Integer.TryParse(unlockForEveryXAmount, unlockForEveryXAmountInt)

                                        If resetAfter = "day" Then
                                            Dim resetAfterHourInt As Integer = 0
                                            Dim resetAfterMinuteInt As Integer = 0
                                            Integer.TryParse(resetAfterHour, resetAfterHourInt)
                                            Integer.TryParse(resetAfterMinute, resetAfterMinuteInt)

                                            startCounting = New DateTime(Now.Year, Now.Month, Now.Day, resetAfterHourInt, resetAfterMinuteInt, 0)
                                            If startCounting > Now Then
                                                startCounting = startCounting.AddDays(-1)
                                            End If
                                            If startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        ElseIf resetAfter = "week" Then
                                            Dim resetAfterDayInt As Integer = 0
                                            Dim resetAfterHourInt As Integer = 0
                                            Dim resetAfterMinuteInt As Integer = 0
                                            Integer.TryParse(resetAfterDay, resetAfterDayInt)
                                            Integer.TryParse(resetAfterHour, resetAfterHourInt)
                                            Integer.TryParse(resetAfterMinute, resetAfterMinuteInt)

                                            Dim diffInDays As Integer = (7 + Now.DayOfWeek - resetAfterDayInt) Mod 7
                                            If diffInDays = 0 Then
                                                If New DateTime(Now.Year, Now.Month, Now.Day, resetAfterHourInt, resetAfterMinuteInt, 0) > Now Then
                                                    diffInDays = 7
                                                End If
                                            End If

                                            startCounting = Now.AddDays(-diffInDays).Date
                                            startCounting = startCounting.AddHours(resetAfterHourInt)
                                            startCounting = startCounting.AddMinutes(resetAfterMinuteInt)
                                            If startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        ElseIf resetAfter = "month" Then
                                            startCounting = New DateTime(Now.Year, Now.Month, 1, 0, 0, 0, 0)
                                            If startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        End If

                                        ' Scheduled blocks always count rewards from today's slot
                                        ' start, whatever reset is set.
                                        If Block.Value.Type = "scheduled" Then
                                            startCounting = startTimeToday
                                            stopCounting = Now
                                        End If

                                        ' Rewards come from use counted under the reserved key
                                        ' (all application use) beyond use of this block. Example:
                                        ' 20 and 5, with 3,000 s of application use and 300 s on
                                        ' the block: floor(2,700 / 1,200) = 2 rewards, 2 x 5 x 60
                                        ' = 600 s earned, 300 s left, Ceiling(300 / 60) = 5
                                        ' minutes of break.
                                        Dim timeSpentOnUnlock As Integer = GetSecondsSpentOn("Frozen Turkey", startCounting, stopCounting)
                                        Dim minutesAllowed As Integer = 0
                                        Dim timeSpentOnBlock As Integer = GetSecondsSpentOn(Block.Key, startCounting, stopCounting)
                                        Dim rewardsEarned = Math.Floor((Math.Max(0, timeSpentOnUnlock - timeSpentOnBlock) / (unlockForEveryXInt * 60)))
                                        Dim allowedSeconds As Integer = Convert.ToInt32(rewardsEarned * unlockForEveryXAmountInt * 60)

                                        If allowedSeconds - timeSpentOnBlock > 0 Then
                                            minutesAllowed = allowedSeconds - timeSpentOnBlock
                                            minutesAllowed = Convert.ToInt32(Math.Ceiling(minutesAllowed / 60))
                                        Else
                                            ' When nothing is left the value is negative: the
                                            ' minutes still needed to earn the next reward.
                                            ' Example: 20 and 5 with 1,000 s of use and none on
                                            ' the block gives -(0 + 1,200 - 1,000) = -200 s, and
                                            ' Floor(-200 / 60) = -4.
                                            minutesAllowed = -(rewardsEarned * ((unlockForEveryXInt * 60) + (unlockForEveryXAmountInt * 60)) + (unlockForEveryXInt * 60) - timeSpentOnUnlock)
                                            minutesAllowed = Convert.ToInt32(Math.Floor(minutesAllowed / 60))
                                        End If

                                        If minutesAllowed > 0 Then
                                            allowanceInEffect = True
                                            blockAllowance = True
                                            If appSettings.Settings.BlockAllowance = "true" Then
                                                strictChangeAllowanceOrSessions = True
                                            End If
                                            extractedBlock.PomodoroPeriodState = "break"
                                            ' Abs makes both states report a positive count: 5
                                            ' minutes of break, or 4 minutes of work in the
                                            ' examples above.
                                            extractedBlock.PomodoroPeriodRemaining = Math.Abs(minutesAllowed).ToString()
                                        Else
                                            extractedBlock.PomodoroPeriodState = "work"
                                            extractedBlock.PomodoroPeriodRemaining = Math.Abs(minutesAllowed).ToString()
                                        End If
                                    ElseIf period.StartsWith("randomText,") Then
                                        ' At most 13 parts, so any commas after the twelfth stay
                                        ' in the last field. Fields 0 to 3 are unlock per X,
                                        ' amount, minimum and break type; a break type of break
                                        ' adds the unlock's end as year to second in fields 4 to
                                        ' 9.
                                        Dim paramsList As String() = period.Substring(period.IndexOf(",") + 1).Split((",").ToCharArray(), 13)

                                        Dim unlockForEveryX As String = paramsList(0)
                                        Dim unlockForEveryXAmount As String = paramsList(1)
                                        Dim minUnlock As String = paramsList(2)
                                        Dim breakType As String = paramsList(3)

                                        ' The whole period text becomes the lock sent to the
                                        ' browser, overriding the block's own lock further down.
                                        randomTextLock = period

                                        If breakType = "break" Then
                                            Dim strictYear As String = paramsList(4)
                                            Dim strictMonth As String = paramsList(5)
                                            Dim strictDay As String = paramsList(6)
                                            Dim strictHour As String = paramsList(7)
                                            Dim strictMinute As String = paramsList(8)
                                            Dim strictSecond As String = paramsList(9)

                                            Dim randomTextYear As Integer = 0
                                            Dim randomTextMonth As Integer = 0
                                            Dim randomTextDay As Integer = 0
                                            Dim randomTextHour As Integer = 0
                                            Dim randomTextMinute As Integer = 0
                                            Dim randomTextSecond As Integer = 0
                                            Integer.TryParse(strictYear, randomTextYear)
                                            Integer.TryParse(strictMonth, randomTextMonth)
                                            Integer.TryParse(strictDay, randomTextDay)
                                            Integer.TryParse(strictHour, randomTextHour)
                                            Integer.TryParse(strictMinute, randomTextMinute)
                                            Integer.TryParse(strictSecond, randomTextSecond)

                                            Dim randomTextEnd As DateTime = New DateTime(randomTextYear, randomTextMonth, randomTextDay, randomTextHour, randomTextMinute, randomTextSecond, 0)
                                            ' Registering the end's second makes the tick at that
                                            ' exact second rebuild, so the unlock is withdrawn on
                                            ' time rather than at the next minute.
                                            rebuildSeconds.Add(randomTextSecond)
                                            ' Until the end, sites are left out of both the block
                                            ' and the allowance lists (blockAllowance stays
                                            ' False), and the browser gets the seconds remaining.
                                            If DateTime.Compare(Now, randomTextEnd) < 0 Then
                                                allowanceInEffect = True
                                                rebuildSeconds.Add(randomTextSecond)
                                                extractedBlock.Allowance = unlockForEveryXAmount
                                                extractedBlock.AllowanceRemaining = Convert.ToInt32((randomTextEnd - Now).TotalSeconds).ToString()
                                            End If
                                        End If
                                    ElseIf period.StartsWith("delay,") Then
                                        ' Delay rule fields: unlock minutes, amount, unlock length
                                        ' in minutes (field 2), break type; with type delay,
                                        ' fields 4 to 9 give the moment the unlock ends.
                                        Dim paramsList As String() = Tools.Split(period.Substring(period.IndexOf(",") + 1), ",")

                                        Dim unlockForMinutes As String = paramsList(0)
                                        Dim unlockForEveryXAmount As String = paramsList(1)
                                        Dim minUnlock As String = paramsList(2)
                                        Dim breakType As String = paramsList(3)

                                        delayLock = period

                                        If breakType = "delay" Then
                                            Dim strictYear As String = paramsList(4)
                                            Dim strictMonth As String = paramsList(5)
                                            Dim strictDay As String = paramsList(6)
                                            Dim strictHour As String = paramsList(7)
                                            Dim strictMinute As String = paramsList(8)
                                            Dim strictSecond As String = paramsList(9)

                                            Dim minUnlockInt As Integer = 0
                                            Dim strictYearInt As Integer = 0
                                            Dim strictMonthInt As Integer = 0
                                            Dim strictDayInt As Integer = 0
                                            Dim strictHourInt As Integer = 0
                                            Dim strictMinuteInt As Integer = 0
                                            Dim strictSecondInt As Integer = 0
                                            Integer.TryParse(minUnlock, minUnlockInt)
                                            Integer.TryParse(strictYear, strictYearInt)
                                            Integer.TryParse(strictMonth, strictMonthInt)
                                            Integer.TryParse(strictDay, strictDayInt)
                                            Integer.TryParse(strictHour, strictHourInt)
                                            Integer.TryParse(strictMinute, strictMinuteInt)
                                            Integer.TryParse(strictSecond, strictSecondInt)

                                            ' Milliseconds are dropped so the window tests compare
                                            ' whole seconds.
                                            Dim timeNow As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second, 0)
                                            Dim dateSet As DateTime = New DateTime(strictYearInt, strictMonthInt, strictDayInt, strictHourInt, strictMinuteInt, strictSecondInt, 0)
                                            Dim dateSetMinusDuration As DateTime = dateSet.AddMinutes(-minUnlockInt)

                                            ' Unlocked during [end - length, end). Example: length
                                            ' 10 with an end at 15:40:00 unlocks from 15:30:00
                                            ' through 15:39:59, reporting the seconds left until
                                            ' 15:40.
                                            If DateTime.Compare(dateSetMinusDuration, timeNow) <= 0 AndAlso DateTime.Compare(timeNow, dateSet) < 0 Then
                                                ' Inside the window the end's second is registered;
                                                ' outside it, the start's second, so the tick at the
                                                ' window's opening rebuilds.
                                                rebuildSeconds.Add(strictSecondInt)
                                                allowanceInEffect = True
                                                extractedBlock.Allowance = minUnlock
                                                extractedBlock.AllowanceRemaining = Convert.ToInt32((dateSet - Now).TotalSeconds).ToString()
                                            Else
                                                rebuildSeconds.Add(dateSetMinusDuration.Second)
                                            End If
                                        End If
                                    ElseIf period.StartsWith("sessions,") Then
                                        ' Sessions rule fields: sessions allowed, reset (minutes,
                                        ' or day, week, month, schedule), session length in
                                        ' minutes, weekday, hour, minute; the window code matches
                                        ' the allowance rule.
                                        Dim paramsList As String() = Tools.Split(period.Substring(period.IndexOf(",") + 1), ",")

                                        Dim sessionsAllowed As String = paramsList(0)
                                        Dim sessionsResetAfter As String = paramsList(1)
                                        Dim sessionsDurationInMinutes As String = paramsList(2)
                                        Dim sessionsResetAfterDay As String = paramsList(3)
                                        Dim sessionsResetAfterHour As String = paramsList(4)
                                        Dim sessionsResetAfterMinute As String = paramsList(5)

                                        Dim sessionsAllowedInt As Integer = 0
                                        Dim sessionsResetAfterInt As Integer = 0
                                        Dim sessionsDurationInMinutesInt As Integer = 0
                                        Integer.TryParse(sessionsAllowed, sessionsAllowedInt)
                                        Integer.TryParse(sessionsResetAfter, sessionsResetAfterInt)
                                        Integer.TryParse(sessionsDurationInMinutes, sessionsDurationInMinutesInt)

                                        If sessionsResetAfterInt > 0 Then 'minutes, hours
                                            stopCounting = Now
                                            startCounting = stopCounting.AddMinutes(-sessionsResetAfterInt)
                                            If DateTime.Compare(startTimeToday, Nothing) <> 0 Then
                                                If startCounting < startTimeToday Then
                                                    startCounting = startTimeToday
                                                End If
                                            ElseIf startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        ElseIf sessionsResetAfter = "day" Then
                                            Dim sessionsResetAfterHourInt As Integer = 0
                                            Dim sessionsResetAfterMinuteInt As Integer = 0
                                            Integer.TryParse(sessionsResetAfterHour, sessionsResetAfterHourInt)
                                            Integer.TryParse(sessionsResetAfterMinute, sessionsResetAfterMinuteInt)

                                            startCounting = New DateTime(Now.Year, Now.Month, Now.Day, sessionsResetAfterHourInt, sessionsResetAfterMinuteInt, 0)
                                            If startCounting > Now Then
                                                startCounting = startCounting.AddDays(-1)
                                            End If
                                            If startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        ElseIf sessionsResetAfter = "week" Then
                                            Dim sessionsResetAfterDayInt As Integer = 0
                                            Dim sessionsResetAfterHourInt As Integer = 0
                                            Dim sessionsResetAfterMinuteInt As Integer = 0
                                            Integer.TryParse(sessionsResetAfterDay, sessionsResetAfterDayInt)
                                            Integer.TryParse(sessionsResetAfterHour, sessionsResetAfterHourInt)
                                            Integer.TryParse(sessionsResetAfterMinute, sessionsResetAfterMinuteInt)

                                            Dim diffInDays As Integer = (7 + Now.DayOfWeek - sessionsResetAfterDayInt) Mod 7
                                            If diffInDays = 0 Then
                                                If New DateTime(Now.Year, Now.Month, Now.Day, sessionsResetAfterHourInt, sessionsResetAfterMinuteInt, 0) > Now Then
                                                    diffInDays = 7
                                                End If
                                            End If

                                            startCounting = Now.AddDays(-diffInDays).Date
                                            startCounting = startCounting.AddHours(sessionsResetAfterHourInt)
                                            startCounting = startCounting.AddMinutes(sessionsResetAfterMinuteInt)
                                            If startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        ElseIf sessionsResetAfter = "month" Then
                                            startCounting = New DateTime(Now.Year, Now.Month, 1, 0, 0, 0, 0)
                                            If startCounting < startTime Then
                                                startCounting = startTime
                                            End If
                                            stopCounting = Now
                                        ElseIf sessionsResetAfter = "schedule" Then
                                            startCounting = startTimeToday
                                            stopCounting = Now
                                        End If

                                        ' Sessions left are those allowed minus those
                                        ' GetSessionsFor counts as finished in the window.
                                        Dim sessionsLeft As Integer = sessionsAllowedInt - GetSessionsFor(Block.Key, startCounting, stopCounting, sessionsDurationInMinutesInt)

                                        If sessionsLeft > 0 Then
                                            allowanceInEffect = True
                                            blockAllowance = True
                                            If appSettings.Settings.BlockAllowance = "true" Then
                                                strictChangeAllowanceOrSessions = True
                                            End If
                                            ' Allowance x tells the browser that
                                            ' AllowanceRemaining is a session count, not seconds.
                                            extractedBlock.Allowance = "x"
                                            extractedBlock.AllowanceRemaining = sessionsLeft.ToString()
                                        Else
                                            extractedBlock.Allowance = "x"
                                            extractedBlock.AllowanceRemaining = "0"
                                        End If
                                    Else
                                        'setting block seconds to 0 if strict and disabled/paused
                                        If Block.Value.Type = "continuous" Then
                                            startCounting = startTime
                                            If DateTime.Compare(startTime, New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0)) < 0 Then
                                                startCounting = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0)
                                            End If
                                            stopCounting = Now
                                        Else
                                            startCounting = startTimeToday
                                            stopCounting = endTimeToday
                                        End If

                                        If period.Contains(",") Then
                                            ' A pomodoro start later than the window start
                                            ' restarts the cycle from that point.
                                            If DateTime.Compare(pomodoroStart, Nothing) <> 0 Then
                                                If pomodoroStart > startCounting Then
                                                    startCounting = pomodoroStart
                                                End If
                                            End If
                                            ' Truncated to the minute so DateDiff gives whole
                                            ' minutes since the cycle start.
                                            Dim timeNow As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0, 0)
                                            Dim workTime As Integer = Int32.Parse(Tools.Split(period, ",")(0))
                                            Dim breakTime As Integer = Int32.Parse(Tools.Split(period, ",")(1))
                                            Dim pomodoroTime As Integer = workTime + breakTime
                                            Dim minutesSinceBreakStart As Integer = Convert.ToInt32(DateDiff(DateInterval.Minute, startCounting, timeNow))
                                            ' Position in the cycle as a percentage, compared with
                                            ' the work share, which amounts to testing (minutes
                                            ' Mod cycle) >= work. Example: 25 work and 5 break
                                            ' make a 30-minute cycle; 57 minutes in gives 27, 90 %
                                            ' against 83.3333 %, so break with 30 - 27 = 3 minutes
                                            ' left. At 10 minutes in it is work with 30 - 5 - 10 =
                                            ' 15 left.
                                            Dim timeSinceBreakStartPercent As Double = Math.Round((minutesSinceBreakStart Mod pomodoroTime) / pomodoroTime * 100, 4)
                                            Dim minutesWorkToPercent As Double = Math.Round(workTime / pomodoroTime * 100, 4)

                                            If timeSinceBreakStartPercent >= minutesWorkToPercent Then
                                                allowanceInEffect = True
                                                extractedBlock.PomodoroPeriodState = "break"
                                                extractedBlock.PomodoroPeriodRemaining = (pomodoroTime - (minutesSinceBreakStart Mod pomodoroTime)).ToString()
                                            Else
                                                extractedBlock.PomodoroPeriodState = "work"
                                                extractedBlock.PomodoroPeriodRemaining = (pomodoroTime - breakTime - (minutesSinceBreakStart Mod pomodoroTime)).ToString()
                                            End If
                                        ElseIf period <> "none" Then
                                            ' A plain number is the minutes allowed in the window.
                                            ' Example: 15 gives 900 seconds minus use so far. Text
                                            ' that is not a number throws, and the outer Catch
                                            ' sends the empty fallback.
                                            Dim blockAllowanceMinutes As Integer = Int32.Parse(period)
                                            Dim blockAllowanceSeconds As Integer = blockAllowanceMinutes * 60 - GetSecondsSpentOn(Block.Key, startCounting, stopCounting)

                                            If blockAllowanceSeconds > 0 Then
                                                allowanceInEffect = True
                                                blockAllowance = True
                                                If appSettings.Settings.BlockAllowance = "true" Then
                                                    strictChangeAllowanceOrSessions = True
                                                End If
                                                extractedBlock.Allowance = (blockAllowanceMinutes * 60).ToString()
                                                extractedBlock.AllowanceRemaining = blockAllowanceSeconds.ToString()
                                            Else
                                                extractedBlock.Allowance = (blockAllowanceMinutes * 60).ToString()
                                                extractedBlock.AllowanceRemaining = "0"
                                            End If
                                        End If
                                    End If

                                    ' Not unlocked: sites, exceptions and title: entries (prefix
                                    ' removed) go into the block lists.
                                    If Not allowanceInEffect Then
                                        extractedBlock.BlockList.AddRange(Block.Value.Web)
                                        extractedBlock.ExceptionList.AddRange(Block.Value.Exceptions)
                                        For Each item As String In Block.Value.Apps
                                            If item.StartsWith("title:") Then
                                                extractedBlock.TitleList.Add(
                                                    item.Substring(item.IndexOf(":") + 1))
                                            End If
                                        Next
                                    End If

                                    ' Usage-based unlock: the same entries go into the allowance
                                    ' lists instead. blockAllowance implies allowanceInEffect, so
                                    ' at most one of these two branches runs; for random-text,
                                    ' delay and pomodoro breaks neither runs.
                                    If blockAllowance Then
                                        extractedBlock.AllowanceUrlList.AddRange(Block.Value.Web)
                                        extractedBlock.ExceptionList.AddRange(Block.Value.Exceptions)
                                        For Each item As String In Block.Value.Apps
                                            If item.StartsWith("title:") Then
                                                extractedBlock.AllowanceTitleList.Add(
                                                    item.Substring(item.IndexOf(":") + 1))
                                            End If
                                        Next
                                    End If

                                    extractedBlock.Lock = Block.Value.Lock

                                    If Block.Value.Lock = "password" Then
                                        ' The browser gets only SHA256- plus the lowercase hex
                                        ' digest, never the password itself.
                                        extractedBlock.Password = "SHA256-" + HashString(Block.Value.Password)
                                    ElseIf Block.Value.Lock = "spassword" Then
                                        ' PasswordStrict of true, or a comma list that includes
                                        ' newwebs, replaces the password lock with
                                        ' no-block-changes and sends no hash.
                                        If appSettings.Settings.PasswordStrict = "true" OrElse Tools.Split(appSettings.Settings.PasswordStrict, ",").Contains("newwebs") Then
                                            extractedBlock.Lock = "no-block-changes"
                                        Else
                                            extractedBlock.Password = "SHA256-" + HashString(appSettings.Settings.Password)
                                        End If
                                    ElseIf Block.Value.Lock = "randomText" Then
                                        extractedBlock.RandomTextLength = Block.Value.RandomTextLength
                                    End If

                                    ' Precedence: random-text unlock, then delay unlock, then the
                                    ' strict usage lock, each clearing the password and text
                                    ' length set above. Visual Basic treats Nothing and "" as
                                    ' equal in this comparison, so only a set, non-empty period
                                    ' counts.
                                    If randomTextLock <> Nothing Then
                                        extractedBlock.Lock = randomTextLock
                                        extractedBlock.RandomTextLength = ""
                                        extractedBlock.Password = ""
                                    ElseIf delayLock <> Nothing Then
                                        extractedBlock.Lock = delayLock
                                        extractedBlock.RandomTextLength = ""
                                        extractedBlock.Password = ""
                                    ElseIf strictChangeAllowanceOrSessions Then
                                        extractedBlock.Lock = "break-usage"
                                        extractedBlock.RandomTextLength = ""
                                        extractedBlock.Password = ""
                                    End If
                                End If
                            End If
                        End If

                        ' Added for every non-reserved key, whatever the checks above decided.
                        BLI.Blocks.Add(Block.Key, extractedBlock)
                    End If
                Next
            End If

            ' The block data is serialized by Json.NET, while the surrounding object and its flag
            ' values are joined as text, each value placed inside quotes as given in the settings.
            browserString = "{""version"": ""5"", ""blockListInfo"": " + JsonConvert.SerializeObject(BLI) + _
                ", ""paused"": """ & appSettings.Additional.Paused &
                """, ""statsEnabled"": """ & appSettings.Settings.StatsEnabled &
                """, ""statsEnabledIncognito"": """ & appSettings.Settings.StatsEnabledIncognito &
                """, ""statsStrict"": """ & appSettings.Settings.StatsStrict &
                """, ""blockEmbedded"": """ & appSettings.Settings.BlockEmbedded &
                """, ""blockCharity"": """ & appSettings.Settings.BlockCharity &
                """, ""blockInactive"": """ & appSettings.Settings.BlockInactive &
                """, ""forceAllowFile"": """ & appSettings.Settings.ForceAllowFile &
                """, ""isPro"": """ & appSettings.Additional.ProStatus &
                """, ""ignoreIncognito"": """ & ignoreIncognito & """}"

        Catch ex As Exception
            ' A failure in the block pass still sends the current flags, but with an empty block
            ' list, so a fault in one block clears every block from the browser's view until the
            ' next successful rebuild.
            browserString = "{""version"": ""5"", ""blockListInfo"": {""blocks"":{}}, ""paused"": """ & appSettings.Additional.Paused &
                                      """, ""statsEnabled"": """ & appSettings.Settings.StatsEnabled &
                                      """, ""statsEnabledIncognito"": """ & appSettings.Settings.StatsEnabledIncognito &
                                      """, ""statsStrict"": """ & appSettings.Settings.StatsStrict &
                                      """, ""blockEmbedded"": """ & appSettings.Settings.BlockEmbedded &
                                      """, ""blockCharity"": """ & appSettings.Settings.BlockCharity &
                                      """, ""blockInactive"": """ & appSettings.Settings.BlockInactive &
                                      """, ""forceAllowFile"": """ & appSettings.Settings.ForceAllowFile &
                                      """, ""isPro"": """ & appSettings.Additional.ProStatus &
                                      """, ""ignoreIncognito"": """ & ignoreIncognito & """}"
        End Try
    End Sub


    ''' <summary>
    ''' UTF-8 SHA-256 as 64 lowercase hex characters: BitConverter gives pairs such as AB-01-...,
    ''' the dashes are removed and the letters lowered.
    ''' </summary>
    Public Function HashString(input As String) As String
        Using sha256Hash As SHA256 = SHA256.Create()
            ' Convert the input string to bytes and compute the hash
            Dim inputBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
            Dim hashBytes As Byte() = sha256Hash.ComputeHash(inputBytes)

            ' Convert the hash bytes to a hexadecimal string
            Return BitConverter.ToString(hashBytes).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Seconds of use charged to a block in [startTime, endTime), gathered in minute buckets keyed
    ''' by the minute's epoch seconds. Each bucket is capped at 60, so several matching sites or
    ''' apps in the same minute cost one minute at most: 40 s on one site and 30 s on another count
    ''' as 60. Any error is logged and returns 0, which callers treat as nothing used.
    ''' </summary>
    Private Function GetSecondsSpentOn(blockId As String, startTime As DateTime, endTime As DateTime) As Integer
        GetSecondsSpentOn = 0

        Try
            ' Bounds use the same local seconds-since-1970 scale as stored rows; the range
            ' includes its start and excludes its end.
            Dim startTimeString As String = (startTime - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim endTimeString As String = (endTime - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim userName As String = Environment.UserName.Replace("'", "''")
            Dim usersClauseA As String = ""
            ' A block for all users counts every account's rows; otherwise only the current
            ' account's. Single quotes in the name are doubled for the SQL literal. A block key
            ' missing from appSettings throws here and the function returns 0.
            If appSettings.Blocks(blockId).Users <> "all" Then
                usersClauseA = " AND user = '" & userName & "'"
            End If

            ' For the reserved key the result is the plain sum of all application seconds in the
            ' range, with no per-minute cap. When no row matches, SUM gives NULL, its text is
            ' empty, and TryParse leaves 0.
            If blockId = "Frozen Turkey" Or blockId.StartsWith("Frozen Turkey,") Then
                Integer.TryParse((New SQLiteCommand("SELECT SUM(seconds) FROM statsApp WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA, dbHelper).ExecuteScalar()).ToString(), GetSecondsSpentOn)
            Else
                Dim exceptionList As New List(Of String)
                Dim secondsTemp As New Dictionary(Of Double, Double)
                Dim secondsTempStrict As New Dictionary(Of Double, Double)

                ' Collects exceptions that overlap a blocked site in either direction, one being a
                ' subdomain or path of the other. Example: site example.com and exception
                ' mail.example.com match the first pattern, so time on the exception is later
                ' taken back out.
                For Each site As String In appSettings.Blocks(blockId).Web.Distinct.ToArray()
                    For Each exceptionEntry As String In appSettings.Blocks(blockId).Exceptions.Distinct
                        If Regex.IsMatch(exceptionEntry, "^(.*\.)?" & EscapeRegex(site) & "(\/.*)?$") Or Regex.IsMatch(site, "^(.*\.)?" & EscapeRegex(exceptionEntry) & "(\/.*)?$") Then
                            exceptionList.Add(exceptionEntry)
                        End If
                    Next
                Next

                For Each site As String In appSettings.Blocks(blockId).Web.Distinct
                    ' Turns a site pattern into a LIKE pattern: a literal % is escaped first, then
                    ' * becomes %, so the wildcard's % stays unescaped; quotes are doubled.
                    Dim siteClause As String = site.Replace("%", "\%").Replace("*", "%").Replace("'", "''")

                    Dim reader As SQLiteDataReader = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (domain LIKE '" & siteClause & "' ESCAPE '\' OR domain LIKE '%." & siteClause & "' ESCAPE '\' OR domain LIKE '" & siteClause & "/%' ESCAPE '\' OR domain LIKE '%." & siteClause & "/%' ESCAPE '\' OR domain LIKE '" & siteClause & "?%' ESCAPE '\' OR domain LIKE '%." & siteClause & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()

                    While reader.Read()
                        Dim d As Double = Convert.ToDouble(reader("date"))
                        If (secondsTemp.ContainsKey(d)) Then
                            secondsTemp(d) += Convert.ToDouble(reader("SUM(seconds)"))
                        Else
                            secondsTemp(d) = Convert.ToDouble(reader("SUM(seconds)"))
                        End If
                        If secondsTemp(d) > 60 Then
                            secondsTemp(d) = 60
                        End If
                    End While
                Next

                ' Exception time is subtracted only from minutes that already hold site time,
                ' floored at 0: a minute capped at 60 with 20 exception seconds ends at 40.
                For Each exceptionEntry As String In exceptionList
                    Dim exceptionClause As String = exceptionEntry.Replace("%", "\%").Replace("*", "%").Replace("'", "''")

                    Dim reader As SQLiteDataReader = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (domain LIKE '" & exceptionClause & "' ESCAPE '\' OR domain LIKE '%." & exceptionClause & "' ESCAPE '\' OR domain LIKE '" & exceptionClause & "/%' ESCAPE '\' OR domain LIKE '%." & exceptionClause & "/%' ESCAPE '\' OR domain LIKE '" & exceptionClause & "?%' ESCAPE '\' OR domain LIKE '%." & exceptionClause & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()

                    While reader.Read()
                        Dim d As Double = Convert.ToDouble(reader("date"))
                        If (secondsTemp.ContainsKey(d)) Then
                            secondsTemp(d) -= Convert.ToDouble(reader("SUM(seconds)"))
                            If secondsTemp(d) < 0 Then
                                secondsTemp(d) = 0
                            End If
                        End If
                    End While
                Next

                ' App entries: file: matches the stored path or just its file name, win10: a
                ' package under windowsapps or systemapps, folder: a path prefix, title: a window
                ' title pattern. Other prefixes are skipped, and values are lowercased before
                ' comparison.
                For Each app As String In appSettings.Blocks(blockId).Apps.Distinct
                    Dim appClause As String = app.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim appSQL As String = Nothing

                    If appClause.StartsWith("file:") Then
                        Dim appFile As String = appClause.Substring(5).ToLowerInvariant()
                        ' With no / in the path, LastIndexOf gives -1 and the whole text becomes
                        ' the file name.
                        Dim fileName As String = appFile.Substring(appFile.LastIndexOf("/") + 1)
                        appSQL = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (file = '" & appFile & "' OR file = '" & fileName & "') GROUP BY date"
                    ElseIf appClause.StartsWith("win10:") Then
                        Dim packageName As String = appClause.Substring(6).ToLowerInvariant()
                        appSQL = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (file LIKE '%/windowsapps/%" & packageName & "' OR file LIKE '%/systemapps/%" & packageName & "') GROUP BY date"
                    ElseIf appClause.StartsWith("folder:") Then
                        Dim folder As String = appClause.Substring(7).ToLowerInvariant()
                        appSQL = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND file LIKE '" & folder & "%' ESCAPE '\' GROUP BY date"
                    ElseIf appClause.StartsWith("title:") Then
                        Dim titleID As String = appClause.Substring(6).ToLowerInvariant()
                        appSQL = "SELECT date, SUM(seconds) FROM statsTitle WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND title LIKE '" & titleID & "' ESCAPE '\' GROUP BY date"
                    End If

                    If appSQL IsNot Nothing Then
                        Dim reader As SQLiteDataReader = New SQLiteCommand(appSQL, dbHelper).ExecuteReader()

                        While reader.Read()
                            Dim d As Double = Convert.ToDouble(reader("date"))
                            If (secondsTemp.ContainsKey(d)) Then
                                secondsTemp(d) += Convert.ToDouble(reader("SUM(seconds)"))
                            Else
                                secondsTemp(d) = Convert.ToDouble(reader("SUM(seconds)"))
                            End If
                            If secondsTemp(d) > 60 Then
                                secondsTemp(d) = 60
                            End If
                        End While
                    End If
                Next

                ' With strict stats on, strict tables are summed separately with no per-minute cap
                ' or floor, and only the merged total is kept between 0 and 60. Example: 50 normal
                ' and 30 strict seconds in one minute give 80, stored as 60.
                If appSettings.Settings.StatsStrict = "true" Then
                    For Each site As String In appSettings.Blocks(blockId).Web.Distinct
                        Dim siteClause As String = site.Replace("%", "\%").Replace("*", "%").Replace("'", "''")

                        Dim reader As SQLiteDataReader = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsStrict WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (domain LIKE '" & siteClause & "' ESCAPE '\' OR domain LIKE '%." & siteClause & "' ESCAPE '\' OR domain LIKE '" & siteClause & "/%' ESCAPE '\' OR domain LIKE '%." & siteClause & "/%' ESCAPE '\' OR domain LIKE '" & siteClause & "?%' ESCAPE '\' OR domain LIKE '%." & siteClause & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()

                        While reader.Read()
                            Dim d As Double = Convert.ToDouble(reader("date"))
                            If (secondsTempStrict.ContainsKey(d)) Then
                                secondsTempStrict(d) += Convert.ToDouble(reader("SUM(seconds)"))
                            Else
                                secondsTempStrict(d) = Convert.ToDouble(reader("SUM(seconds)"))
                            End If
                        End While
                    Next

                    For Each exceptionEntry As String In exceptionList
                        Dim exceptionClause As String = exceptionEntry.Replace("%", "\%").Replace("*", "%").Replace("'", "''")

                        Dim reader As SQLiteDataReader = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsStrict WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (domain LIKE '" & exceptionClause & "' ESCAPE '\' OR domain LIKE '%." & exceptionClause & "' ESCAPE '\' OR domain LIKE '" & exceptionClause & "/%' ESCAPE '\' OR domain LIKE '%." & exceptionClause & "/%' ESCAPE '\' OR domain LIKE '" & exceptionClause & "?%' ESCAPE '\' OR domain LIKE '%." & exceptionClause & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()

                        While reader.Read()
                            Dim d As Double = Convert.ToDouble(reader("date"))
                            If (secondsTempStrict.ContainsKey(d)) Then
                                secondsTempStrict(d) -= Convert.ToDouble(reader("SUM(seconds)"))
                            End If
                        End While
                    Next

                    For Each app As String In appSettings.Blocks(blockId).Apps.Distinct
                        Dim appClause As String = app.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                        Dim appSQL As String = Nothing

                        If appClause.StartsWith("file:") Then
                            Dim appFile As String = appClause.Substring(5).ToLowerInvariant()
                            Dim fileName As String = appFile.Substring(appFile.LastIndexOf("/") + 1)
                            appSQL = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (file = '" & appFile & "' OR file = '" & fileName & "') GROUP BY date"
                        ElseIf appClause.StartsWith("win10:") Then
                            Dim packageName As String = appClause.Substring(6).ToLowerInvariant()
                            appSQL = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (file LIKE '%/windowsapps/%" & packageName & "' OR file LIKE '%/systemapps/%" & packageName & "') GROUP BY date"
                        ElseIf appClause.StartsWith("folder:") Then
                            Dim folder As String = appClause.Substring(7).ToLowerInvariant()
                            appSQL = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND file LIKE '" & folder & "%' ESCAPE '\' GROUP BY date"
                        ElseIf appClause.StartsWith("title:") Then
                            Dim titleID As String = appClause.Substring(6).ToLowerInvariant()
                            appSQL = "SELECT date, SUM(seconds) FROM statsTitleStrict WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND title LIKE '" & titleID & "' ESCAPE '\' GROUP BY date"
                        End If

                        If appSQL IsNot Nothing Then
                            Dim reader As SQLiteDataReader = New SQLiteCommand(appSQL, dbHelper).ExecuteReader()

                            While reader.Read()
                                Dim d As Double = Convert.ToDouble(reader("date"))
                                If (secondsTempStrict.ContainsKey(d)) Then
                                    secondsTempStrict(d) += Convert.ToDouble(reader("SUM(seconds)"))
                                Else
                                    secondsTempStrict(d) = Convert.ToDouble(reader("SUM(seconds)"))
                                End If
                            End While
                        End If
                    Next

                    For Each entry As KeyValuePair(Of Double, Double) In secondsTempStrict
                        If secondsTemp.ContainsKey(entry.Key) Then
                            secondsTemp(entry.Key) += entry.Value
                        Else
                            secondsTemp(entry.Key) = entry.Value
                        End If
                        If secondsTemp(entry.Key) > 60 Then
                            secondsTemp(entry.Key) = 60
                        ElseIf secondsTemp(entry.Key) < 0 Then
                            secondsTemp(entry.Key) = 0
                        End If
                    Next
                End If

                ' Sum of the capped minutes, rounded and returned as whole seconds.
                GetSecondsSpentOn = Math.Round(secondsTemp.Sum(Function(entry) entry.Value))
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Counts finished usage sessions for a block in [startTime, endTime). Usage is gathered as in
    ''' GetSecondsSpentOn (minute buckets capped at 60, exceptions subtracted), except that strict
    ''' tables are not read and the reserved key counts any application use per minute. Runs of used
    ''' minutes are then split into sessions.
    ''' </summary>
    Private Function GetSessionsFor(blockId As String, startTime As DateTime, endTime As DateTime, maxSessionDurationInMinutes As Integer) As Integer
        GetSessionsFor = 0

        Try
            Dim bucket As New Dictionary(Of Double, Double)
            Dim exceptionList As New List(Of String)
            Dim startTimeString As String = (startTime - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim endTimeString As String = (endTime - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            ' Current time on the same whole local seconds scale as the bucket keys.
            Dim nowSeconds As Double = Convert.ToDouble((Now - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0"))
            Dim userName As String = Environment.UserName.Replace("'", "''")
            Dim usersClauseA As String = ""
            If appSettings.Blocks(blockId).Users <> "all" Then
                usersClauseA = " AND user = '" & userName & "'"
            End If

            If blockId = "Frozen Turkey" Or blockId.StartsWith("Frozen Turkey,") Then
                Dim readerApp As SQLiteDataReader = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " GROUP BY date", dbHelper).ExecuteReader()

                While readerApp.Read()
                    Dim k As Double = Convert.ToDouble(readerApp("date"))
                    If (bucket.ContainsKey(k)) Then
                        bucket(k) += Convert.ToDouble(readerApp("SUM(seconds)"))
                    Else
                        bucket(k) = Convert.ToDouble(readerApp("SUM(seconds)"))
                    End If
                    If bucket(k) > 60 Then
                        bucket(k) = 60
                    End If
                End While
            Else
                For Each site As String In appSettings.Blocks(blockId).Web.Distinct.ToArray()
                    For Each exceptionEntry As String In appSettings.Blocks(blockId).Exceptions.Distinct
                        If Regex.IsMatch(exceptionEntry, "^(.*\.)?" & EscapeRegex(site) & "(\/.*)?$") Or Regex.IsMatch(site, "^(.*\.)?" & EscapeRegex(exceptionEntry) & "(\/.*)?$") Then
                            exceptionList.Add(exceptionEntry)
                        End If
                    Next
                Next

                For Each site As String In appSettings.Blocks(blockId).Web.Distinct
                    Dim siteClause As String = site.Replace("%", "\%").Replace("*", "%").Replace("'", "''")

                    Dim reader As SQLiteDataReader = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (domain LIKE '" & siteClause & "' ESCAPE '\' OR domain LIKE '%." & siteClause & "' ESCAPE '\' OR domain LIKE '" & siteClause & "/%' ESCAPE '\' OR domain LIKE '%." & siteClause & "/%' ESCAPE '\' OR domain LIKE '" & siteClause & "?%' ESCAPE '\' OR domain LIKE '%." & siteClause & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()

                    While reader.Read()
                        Dim k As Double = Convert.ToDouble(reader("date"))
                        If (bucket.ContainsKey(k)) Then
                            bucket(k) += Convert.ToDouble(reader("SUM(seconds)"))
                        Else
                            bucket(k) = Convert.ToDouble(reader("SUM(seconds)"))
                        End If
                        If bucket(k) > 60 Then
                            bucket(k) = 60
                        End If
                    End While
                Next

                For Each exceptionEntry As String In exceptionList
                    Dim exceptionClause As String = exceptionEntry.Replace("%", "\%").Replace("*", "%").Replace("'", "''")

                    Dim reader As SQLiteDataReader = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (domain LIKE '" & exceptionClause & "' ESCAPE '\' OR domain LIKE '%." & exceptionClause & "' ESCAPE '\' OR domain LIKE '" & exceptionClause & "/%' ESCAPE '\' OR domain LIKE '%." & exceptionClause & "/%' ESCAPE '\' OR domain LIKE '" & exceptionClause & "?%' ESCAPE '\' OR domain LIKE '%." & exceptionClause & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()

                    While reader.Read()
                        Dim k As Double = Convert.ToDouble(reader("date"))
                        If (bucket.ContainsKey(k)) Then
                            bucket(k) -= Convert.ToDouble(reader("SUM(seconds)"))
                            If bucket(k) < 0 Then
                                bucket(k) = 0
                            End If
                        End If
                    End While
                Next

                For Each app As String In appSettings.Blocks(blockId).Apps.Distinct
                    Dim appClause As String = app.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim appSQL As String = Nothing

                    If appClause.StartsWith("file:") Then
                        Dim appFile As String = appClause.Substring(5).ToLowerInvariant()
                        Dim fileName As String = appFile.Substring(appFile.LastIndexOf("/") + 1)
                        appSQL = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (file = '" & appFile & "' OR file = '" & fileName & "') GROUP BY date"
                    ElseIf appClause.StartsWith("win10:") Then
                        Dim packageName As String = appClause.Substring(6).ToLowerInvariant()
                        appSQL = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND (file LIKE '%/windowsapps/%" & packageName & "' OR file LIKE '%/systemapps/%" & packageName & "') GROUP BY date"
                    ElseIf appClause.StartsWith("folder:") Then
                        Dim folder As String = appClause.Substring(7).ToLowerInvariant()
                        appSQL = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND file LIKE '" & folder & "%' ESCAPE '\' GROUP BY date"
                    ElseIf appClause.StartsWith("title:") Then
                        Dim titleID As String = appClause.Substring(6).ToLowerInvariant()
                        appSQL = "SELECT date, SUM(seconds) FROM statsTitle WHERE (date >= " & startTimeString & " AND date < " & endTimeString & ")" & usersClauseA & " AND title LIKE '" & titleID & "' ESCAPE '\' GROUP BY date"
                    End If

                    If appSQL IsNot Nothing Then
                        Dim reader As SQLiteDataReader = New SQLiteCommand(appSQL, dbHelper).ExecuteReader()

                        While reader.Read()
                            Dim k As Double = Convert.ToDouble(reader("date"))
                            If (bucket.ContainsKey(k)) Then
                                bucket(k) += Convert.ToDouble(reader("SUM(seconds)"))
                            Else
                                bucket(k) = Convert.ToDouble(reader("SUM(seconds)"))
                            End If
                            If bucket(k) > 60 Then
                                bucket(k) = 60
                            End If
                        End While
                    End If
                Next
            End If

            'finding start and end of change-in-state for each minute (key-value sets must be SORTED on key and sent in sequence)
            Dim sessionCount As Integer = 0
            Dim inSession As Boolean = False
            Dim sessionMinutes As Integer = 0
            ' Dictionary order is not defined, so buckets are sorted by minute before runs are
            ' traced.
            Dim sortedBucket As List(Of KeyValuePair(Of Double, Double)) = bucket.OrderBy(Function(x) x.Key).ToList

            For index As Integer = 0 To sortedBucket.Count - 1
                Dim currKey As Double = sortedBucket(index).Key

                'determine whether this minute was blocked
                If sortedBucket(index).Value > 0 Then
                    If Not inSession Then
                        inSession = True
                        ' One more session for each new run.
                        sessionCount += 1
                        sessionMinutes = 1
                    Else
                        sessionMinutes += 1
                    End If

                    ' A session stops at the maximum length and the next used minute starts a new
                    ' one. Example: a 5-minute run with a maximum of 2 counts three sessions of 2,
                    ' 2 and 1 minutes. A maximum of 0 means no limit.
                    If maxSessionDurationInMinutes > 0 AndAlso sessionMinutes >= maxSessionDurationInMinutes Then
                        inSession = False
                    End If
                Else
                    'minute was not blocked
                    inSession = False
                End If

                If index < sortedBucket.Count - 1 Then 'not the last entry
                    Dim nextKey As Double = sortedBucket(index + 1).Key
                    ' A gap of more than 60 seconds to the next bucket ends the session, since the
                    ' minutes between had no usage rows.
                    If nextKey - currKey > 60 Then
                        inSession = False
                    End If
                ElseIf nowSeconds - currKey > 90.0 Then 'last entry
                    inSession = False
                End If

                If Not inSession Then
                    sessionMinutes = 0
                End If
            Next

            ' An open session at the end is not counted. Example: used minutes 10:00 to 10:02 and
            ' 10:05 with no maximum give 2 at 10:20, but 1 at 10:06, because the 10:05 session is
            ' still running.
            If inSession AndAlso sessionCount > 0 Then
                sessionCount -= 1
            End If

            GetSessionsFor = sessionCount
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes browserString in the native messaging output form: the UTF-8 byte length as four
    ''' bytes, lowest first, then the bytes, then a flush so the browser receives it at once.
    ''' Example: a 300-byte string is preceded by 2C 01 00 00. Called once from Main and afterwards
    ''' from the timer thread.
    ''' </summary>
    Private Sub SendDataToBrowser()
        Try
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(browserString)
            Dim stdout As Stream = Console.OpenStandardOutput()
            stdout.WriteByte((data.Length >> 0) And &HFF)
            stdout.WriteByte((data.Length >> 8) And &HFF)
            stdout.WriteByte((data.Length >> 16) And &HFF)
            stdout.WriteByte((data.Length >> 24) And &HFF)
            stdout.Write(data, 0, data.Length)
            stdout.Flush()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flushes the collected counts to dbBrowser: blocked reports as one row each with their own
    ''' timestamps, and usage counts added to the row for the minute that just ended, per table, key
    ''' and user.
    ''' </summary>
    Private Sub WriteStatsToDatabase()

        Try
            If appSettings IsNot Nothing Then
                ' The read loop keeps adding to these dictionaries while this runs on the timer
                ' thread. Both hold statsLock, so the copy and the clear happen with no count in
                ' between; the writes below use the copies, and later counts go into the next
                ' flush.
                Dim blockedTemp As Dictionary(Of String, List(Of String))
                Dim statsTemp, statsTitleTemp, statsStrictTemp, statsTitleStrictTemp As Dictionary(Of String, Integer)
                SyncLock statsLock
                    blockedTemp = New Dictionary(Of String, List(Of String))(blocked)
                    statsTemp = New Dictionary(Of String, Integer)(stats)
                    statsTitleTemp = New Dictionary(Of String, Integer)(statsTitle)
                    statsStrictTemp = New Dictionary(Of String, Integer)(statsStrict)
                    statsTitleStrictTemp = New Dictionary(Of String, Integer)(statsTitleStrict)

                    blocked.Clear()
                    stats.Clear()
                    statsTitle.Clear()
                    statsStrict.Clear()
                    statsTitleStrict.Clear()
                End SyncLock

                ' Start of the previous minute on the local seconds scale. Example: a flush at
                ' 10:31:00.4 takes 10:31:00 and subtracts 60, filing the counts under 10:30:00.
                Dim timeStringRaw As Double = (New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0) - New DateTime(1970, 1, 1)).TotalSeconds - 60
                Dim timeString As String = timeStringRaw.ToString("F0")
                ' Rows carry the current account name, which is what the user filter in
                ' GetSecondsSpentOn and GetSessionsFor compares.
                Dim userName As String = Environment.UserName

                For Each entry As KeyValuePair(Of String, List(Of String)) In blockedTemp
                    For Each d As String In entry.Value
                        ' INSERT OR IGNORE skips a row that would break a table constraint instead
                        ' of failing the whole flush.
                        Dim command As New SQLiteCommand("INSERT OR IGNORE INTO statsBlocked (date, domain, user) values (@date, @domain, @user)", dbBrowser)
                        command.Parameters.Add(New SQLiteParameter("@date", d))
                        ' Two backslashes in the key become the @ they stood for when the message
                        ' was read.
                        command.Parameters.Add(New SQLiteParameter("@domain", entry.Key.Replace("\\", "@")))
                        command.Parameters.Add(New SQLiteParameter("@user", userName))
                        command.ExecuteNonQuery()
                    Next
                Next

                For Each entry As KeyValuePair(Of String, Integer) In statsTemp
                    ' The zero-seconds insert makes sure a row for this minute, domain and user
                    ' exists, ignored if it would break a constraint; the update then adds the
                    ' count, so a second flush for the same minute adds to the row rather than
                    ' replacing it.
                    Dim command1 As New SQLiteCommand("INSERT OR IGNORE INTO stats (date, domain, seconds, user) values (@date, @domain, @seconds, @user)", dbBrowser)
                    command1.Parameters.Add(New SQLiteParameter("@date", timeString))
                    command1.Parameters.Add(New SQLiteParameter("@domain", entry.Key.Replace("\\", "@")))
                    command1.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    command1.Parameters.Add(New SQLiteParameter("@user", userName))
                    command1.ExecuteNonQuery()

                    Dim command2 As New SQLiteCommand("UPDATE stats SET seconds = seconds + @seconds WHERE (date = @date AND domain = @domain AND user = @user)", dbBrowser)
                    command2.Parameters.Add(New SQLiteParameter("@seconds", entry.Value))
                    command2.Parameters.Add(New SQLiteParameter("@date", timeString))
                    command2.Parameters.Add(New SQLiteParameter("@domain", entry.Key.Replace("\\", "@")))
                    command2.Parameters.Add(New SQLiteParameter("@user", userName))
                    command2.ExecuteNonQuery()
                Next

                For Each entry As KeyValuePair(Of String, Integer) In statsTitleTemp
                    ' Same insert-then-add pattern for title counts.
                    Dim command1 As New SQLiteCommand("INSERT OR IGNORE INTO statsTitle (date, title, seconds, user) values (@date, @title, @seconds, @user)", dbBrowser)
                    command1.Parameters.Add(New SQLiteParameter("@date", timeString))
                    command1.Parameters.Add(New SQLiteParameter("@title", entry.Key.Replace("\\", "@")))
                    command1.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    command1.Parameters.Add(New SQLiteParameter("@user", userName))
                    command1.ExecuteNonQuery()

                    Dim command2 As New SQLiteCommand("UPDATE statsTitle SET seconds = seconds + @seconds WHERE (date = @date AND title = @title AND user = @user)", dbBrowser)
                    command2.Parameters.Add(New SQLiteParameter("@seconds", entry.Value))
                    command2.Parameters.Add(New SQLiteParameter("@date", timeString))
                    command2.Parameters.Add(New SQLiteParameter("@title", entry.Key.Replace("\\", "@")))
                    command2.Parameters.Add(New SQLiteParameter("@user", userName))
                    command2.ExecuteNonQuery()
                Next

                ' Same pattern for strict domain counts, into statsStrict.
                For Each entry As KeyValuePair(Of String, Integer) In statsStrictTemp
                    Dim command1 As New SQLiteCommand("INSERT OR IGNORE INTO statsStrict (date, domain, seconds, user) values (@date, @domain, @seconds, @user)", dbBrowser)
                    command1.Parameters.Add(New SQLiteParameter("@date", timeString))
                    command1.Parameters.Add(New SQLiteParameter("@domain", entry.Key.Replace("\\", "@")))
                    command1.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    command1.Parameters.Add(New SQLiteParameter("@user", userName))
                    command1.ExecuteNonQuery()

                    Dim command2 As New SQLiteCommand("UPDATE statsStrict SET seconds = seconds + @seconds WHERE (date = @date AND domain = @domain AND user = @user)", dbBrowser)
                    command2.Parameters.Add(New SQLiteParameter("@seconds", entry.Value))
                    command2.Parameters.Add(New SQLiteParameter("@date", timeString))
                    command2.Parameters.Add(New SQLiteParameter("@domain", entry.Key.Replace("\\", "@")))
                    command2.Parameters.Add(New SQLiteParameter("@user", userName))
                    command2.ExecuteNonQuery()
                Next

                ' Same pattern for strict title counts, into statsTitleStrict.
                For Each entry As KeyValuePair(Of String, Integer) In statsTitleStrictTemp
                    Dim command1 As New SQLiteCommand("INSERT OR IGNORE INTO statsTitleStrict (date, title, seconds, user) values (@date, @title, @seconds, @user)", dbBrowser)
                    command1.Parameters.Add(New SQLiteParameter("@date", timeString))
                    command1.Parameters.Add(New SQLiteParameter("@title", entry.Key.Replace("\\", "@")))
                    command1.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    command1.Parameters.Add(New SQLiteParameter("@user", userName))
                    command1.ExecuteNonQuery()

                    Dim command2 As New SQLiteCommand("UPDATE statsTitleStrict SET seconds = seconds + @seconds WHERE (date = @date AND title = @title AND user = @user)", dbBrowser)
                    command2.Parameters.Add(New SQLiteParameter("@seconds", entry.Value))
                    command2.Parameters.Add(New SQLiteParameter("@date", timeString))
                    command2.Parameters.Add(New SQLiteParameter("@title", entry.Key.Replace("\\", "@")))
                    command2.Parameters.Add(New SQLiteParameter("@user", userName))
                    command2.ExecuteNonQuery()
                Next
            End If

        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one native messaging request: a 4-byte length in machine byte order, then the message.
    ''' Returns "" when standard input gives no bytes, the text on success, and "error" on failure,
    ''' on a length of 2048 or more (whose body is read and dropped), or on an empty body. Main
    ''' skips "error".
    ''' </summary>
    Private Function Read() As String
        Try
            Dim stdin As Stream = Console.OpenStandardInput()
            ' Read the four-byte length from the message.
            Dim length As Integer = 0
            Dim bytes As Byte() = New Byte(3) {}
            Dim bytesRead As Integer = stdin.Read(bytes, 0, 4)
            If bytesRead > 0 Then
                length = BitConverter.ToInt32(bytes, 0)
                ' The body's bytes are read from the stream itself, and no further, so the next
                ' read starts at the next message's length.
                Dim messageBytes As Byte() = New Byte(length - 1) {}
                Dim total As Integer = 0
                Do While total < length
                    bytesRead = stdin.Read(messageBytes, total, length - total)
                    ' The end of the stream in mid-message stops here; a partial body under the
                    ' size limit is still returned.
                    If bytesRead = 0 Then Exit Do
                    total += bytesRead
                Loop
                ' Ensure our string is within a tolerable range.
                If length < 2048 Then
                    If total > 0 Then
                        ' Decodes only the bytes actually read.
                        Return System.Text.Encoding.UTF8.GetString(messageBytes, 0, total)
                    End If
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
        End Try

        Return "error"
    End Function

    ''' <summary>
    ''' Appends the exception text with a timestamp to error.log in the shared logs folder, creating
    ''' the folder when missing. Once the log passes 1,000,000 bytes the next write replaces it
    ''' instead of appending, keeping it near that size. Any failure is ignored so logging never
    ''' throws into its callers.
    ''' </summary>
    Private Sub WriteError(e As Exception)
        Try
            Dim logsFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Cold Turkey\logs"
            Dim filePath As String = logsFolder & "\error.log"
            Dim append As Boolean = True

            If Directory.Exists(logsFolder) Then
                If File.Exists(filePath) AndAlso New FileInfo(filePath).Length > 1000000 Then
                    append = False
                End If
                Using sw As New StreamWriter(filePath, append)
                    sw.WriteLine("CTMsgHostEdge [" & Now & "]" & vbNewLine & e.ToString())
                End Using
            Else
                Directory.CreateDirectory(logsFolder)
                Using sw As New StreamWriter(filePath, append)
                    sw.WriteLine("CTMsgHostEdge [" & Now & "]" & vbNewLine & e.ToString())
                End Using
            End If
        Catch ex As Exception
            'ignore
        End Try
    End Sub

    ''' <summary>
    ''' Opens the local-machine hive in the view matching the operating system's bitness, so a
    ''' 32-bit process still reads 64-bit policy keys. OpenSubKey returns Nothing for a missing
    ''' path, which SetIncognito tests; an empty path returns the hive itself.
    ''' </summary>
    Private Function GetLMRegistryKey(keyPath As String) As Microsoft.Win32.RegistryKey
        Dim view = If(Environment.Is64BitOperatingSystem, Microsoft.Win32.RegistryView.Registry64, Microsoft.Win32.RegistryView.Registry32)
        Dim key = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, view)

        If Not String.IsNullOrEmpty(keyPath) Then
            Return key.OpenSubKey(keyPath)
        End If

        Return key
    End Function

    ''' <summary>
    ''' Same as GetLMRegistryKey, for the current-user hive.
    ''' </summary>
    Private Function GetCURegistryKey(keyPath As String) As Microsoft.Win32.RegistryKey
        Dim view = If(Environment.Is64BitOperatingSystem, Microsoft.Win32.RegistryView.Registry64, Microsoft.Win32.RegistryView.Registry32)
        Dim key = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser, view)

        If Not String.IsNullOrEmpty(keyPath) Then
            Return key.OpenSubKey(keyPath)
        End If

        Return key
    End Function

    ''' <summary>
    ''' Wraps a value in double quotes so standard Windows command-line parsing hands it back
    ''' unchanged as one argument. Backslashes matter only before a quote: before an embedded quote
    ''' they are doubled plus one, at the end doubled before the closing quote, elsewhere copied as
    ''' they are. Example: a\"b becomes "a\\\"b", and C:\dir\ becomes "C:\dir\\".
    ''' </summary>
    Private Function QuoteArgument(value As String) As String
        Dim sb As New System.Text.StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each c As Char In value
            If c = "\"c Then
                backslashes += 1
            ElseIf c = """"c Then
                sb.Append("\"c, backslashes * 2 + 1)
                sb.Append(c)
                backslashes = 0
            Else
                sb.Append("\"c, backslashes)
                sb.Append(c)
                backslashes = 0
            End If
        Next
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Turns a block-list pattern into a regular expression: backslashes are doubled first so
    ''' escapes added later are not doubled again, and the dot is escaped before * becomes .*, so
    ''' the wildcard's dot stays a wildcard. Example: *.example.com becomes .*\.example\.com.
    ''' </summary>
    Private Function EscapeRegex(input As String) As String
        Return input.Replace("\", "\\").Replace(".", "\.").Replace("*", ".*").Replace("[", "\[").Replace("^", "\^").Replace("$", "\$").Replace("|", "\|").Replace("?", "\?").Replace("+", "\+").Replace("(", "\(").Replace(")", "\)").Replace("{", "\{").Replace("#", "\#")
    End Function

End Module
