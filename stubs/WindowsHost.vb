' Stand-in for Windows itself: the host that starts RD1SETUP.exe under Mono.
' It presents Windows NT to the program's OS check, gives Mono's own OS value
' back when the program makes its next Windows call (IsUserAnAdmin, see win32.c),
' puts the Regsvr32.exe stand-in on the PATH, provides the hosts file the program
' edits when the machine has none, then runs RD1SETUP.exe's entry point.
Module WindowsHost
    Private Delegate Sub AdminCheckHook()
    <DllImport("shell32.dll")>
    Private Sub SetAdminCheckHook(ByVal hook As AdminCheckHook)
    End Sub

    Private monoOS As OperatingSystem
    Private ReadOnly hook As AdminCheckHook = AddressOf RestoreOS

    Private Sub SetOS(ByVal os As OperatingSystem)
        GetType(Environment).GetField("os", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, os)
    End Sub

    Private Sub RestoreOS()
        SetOS(monoOS)
    End Sub

    Sub Main(ByVal args As String())
        Dim hostDir As String = AppDomain.CurrentDomain.BaseDirectory
        Environment.SetEnvironmentVariable("PATH", hostDir & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Dim hostsPath As String = Environment.SystemDirectory & "/drivers/etc/hosts"
        If Not IO.File.Exists(hostsPath) Then
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(hostsPath))
            IO.File.WriteAllText(hostsPath, "127.0.0.1" & vbTab & "localhost" & vbCrLf)
        End If
        SetAdminCheckHook(hook)
        monoOS = Environment.OSVersion
        SetOS(New OperatingSystem(PlatformID.Win32NT, New Version(6, 1)))
        Reflection.Assembly.LoadFrom(IO.Path.Combine(hostDir, "RD1SETUP.exe")).EntryPoint.Invoke(Nothing, New Object() {args})
    End Sub
End Module
