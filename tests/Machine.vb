<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share with the machine: the hosts file, the install folder and the
' certificate stores are set aside before each test and put back after it; each test
' gets its own HOME (registry, Regsvr32 list, Firefox profile).
Public MustInherit Class Machine
    Implements IDisposable

    Public Shared ReadOnly HostDir As String = GetType(Machine).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().First(Function(a) a.Key = "HostDir").Value
    Public Const HostsFile As String = "/drivers/etc/hosts"
    Public Const InstallDir As String = "/opt/selnovio/RD1"
    Public Const StoreDir As String = "/etc/mono/certstore/certs/"
    Private Shared ReadOnly SetAside As String() = {HostsFile, HostsFile & ".bak", StoreDir & "Trust", StoreDir & "TrustedPublisher", InstallDir}
    Protected ReadOnly Home As String = Directory.CreateTempSubdirectory("rd1home").FullName

    Protected Sub New()
        For Each p In SetAside
            If File.Exists(p) Then File.Move(p, p & ".test-aside", True)
            If Directory.Exists(p) Then Directory.Move(p, p & ".test-aside")
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In SetAside
            If File.Exists(p) Then File.Delete(p)
            If Directory.Exists(p) Then Directory.Delete(p, True)
            If File.Exists(p & ".test-aside") Then File.Move(p & ".test-aside", p)
            If Directory.Exists(p & ".test-aside") Then Directory.Move(p & ".test-aside", p)
        Next
        Directory.Delete(Home, True)
    End Sub

    ' The sample definition file with some keys set (KEY=VALUE; KEY= leaves it empty), written to HOME.
    Protected Function DefinitionFile(ParamArray keys As String()) As String
        Dim lines = File.ReadAllLines(Path.Combine(HostDir, "RD1INIFILE", "RD1.ini")).ToList()
        For Each k In keys
            Dim name = k.Substring(0, k.IndexOf("="c) + 1)
            lines.RemoveAll(Function(l) l.StartsWith(name, StringComparison.OrdinalIgnoreCase))
            lines.Add(k)
        Next
        Dim ini = Path.Combine(Home, "RD1.ini")
        File.WriteAllLines(ini, lines)
        Return ini
    End Function

    ' Starts the program through the Windows stand-in host (or plainly, or as another user),
    ' dismisses each message box with Return and gives back standard output and the boxes' titles.
    Protected Function Run(Optional ByVal ini As String = Nothing, Optional ByVal plain As Boolean = False,
                           Optional ByVal asUser As String = Nothing) As (Output As String, Boxes As List(Of String))
        Dim exe = Path.Combine(HostDir, If(plain, "RD1SETUP.exe", "WindowsHost.exe"))
        Dim psi As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True, .WorkingDirectory = Home}
        If asUser IsNot Nothing Then
            psi.FileName = "setpriv"
            For Each a In {"--reuid=" & asUser, "--regid=" & asUser, "--clear-groups", "mono"}
                psi.ArgumentList.Add(a)
            Next
            Dim auth = Environment.GetEnvironmentVariable("XAUTHORITY")
            If auth IsNot Nothing Then ' the display's key, readable by that user
                psi.Environment("XAUTHORITY") = Path.Combine(Home, ".Xauthority")
                File.Copy(auth, psi.Environment("XAUTHORITY"))
                File.SetUnixFileMode(psi.Environment("XAUTHORITY"), CType(&H1A4, UnixFileMode))
            End If
            File.SetUnixFileMode(Home, CType(&H1FF, UnixFileMode))
            Directory.CreateDirectory(Path.GetDirectoryName(HostsFile))
            File.WriteAllText(HostsFile, "") ' the machine's own, which only root may write
        End If
        psi.ArgumentList.Add(exe)
        If ini IsNot Nothing Then psi.ArgumentList.Add(ini)
        psi.Environment("HOME") = Home
        psi.Environment("MONO_IOMAP") = "all"
        Dim boxes As New List(Of String)
        Dim seen As New HashSet(Of String)
        Using proc = Process.Start(psi)
            Dim output = proc.StandardOutput.ReadToEndAsync()
            Dim deadline = DateTime.Now.AddSeconds(60)
            While Not proc.WaitForExit(300)
                If DateTime.Now > deadline Then
                    proc.Kill(True)
                    Assert.Fail("the program did not end")
                End If
                ' A box that is still shown gets Return again: a key sent while it was still being set up is lost.
                For Each id In Xdotool("search", "--onlyvisible", "--name", "").Split(ChrW(10), StringSplitOptions.RemoveEmptyEntries)
                    Dim title = Xdotool("getwindowname", id).TrimEnd(ChrW(10))
                    If title <> "" AndAlso title <> "mono" AndAlso title <> "OK" Then
                        If seen.Add(id) Then boxes.Add(title)
                        Xdotool("windowfocus", "--sync", id, "key", "Return")
                    End If
                Next
            End While
            Return (output.Result, boxes)
        End Using
    End Function

    Private Shared Function Xdotool(ParamArray args As String()) As String
        Dim psi As New ProcessStartInfo("xdotool", args) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        Using proc = Process.Start(psi)
            Dim text = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return text
        End Using
    End Function

    Protected Shared Function StoreFiles(ByVal store As String) As String()
        Return If(Directory.Exists(StoreDir & store), Directory.GetFiles(StoreDir & store), Array.Empty(Of String)())
    End Function

    ' The value the program left in the registry (Mono keeps HKCU under HOME).
    Protected Function RegistryValue(ByVal key As String, ByVal name As String) As String
        Dim values = Path.Combine(Home, ".mono/registry/CurrentUser", key, "values.xml")
        If Not File.Exists(values) Then Return Nothing
        Return Xml.Linq.XElement.Load(values).Elements("value").FirstOrDefault(Function(v) v.Attribute("name").Value = name)?.Value
    End Function
End Class
