''' <summary>
''' What the host takes from the machine around it: private-window policies and missing dlls.
''' </summary>
Public Class EnvironmentTests
    ''' <summary>
    ''' The same subkey path serves both hives, and each case deletes it again so that only one
    ''' policy is set at a time.
    ''' </summary>
    Private Const PolicyKey As String = "SOFTWARE\Policies\Microsoft\Edge"

    <DllImport("libc")>
    Private Shared Function getuid() As UInteger
    End Function

    ''' <summary>
    ''' Sets a policy value and closes the key, which writes it where the host reads it.
    ''' </summary>
    Private Shared Sub SetPolicy(hive As RegistryKey, name As String, value As Integer)
        Using key As RegistryKey = hive.CreateSubKey(PolicyKey)
            key.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>
    ''' Starts a new host for each reading and takes the ignoreIncognito flag from its first
    ''' message; disposing kills the host.
    ''' </summary>
    Private Shared Function IgnoreIncognito() As String
        Using host As New Host()
            Return CStr(host.NextMessage()("ignoreIncognito"))
        End Using
    End Function

    <Fact>
    Public Sub IgnoresPrivateWindowsWhenPolicyOrParentalControlsDisableThem()
        FreshDatabases()
        Dim parental As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Parental Controls\settings\settings.bin"
        ' Parental-control settings for this user, left open after ActivityReportingEnabled so
        ' that the two writes below differ only in that flag.
        Dim flags As String = "{ChildAccounts:{'S-1-22-1-" & getuid() & "':{IsManagedUser:true,Enabled:true,ActivityReportingEnabled:"
        Try
            SetPolicy(Registry.CurrentUser, "InPrivateModeAvailability", 1)
            Assert.Equal("true", IgnoreIncognito())
            Registry.CurrentUser.DeleteSubKeyTree(PolicyKey)
            ' The user key is deleted first, so this machine-wide value alone decides the next
            ' answer.
            SetPolicy(Registry.LocalMachine, "InPrivateEnabled", 0)
            Assert.Equal("true", IgnoreIncognito())
            Registry.LocalMachine.DeleteSubKeyTree(PolicyKey)
            File.WriteAllText(parental, flags & "false}}}")
            ' A managed child account without activity reporting should not make the host ignore
            ' private windows; with reporting on, it should.
            Assert.Equal("false", IgnoreIncognito())
            File.WriteAllText(parental, flags & "true}}}")
            Assert.Equal("true", IgnoreIncognito())
        Finally
            ' Passing False lets the cleanup pass when a case already deleted the key or never
            ' made it.
            Registry.CurrentUser.DeleteSubKeyTree(PolicyKey, False)
            Registry.LocalMachine.DeleteSubKeyTree(PolicyKey, False)
            File.Delete(parental)
        End Try
    End Sub

    <Fact>
    Public Sub FindsADllMissingBesideTheExeWhereTheResolverLooks()
        FreshDatabases()
        SaveSettings("{blocks:{Work:" & Block("'example.com'") & "}}")
        ' The trailing slash lets file names be appended by plain concatenation.
        Dim copy As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
        Directory.CreateDirectory(copy)
        Try
            For Each file As String In Directory.GetFiles(BuildFolder)
                IO.File.Copy(file, copy & Path.GetFileName(file))
            Next
            ' Moves the Json library from beside the exe into a subfolder chosen by the OS
            ' bitness; the blockList check below passes only if the host still loads the library
            ' from there.
            IO.File.Move(copy & "Newtonsoft.Json.dll", copy & "\" & If(Environment.Is64BitOperatingSystem, "x64", "x86") & "\Newtonsoft.Json.dll")
            Using host As New Host(copy & "CTMsgHostEdge.exe")
                Assert.Equal("example.com", CStr(host.Entry("Work")("blockList")(0)))
            End Using
        Finally
            Directory.Delete(copy, True)
        End Try
    End Sub

    <Fact>
    Public Sub ResolvesNoAssemblyThatTheExeDoesNotReference()
        Dim resolver As Reflection.MethodInfo = Reflection.Assembly.LoadFrom(BuildFolder & "CTMsgHostEdge.exe").GetType("CTMsgHostEdge.StartModule").GetMethod("MyResolveEventHandler", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' A culture-specific resources assembly of the exe itself must yield Nothing, so that
        ' request fails as it would without the handler.
        Assert.Null(resolver.Invoke(Nothing, {Nothing, New ResolveEventArgs("CTMsgHostEdge.resources, Version=1.0.0.0, Culture=de, PublicKeyToken=null")}))
    End Sub
End Class
