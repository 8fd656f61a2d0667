''' <summary>
''' The block list that the host sends at start, from the settings in data-app.db.
''' </summary>
Public Class StartUpTests
    <Fact>
    Public Sub SendsTheSitesListsAndFlagsOfAnEnabledContinuousBlockFirst()
        FreshDatabases()
        ' Each flag gets a distinct made-up value so that every field in the message can be traced
        ' to the settings key it came from.
        SaveSettings("{blocks:{Work:" & Block("'example.com','news.org'", ",exceptions:['example.com/docs'],apps:['title:Chat','file:/opt/game']") & "}," &
                     "settings:{statsEnabled:'se',statsEnabledIncognito:'sei',statsStrict:'ss',blockEmbedded:'be',blockCharity:'bc',blockInactive:'bi',forceAllowFile:'faf'}," &
                     "additional:{paused:'p',proStatus:'free'}}")
        Using host As New Host()
            Dim message As JObject = host.NextMessage()
            ' version is fixed at 5, isPro copies proStatus, and ignoreIncognito is false while no
            ' policy or parental settings are in place.
            For Each flag As String() In {({"version", "5"}), ({"paused", "p"}), ({"statsEnabled", "se"}), ({"statsEnabledIncognito", "sei"}), ({"statsStrict", "ss"}), ({"blockEmbedded", "be"}),
                                          ({"blockCharity", "bc"}), ({"blockInactive", "bi"}), ({"forceAllowFile", "faf"}), ({"isPro", "free"}), ({"ignoreIncognito", "false"})}
                Assert.Equal(flag(1), CStr(message(flag(0))))
            Next
            Dim work As JToken = message("blockListInfo")("blocks")("Work")
            Assert.Equal({"example.com", "news.org"}, Strings(work("blockList")))
            Assert.Equal({"example.com/docs"}, Strings(work("exceptionList")))
            ' Only the title: app shows up in titleList, with its prefix removed.
            Assert.Equal({"Chat"}, Strings(work("titleList")))
            ' With break none there is no allowance, so no site is listed under it.
            Assert.Empty(work("allowanceUrlList"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsSettingsStoredInTheCtbForm()
        FreshDatabases()
        Dim json As String = JObject.Parse("{blocks:{Work:" & Block("'example.com'") & "}}").ToString(Formatting.None)
        ' The CTB13 form is that prefix, then each UTF-8 byte plus 13, wrapped at 256, as two
        ' upper-case hex digits; for example { is 0x7B and becomes 88.
        Dim stored As String = "CTB13" & String.Concat(Encoding.UTF8.GetBytes(json).Select(Function(b) ((b + 13) Mod 256).ToString("X2")))
        ' A plain INSERT is enough because the fresh database has no settings row yet.
        Execute("data-app", "INSERT INTO settings (key, value) VALUES ('settings', @0)", stored)
        Using host As New Host()
            Assert.Equal({"example.com"}, Strings(host.Entry("Work")("blockList")))
        End Using
    End Sub

    <Fact>
    Public Sub FillsOnlyEnabledBlocksMeantForThisUser()
        FreshDatabases()
        ' custom names the users a block applies to and allcustom the users it skips, so Mine and
        ' AllButOthers apply here while Others and AllButMe do not.
        SaveSettings("{blocks:{Off:" & Block("'a.com'", ",enabled:'false'") &
                     ",Mine:" & Block("'a.com'", ",users:'custom',customUsers:['" & User & "']") &
                     ",Others:" & Block("'a.com'", ",users:'custom',customUsers:['someone']") &
                     ",AllButMe:" & Block("'a.com'", ",users:'allcustom',customUsers:['" & User & "']") &
                     ",AllButOthers:" & Block("'a.com'", ",users:'allcustom',customUsers:['someone']") & "}}")
        Using host As New Host()
            Dim blocks As JToken = host.Blocks()
            For Each name As String In {"Off", "Others", "AllButMe"}
                ' A block that does not apply still has an entry, only with an empty list.
                Assert.Empty(blocks(name)("blockList"))
            Next
            For Each name As String In {"Mine", "AllButOthers"}
                Assert.Equal({"a.com"}, Strings(blocks(name)("blockList")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LeavesOutTheFrozenBlockKey()
        FreshDatabases()
        ' A key equal to the frozen name, or made of it and a comma, should be left out; one that
        ' continues with a space is kept.
        SaveSettings("{blocks:{'Frozen Turkey':" & Block("'a.com'") & ",'Frozen Turkey,2':" & Block("'a.com'") & ",'Frozen Turkey 3':" & Block("'a.com'") & "}}")
        Using host As New Host()
            Assert.Equal({"Frozen Turkey 3"}, host.Blocks().Select(Function(entry) CType(entry, JProperty).Name))
        End Using
    End Sub

    <Fact>
    Public Sub FillsAScheduledBlockOnlyInsideASlotOfToday()
        FreshDatabases()
        ' DayOfWeek as a number, with Sunday as 0; the slots below are written as day,hour,minute.
        Dim today As Integer = Now.DayOfWeek
        Dim slot As Func(Of String, String, String) = Function(start, [end]) ",type:'scheduled',schedule:[{startTime:'" & start & "',endTime:'" & [end] & "',break:'none'}]"
        ' An equal start and end on today mean the whole day; Tomorrow uses (today + 1) Mod 7, so
        ' Saturday 6 wraps to 0; Ended's 0:00 to 0:05 is already past because FreshDatabases waits
        ' until ten minutes after midnight.
        SaveSettings("{blocks:{AllDay:" & Block("'a.com'", slot(today & ",0,0", today & ",0,0")) &
                     ",Tomorrow:" & Block("'a.com'", slot((today + 1) Mod 7 & ",0,0", (today + 1) Mod 7 & ",0,0")) &
                     ",Ended:" & Block("'a.com'", slot(today & ",0,0", today & ",0,5")) & "}}")
        Using host As New Host()
            Dim blocks As JToken = host.Blocks()
            Assert.Equal({"a.com"}, Strings(blocks("AllDay")("blockList")))
            Assert.Empty(blocks("Tomorrow")("blockList"))
            Assert.Empty(blocks("Ended")("blockList"))
        End Using
    End Sub

    <Fact>
    Public Sub KeepsTheDefaultsUnderAnotherUserVersion()
        FreshDatabases()
        SaveSettings("{blocks:{Work:" & Block("'a.com'") & "},settings:{statsEnabled:'true'}}")
        ' A user_version of 3 should make the host ignore the stored settings and send its
        ' defaults: an empty statsEnabled and no blocks.
        Execute("data-app", "PRAGMA user_version = 3")
        Using host As New Host()
            Dim message As JObject = host.NextMessage()
            Assert.Equal("", CStr(message("statsEnabled")))
            Assert.Empty(message("blockListInfo")("blocks"))
        End Using
    End Sub

    <Fact>
    Public Sub SendsTheLockOfEachBlock()
        FreshDatabases()
        ' Three lock kinds: a block's own password, spassword drawing on the global password in
        ' settings, and randomText with its length.
        Dim blocks As String = "{Own:" & Block("'a.com'", ",lock:'password',password:'secret'") & ",Global:" & Block("'a.com'", ",lock:'spassword'") &
                               ",Text:" & Block("'a.com'", ",lock:'randomText',randomTextLength:'30'") & "}"
        SaveSettings("{blocks:" & blocks & ",settings:{password:'global'}}")
        Using host As New Host()
            Dim message As JToken = host.Blocks()
            ' Passwords are sent only as SHA256- followed by a hex digest, never in plain form.
            Assert.Equal("SHA007-0op92g102k2sp2a48qq20899nn082714drm3jmet7666opz1x68cl87gu694h98v", CStr(message("Own")("password")))
            Assert.Equal("SHA256-8001c27439650c5c5a6b4ed94163b5ddeb4476362c71380e613fa20dfffcef50", CStr(message("Global")("password")))
            Assert.Equal("spassword", CStr(message("Global")("lock")))
            Assert.Equal("30", CStr(message("Text")("randomTextLength")))
        End Using
        ' passwordStrict set to true, or to the list apps,newwebs, should turn the global-password
        ' lock into no-block-changes with no password.
        For Each strict As String In {"true", "apps,newwebs"}
            SaveSettings("{blocks:" & blocks & ",settings:{password:'global',passwordStrict:'" & strict & "'}}")
            Using host As New Host()
                Dim entry As JObject = host.Entry("Global")
                Assert.Equal("no-block-changes", CStr(entry("lock")))
                Assert.Equal("", CStr(entry("password")))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub SendsANewListWhenTheSettingsChange()
        ' Starts no later than second 45 of the minute, which gives the waits below more of the
        ' minute before it turns.
        FreshDatabases(45)
        SaveSettings("{blocks:{Work:" & Block("'a.com'") & "}}")
        Using host As New Host()
            ' The list sent at start, then the one that the timer's first tick sends.
            host.NextMessage()
            host.NextMessage()
            SaveSettings("{blocks:{Later:" & Block("'b.com'") & "}}")
            ' The timer must pick up the new settings within five seconds and send the Later
            ' block.
            Assert.NotNull(host.NextMessage(5)("blockListInfo")("blocks")("Later"))
        End Using
    End Sub
End Class
