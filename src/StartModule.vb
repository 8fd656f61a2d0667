''' <summary>
''' Starts the program after attaching an assembly-resolve handler, which loads referenced DLLs the
''' runtime cannot find from a bitness-specific subfolder of the application directory. The handler
''' is attached before CTMsgHostChromeModule.Main runs, so loads triggered there can use it.
''' </summary>
Module StartModule

    Public Sub Main()

        'アセンブリ依存解決イベントハンドラの追加
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler

        'ここで処理を開始
        CTMsgHostChromeModule.Main()

    End Sub

    ''' <summary>
    ''' 依存環境の問題のため、dllファイルは動的に参照する
    ''' </summary>
    Private Function MyResolveEventHandler(ByVal sender As Object,
                                           ByVal args As ResolveEventArgs) _
                                           As System.Reflection.Assembly

        '読み込むアセンブリの検索
        'カレントのアセンブリに参照されているアセンブリから探す
        Dim execAsm As System.Reflection.Assembly =
            System.Reflection.Assembly.GetExecutingAssembly()
        ' Stays Nothing for an assembly that the exe does not reference, so the runtime goes on
        ' with its own search.
        Dim resolvedAsm As System.Reflection.Assembly = Nothing
        For Each asmName As System.Reflection.AssemblyName In execAsm.GetReferencedAssemblies()
            ' Only the simple name before the first comma is compared, so version, culture and key
            ' token are ignored.
            If asmName.FullName.Substring(0, asmName.FullName.IndexOf(",")) =
                args.Name.Substring(0, args.Name.IndexOf(",")) Then

                Dim SysType As String = "x86"
                ' The folder follows the operating system's bitness: 64-bit Windows gives x64,
                ' anything else x86.
                If Environment.Is64BitOperatingSystem = True Then
                    SysType = "x64"
                End If

                resolvedAsm = System.Reflection.Assembly.LoadFrom(AppDomain.CurrentDomain.BaseDirectory + "\" + SysType + "\" +
                                                                  args.Name.Substring(0, args.Name.IndexOf(",")) + ".dll")
            End If
        Next asmName

        Return resolvedAsm

    End Function

End Module
