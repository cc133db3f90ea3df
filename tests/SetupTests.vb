' Tests of RD1SETUP, each starting it through the Windows stand-in host.
Public Class SetupTests
    Inherits Machine

    ''' <summary>
    ''' Registry key paths relative to Mono's CurrentUser folder under HOME, the form RegistryValue
    ''' reads. The last part of ZoneMapKey is the server name that the hosts, shortcut and Firefox
    ''' tests also expect from the sample definition file.
    ''' </summary>
    Const ZoneMapKey As String = "software/microsoft/windows/currentversion/internet settings/zonemap/domains/rd1.example.test"
    Const ZonesKey As String = "software/microsoft/windows/currentversion/internet settings/zones/2"
    Const Ocx As String = InstallDir & "/rd1Control.ocx"

    <Fact>
    Sub On_another_platform_than_Windows_NT_shows_unsupported_OS_and_ends()
        ' plain:=True starts RD1SETUP.exe directly with mono, so the program sees Mono's own OS
        ' instead of the Win32NT 6.1 the host presents. The single box titled RD1SETUP and the
        ' missing install folder show that it stopped at its OS check.
        Assert.Equal({"RD1SETUP"}, Run(plain:=True).Boxes)
        Assert.False(Directory.Exists(InstallDir))
    End Sub

    <Fact>
    Sub Without_administrator_rights_shows_rights_error_and_ends()
        ' Run starts the program through setpriv as uid and gid 65534 with no groups. Before that
        ' it opens HOME to everyone and writes an empty hosts file, so the rights error is the
        ' only box expected. The title must match exactly, trailing space included.
        Assert.Equal({"権限エラー "}, Run(DefinitionFile(), asUser:="65534").Boxes)
        Assert.False(Directory.Exists(InstallDir))
    End Sub

    <Fact>
    Sub Without_argument_reads_RD1INIFILE_beside_the_program()
        ' Machine set the hosts file aside, so WindowsHost creates one with a localhost line. The
        ' program's server entry then ends the file, followed by CRLF and an extra LF.
        Assert.Empty(Run().Boxes)
        Assert.EndsWith("127.0.0.1" & vbTab & "rd1.example.test" & vbCrLf & vbLf, File.ReadAllText(HostsFile))
    End Sub

    <Fact>
    Sub Required_key_left_empty_shows_input_error_and_installs_nothing()
        ' DefinitionFile drops every line starting with "ServerName=" (case ignored) and appends
        ' the empty one. Stopping then leaves no install folder and no publisher certificate.
        Assert.Equal({"エラー"}, Run(DefinitionFile("ServerName=")).Boxes)
        Assert.False(Directory.Exists(InstallDir))
        Assert.Empty(StoreFiles("TrustedPublisher"))
    End Sub

    <Fact>
    Sub Certificates_go_to_the_machine_stores_and_DerData_to_Root()
        Dim testCert = File.ReadAllBytes("RD1Test.cer")
        Assert.Empty(Run(DefinitionFile()).Boxes)
        Dim publisher = StoreFiles("TrustedPublisher")
        ' After one run with the sample file, TrustedPublisher holds two certificates, one
        ' byte-equal to RD1Test.cer. Trust holds one, and no .cer file stays in the install
        ' folder.
        Assert.Equal(2, publisher.Length)
        Assert.Contains(publisher, Function(f) File.ReadAllBytes(f).SequenceEqual(testCert))
        Assert.Single(StoreFiles("Trust"))
        Assert.Empty(Directory.GetFiles(InstallDir, "*.cer"))

        ' Substring(9) drops "CertData=", so the sample's encrypted value is reused as DerData.
        ' The stores are not reset between the two runs, so Trust's count of 2 includes the file
        ' from the first run.
        Dim certData = File.ReadAllLines(DefinitionFile()).First(Function(l) l.StartsWith("CertData=")).Substring(9)
        Assert.Empty(Run(DefinitionFile("DerData=" & certData)).Boxes)
        Assert.Equal(2, StoreFiles("Trust").Length)
        Assert.Contains(StoreFiles("Trust"), Function(f) File.ReadAllBytes(f).SequenceEqual(testCert))
        Assert.Empty(Directory.GetFiles(InstallDir, "*.cer"))
    End Sub

    <Fact>
    Sub CertData_that_does_not_decrypt_shows_error_and_ends()
        ' New Byte(31) {} is 32 bytes, and their Base64 text is not decryptable certificate data.
        Assert.Equal({"エラー"}, Run(DefinitionFile("CertData=" & Convert.ToBase64String(New Byte(31) {}))).Boxes)
        Assert.Empty(StoreFiles("TrustedPublisher"))
        Assert.False(Directory.Exists(InstallDir))
    End Sub

    <Fact>
    Sub Server_is_trusted_and_zone_flag_0x4_follows_SSL()
        Dim zones = Path.Combine(Home, ".mono/registry/CurrentUser", ZonesKey)
        Directory.CreateDirectory(zones)
        ' Zone 2's Flags is seeded as 67 in Mono's values.xml format. SSL=true sets bit 0x4,
        ' giving 67 Or 4 = 71. SSL=False clears it again, giving 71 And Not 4 = 67.
        File.WriteAllText(Path.Combine(zones, "values.xml"), "<values><value name=""Flags"" type=""int"">67</value></values>")
        Run(DefinitionFile("SSL=true"))
        Assert.Equal("2", RegistryValue(ZoneMapKey, "*"))
        Assert.Equal("71", RegistryValue(ZonesKey, "Flags"))
        Run(DefinitionFile("SSL=False"))
        Assert.Equal("67", RegistryValue(ZonesKey, "Flags"))
    End Sub

    <Fact>
    Sub Hosts_lines_naming_the_server_are_commented_out_and_the_server_appended()
        ' One live line and one already commented line name the server. Only the live line gains a
        ' #. A blank line and the tab-separated server entry are appended, and the untouched
        ' original goes to hosts.bak.
        Dim before = "127.0.0.1 localhost" & vbCrLf & "127.0.0.2 rd1.example.test" & vbCrLf & "#127.0.0.3 rd1.example.test" & vbCrLf
        Directory.CreateDirectory(Path.GetDirectoryName(HostsFile))
        File.WriteAllText(HostsFile, before)
        Run(DefinitionFile())
        Assert.Equal("127.0.0.1 localhost" & vbCrLf & "#127.0.0.2 rd1.example.test" & vbCrLf & "#127.0.0.3 rd1.example.test" & vbCrLf &
                     vbCrLf & "127.0.0.1" & vbTab & "rd1.example.test" & vbCrLf & vbLf, File.ReadAllText(HostsFile))
        Assert.Equal(before, File.ReadAllText(HostsFile & ".bak"))
    End Sub

    <Fact>
    Sub ActiveX_module_is_copied_and_registered_only_when_asked()
        Run(DefinitionFile("ActiveX=False"))
        Assert.False(File.Exists(Ocx))
        Assert.False(File.Exists(Path.Combine(Home, ".regsvr32")))
        Assert.Empty(Run(DefinitionFile("ActiveX=true")).Boxes)
        Assert.True(File.Exists(Ocx))
        Assert.Equal({Ocx}, File.ReadAllLines(Path.Combine(Home, ".regsvr32")))
    End Sub

    <Fact>
    Sub Icon_is_copied_and_the_shortcut_opens_the_server()
        Run(DefinitionFile("SSL=True", "ServerPort=8443", "ICON=RD1 Web", "PublicId=user1", "PublicPassword=pw1"))
        Assert.True(File.Exists(InstallDir & "/RD1.ico"))
        ' Shortcut.Save writes Key=Value lines, so each assertion matches a whole line. The ICON
        ' value names the .lnk, and Arguments is built from https, ServerPort and the public
        ' credentials.
        Dim lnk = File.ReadAllLines(InstallDir & "/RD1 Web.lnk")
        Assert.Contains("TargetPath=C:\Program Files\Internet Explorer\iexplore.exe", lnk)
        Assert.Contains("Arguments=""https://rd1.example.test:8443/webapp/rd1/jsp/business/authorize/cmoag1000.jsp? &PublicId=user1&PublicPassword=pw1""", lnk)

        ' Machine restores the install folder only on Dispose, so it is cleared here. The second
        ' run then shows that ICON= still copies the icon but makes no shortcut.
        Directory.Delete(InstallDir, True)
        Run(DefinitionFile("ICON="))
        Assert.True(File.Exists(InstallDir & "/RD1.ico"))
        Assert.Empty(Directory.GetFiles(InstallDir, "*.lnk"))
    End Sub

    <Fact>
    Sub Firefox_shortcut_and_the_server_in_the_profile_IE_Tab_filter_list()
        Dim firefox = Directory.CreateDirectory(Path.Combine(Home, "Mozilla Firefox")).FullName
        Dim prefs = Path.Combine(Directory.CreateDirectory(Path.Combine(Home, ".config/Mozilla/Firefox/Profiles/t.default")).FullName, "prefs.js")
        ' profiles.ini points Profile0 at a path relative to its own folder. prefs.js gets an
        ' unrelated pref that must survive.
        File.WriteAllText(Path.Combine(Home, ".config/Mozilla/Firefox/profiles.ini"),
                          "[General]" & vbLf & "StartWithLastProfile=1" & vbLf & "[Profile0]" & vbLf & "Path=Profiles/t.default" & vbLf)
        File.WriteAllText(prefs, "user_pref(""browser.startup.page"", 1);" & vbLf)
        Assert.Empty(Run(DefinitionFile("useFireFox=yes", "FireFox=" & firefox, "SSL=True")).Boxes)
        Assert.Equal({"user_pref(""browser.startup.page"", 1);",
                      "user_pref(""extensions.ietab.filterlist"","" /^file:\\/\\/\\/.*\\.(mht|mhtml)$/ http://*update.microsoft.com/* https://rd1.example.test:8080/*"");"},
                     File.ReadAllLines(prefs))
        Assert.Contains("TargetPath=" & firefox & "\Firefox.exe", File.ReadAllLines(InstallDir & "/RD1.lnk"))

        File.WriteAllText(prefs, "user_pref(""extensions.ietab.filterlist"", ""http://a.test/*"");" & vbLf)
        Run(DefinitionFile("useFireFox=YES", "FireFox=" & firefox))
        ' An existing filter list keeps its entries and gains the server after a space. The scheme
        ' is http because SSL is not overridden in this run.
        Assert.Equal({"user_pref(""extensions.ietab.filterlist"", ""http://a.test/* http://rd1.example.test:8080/*"");"}, File.ReadAllLines(prefs))
    End Sub

    <Fact>
    Sub Firefox_folder_that_does_not_exist_shows_error_and_ends()
        Assert.Equal({"エラー"}, Run(DefinitionFile("useFireFox=YES", "FireFox=" & Path.Combine(Home, "none"))).Boxes)
        Assert.False(Directory.Exists(InstallDir))
    End Sub

    <Fact>
    Sub Trace_prints_timestamped_steps_only_when_asked()
        Dim output = Run(DefinitionFile("Trace=yes")).Output
        ' Each step is prefixed with a yyyy-MM-dd HH:mm:ss.fff timestamp. Trace=No leaves standard
        ' output empty.
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3} Convert The VBA root certificate\.", output)
        Assert.Contains(" Catalogued OCX file.", output)
        Assert.Equal("", Run(DefinitionFile("Trace=No")).Output)
    End Sub
End Class
