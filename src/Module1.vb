Imports Microsoft.Win32
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

''' <summary>
''' Main reads settings from an INI file into the module fields below, and every later step
''' (certificate import, registry, hosts file, control registration, shortcut) reads those fields.
''' strIniFile must therefore be set before the first getIni call, and the helpers must run after
''' the settings are loaded.
''' </summary>
Module Module1
    ''' <summary>
    ''' Base64 text that Main turns into the bytes of RD1RootVBA.cer, which is then added to the
    ''' LocalMachine Root store.
    ''' </summary>
    Private Const strVBARootCert As String = "LS0tLS1CRUdJTiBDRVJUSUZJQ0FURS0tLS0tCk1JSUMxRENDQWoyZ0F3SUJBZ0lKQVBOQStYeEFSbmt4TUEwR0NTcUdTSWIzRFFFQkJRVUFNSUdCTVFzd0NRWUQKVlFRR0V3SnFjREVSTUE4R0ExVUVDQXdJUzJGdVlXZGhkMkV4SGpBY0JnTlZCQW9NRlU1bGVIUWdSR1YyWld4dgpjRzFsYm5RZ1RIUmtMakVNTUFvR0ExVUVDd3dEVWtReE1Rd3dDZ1lEVlFRRERBTlNSREV4SXpBaEJna3Foa2lHCjl3MEJDUUVXRkZOVlVGQlBVbFJBYm1WNGRDMWtMbU52TG1wd01DQVhEVEV6TURReE9EQXpNVGt5TkZvWUR6SXcKTmpNd05EQTJNRE14T1RJMFdqQ0JnVEVMTUFrR0ExVUVCaE1DYW5BeEVUQVBCZ05WQkFnTUNFdGhibUZuWVhkaApNUjR3SEFZRFZRUUtEQlZPWlhoMElFUmxkbVZzYjNCdFpXNTBJRXgwWkM0eEREQUtCZ05WQkFzTUExSkVNVEVNCk1Bb0dBMVVFQXd3RFVrUXhNU013SVFZSktvWklodmNOQVFrQkZoUlRWVkJRVDFKVVFHNWxlSFF0WkM1amJ5NXEKY0RDQm56QU5CZ2txaGtpRzl3MEJBUUVGQUFPQmpRQXdnWWtDZ1lFQTByRXJXdklFNEdVS2VQSVQ1YzU1WENFZQpqcUdHMDdrYWdGNnE3cEhvbVQwSVk5VDBmWVljYWFuNHh2UmZSU0ZKa3FNSmYrUGZManlPVmNQeTBvU1dVaGEzCnoybHJjN1VmS3o5aGRYekpkTVZwcDlHaFdGYVl2MmlhZTNpN0M5QUdFb2VWVTlXck4zU0kzc1hJRXJObUd6cEMKUFB0YXJ4VzB5MTJPVnJjWm1UOENBd0VBQWFOUU1FNHdIUVlEVlIwT0JCWUVGR1gxYllIdU9tWm14TUFoUWgxcgpOaGNjeHFwSU1COEdBMVVkSXdRWU1CYUFGR1gxYllIdU9tWm14TUFoUWgxck5oY2N4cXBJTUF3R0ExVWRFd1FGCk1BTUJBZjh3RFFZSktvWklodmNOQVFFRkJRQURnWUVBaUUvQ3N0NU5QdWFMZFc3eURHSUJUYkU2QXh5KzljUHAKQ0NtcnNJSXQrMmdvS25TdWtnYWNVT3ZYTXlzMDdpZXM5bS9XT28xcGJpNWNIQ295RVk5d1krajZhNmxrOWhDWAp1QUtGK0t4NzdXd0MrRm9NSUtBT1BleGpscjlZQTVCRU9wU2JuckJURGwrbHltMnVNRlR1ajA0QTJEbjFBL2lQCndaQXlTK3VRaXBJPQotLS0tLUVORCBDRVJUSUZJQ0FURS0tLS0tCg=="
    ''' <summary>
    ''' Base64 text that Main turns into the bytes of RD1VBA.cer, which is then added to the
    ''' LocalMachine TrustedPublisher store.
    ''' </summary>
    Private Const strVBARD1Cert As String = "LS0tLS1CRUdJTiBDRVJUSUZJQ0FURS0tLS0tCk1JSURGekNDQW9DZ0F3SUJBZ0lKQVBOQStYeEFSbmswTUEwR0NTcUdTSWIzRFFFQkJRVUFNSUdCTVFzd0NRWUQKVlFRR0V3SnFjREVSTUE4R0ExVUVDQXdJUzJGdVlXZGhkMkV4SGpBY0JnTlZCQW9NRlU1bGVIUWdSR1YyWld4dgpjRzFsYm5RZ1RIUmtMakVNTUFvR0ExVUVDd3dEVWtReE1Rd3dDZ1lEVlFRRERBTlNSREV4SXpBaEJna3Foa2lHCjl3MEJDUUVXRkZOVlVGQlBVbFJBYm1WNGRDMWtMbU52TG1wd01DQVhEVEV6TURReE9EQTFNekkxTWxvWUR6SXcKTmpNd05EQTJNRFV6TWpVeVdqQ0JtVEVMTUFrR0ExVUVCaE1DYW5BeEVUQVBCZ05WQkFnTUNFdGhibUZuWVhkaApNUkV3RHdZRFZRUUhEQWhaYjJ0dmFHRnRZVEVlTUJ3R0ExVUVDZ3dWVG1WNGRDQkVaWFpsYkc5d2JXVnVkQ0JNCmRHUXVNUXd3Q2dZRFZRUUxEQU5TUkRFeEVUQVBCZ05WQkFNTUNGSkVNUzFpWVhObE1TTXdJUVlKS29aSWh2Y04KQVFrQkZoUlRWVkJRVDFKVVFHNWxlSFF0WkM1amJ5NXFjRENCbnpBTkJna3Foa2lHOXcwQkFRRUZBQU9CalFBdwpnWWtDZ1lFQXpRODVqWGpOd2t5eDN3MnpnV29WbjArTW94dHdlcEUzb3dON3l4ZzRTYkJPRUdGdlVzdHpzUVFKCkRCaWVESWpiTWp0SFFoeldhd1A3bXVtcHVrbmdjaGxVMHRKRzROTlpsdjJUU0tOaEVkUHhTQlYyUTZCM09ORlIKbXhmUGJlQnNpYjcyTTM0VGhOTCs1NGtnczBzbkdWU0lISE5TLzBDN0FWQXliN3ZoRzlrQ0F3RUFBYU43TUhrdwpDUVlEVlIwVEJBSXdBREFzQmdsZ2hrZ0JodmhDQVEwRUh4WWRUM0JsYmxOVFRDQkhaVzVsY21GMFpXUWdRMlZ5CmRHbG1hV05oZEdVd0hRWURWUjBPQkJZRUZFUUlId3RyeUNDTXpQcXF5bFJWeHN3bExubHVNQjhHQTFVZEl3UVkKTUJhQUZHWDFiWUh1T21abXhNQWhRaDFyTmhjY3hxcElNQTBHQ1NxR1NJYjNEUUVCQlFVQUE0R0JBTTVSNHpkegpxb2V3UDR3NmFkTWlmWFlXd0V2OE9QQ1dORHBBbWtwSG5oNTh2cTJvc0FLZHhNV1F2N0tWR1RBNjc3V1FTQ0pTClpNcFhZRFZCbCtOUklraVN5QjUwUFR3eEMwbHg5S3FqZFd4SENXdUtrRTE5aFEzUllLc2hqb1FvcXlxaEozVjUKMGNVdGl6Mk5pbWJwRmpveUR6elZxWUJDOXdjQ3d0QlN2bFhyCi0tLS0tRU5EIENFUlRJRklDQVRFLS0tLS0K"
    ''' <summary>
    ''' This path is relative to Application.StartupPath and is used only when no command-line
    ''' argument names the INI file. The same RD1INIFILE folder also supplies the control and icon
    ''' files copied later.
    ''' </summary>
    Private Const iniFileName As String = "\RD1INIFILE\RD1.ini"
    ''' <summary>
    ''' These are the ANSI entry points of the Win32 profile API, so strings passed through them are
    ''' converted to the system code page.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Public Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" Alias "GetPrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefValue As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public Declare Function GetProfileInt Lib "kernel32.dll" Alias "GetProfileIntA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal nDefault As Integer) As Integer
    Public Declare Function GetPrivateProfileInt Lib "kernel32.dll" Alias "GetPrivateProfileIntA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Main checks this before anything writes to the machine certificate stores, Program Files or
    ''' the hosts file, because all of those need an elevated process.
    ''' </summary>
    Public Declare Function IsUserAnAdmin Lib "shell32.dll" () As Boolean
    ''' <summary>
    ''' getIni reads every key below from this one section of the INI file.
    ''' </summary>
    Private Const SectName As String = "Rd1Setup"
    Private Const keyServerName As String = "ServerName"
    Private Const keyServerPort As String = "ServerPort"
    Private Const keyServerAddr As String = "ServerAddr"
    Private Const keyActiveX As String = "ActiveX"
    Private Const keyPublicId As String = "PublicId"
    Private Const keyPublicPwd As String = "PublicPassword"
    Private Const keySsl As String = "SSL"
    Private Const keyCertOrgName As String = "CertFileOrg"
    Private Const keyCertSize As String = "CertFileSize"
    Private Const keyCertData As String = "CertData"
    Private Const keyDerOrgName As String = "DerFileOrg"
    Private Const keyDerSize As String = "DerFileSize"
    Private Const keyDerData As String = "DerData"
    Private Const keyTrace As String = "Trace"
    ''' <summary>
    ''' The UTF-8 bytes of this text form the salt for the key derivation in
    ''' GenerateKeyFromPassword. Changing it, or cntPassword, makes existing CertData and DerData
    ''' values undecryptable.
    ''' </summary>
    Private Const cntSaltKey As String = "<SALT_KEY>"
    Private Const cntPassword As String = "<PASSWORD>"
    ''' <summary>
    ''' getIni reads from this full path, so it must be assigned before the first getIni call in
    ''' Main.
    ''' </summary>
    Private strIniFile As String = ""
    ''' <summary>
    ''' Main loads these values from the INI file and later rewrites strActiveX, strSsl and strTrace
    ''' in proper case. EditConfig, EditHostsFile and Trace read these fields directly rather than
    ''' taking parameters.
    ''' </summary>
    Private strServerName As String = ""
    Private strServerPort As String = ""
    Private strServerAddr As String = ""
    Private strActiveX As String = ""
    Private strPublicId As String = ""
    Private strPublicPwd As String = ""
    Private strSsl As String = ""
    Private strCertOrgName As String = ""
    Private strCertData As String = ""
    Private strDerOrgName As String = ""
    Private strDerData As String = ""
    Private strTrace As String = ""
    ''' <summary>
    ''' Fixed folder under Program Files. Certificate files are written here briefly, and the
    ''' control, icon and shortcut are placed here.
    ''' </summary>
    Private strInstallFolder As String = ""
    ''' <summary>
    ''' Setup runs in a fixed order: check platform and rights, load and check settings, decode
    ''' certificates, import them, trust the server, edit the hosts file, register the control,
    ''' create the shortcut. Each failure shows a message and calls End, which stops the process at
    ''' once. Steps already completed, such as certificates already added, stay in place.
    ''' </summary>
    Sub Main(ByVal args As String())
        ' Desktop\..\.. points two levels above the user's desktop, the folder that holds the user
        ' profiles. For C:\Users\name\Desktop this gives C:\Users once FileInfo normalises the
        ' path.
        Dim strOutFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\..\.."
        Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(strOutFolder)
        Dim strCommonDesktop As String = fi.FullName
        Dim osInfo As System.OperatingSystem = System.Environment.OSVersion
        ' Only NT-family platforms pass. Major version 5 gets the localized All Users desktop
        ' path, and every later version gets Public\Desktop whatever its minor version.
        Select Case osInfo.Platform
            Case PlatformID.Win32NT
                Select Case osInfo.Version.Major
                    Case 5
                        strCommonDesktop = strCommonDesktop + "\All Users\デスクトップ"
                    Case Else
                        Select Case osInfo.Version.Minor
                            Case 0
                                strCommonDesktop = strCommonDesktop + "\Public\Desktop"
                            Case Else
                                strCommonDesktop = strCommonDesktop + "\Public\Desktop"
                        End Select
                End Select
            Case Else
                ' Any non-NT platform ends the program here, before any setting is read.
                MsgBox("サポート外OS")
                End
        End Select
        ' This check comes before the INI file is read, so a run without elevation changes
        ' nothing.
        If Not IsUserAnAdmin() Then
            MessageBox.Show("管理者権限で実行してください", _
                "権限エラー ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End
        End If

        ' A first argument overrides the default INI location; any further arguments are ignored.
        If args.Length > 0 Then
            strIniFile = args(0)
        Else
            strIniFile = Application.StartupPath & iniFileName
        End If

        ' iniファイル読み込み
        strServerName = getIni(keyServerName)
        strServerPort = getIni(keyServerPort)
        strServerAddr = getIni(keyServerAddr)
        strActiveX = getIni(keyActiveX)
        strPublicId = getIni(keyPublicId)
        strPublicPwd = getIni(keyPublicPwd)
        strSsl = getIni(keySsl)
        strCertOrgName = getIni(keyCertOrgName)
        strCertData = getIni(keyCertData)
        strDerOrgName = getIni(keyDerOrgName)
        strDerData = getIni(keyDerData)
        strTrace = getIni(keyTrace)

        ' パラメータ入力チェック
        Dim lngRet As Long = 0
        ' Each missing required value adds its own bit: ServerName 1, ServerPort 2, ServerAddr 4,
        ' ActiveX 8, PublicId 16, PublicPassword 32, SSL 64, CertFileOrg 128, CertData 512. The
        ' reported code therefore identifies every absent key. DerFileOrg, DerData and Trace are
        ' optional.
        If strServerName = "" Then
            lngRet = lngRet + 1
        End If
        If strServerPort = "" Then
            lngRet = lngRet + 2
        End If
        If strServerAddr = "" Then
            lngRet = lngRet + 4
        End If
        If strActiveX = "" Then
            lngRet = lngRet + 8
        End If
        If strPublicId = "" Then
            lngRet = lngRet + 16
        End If
        If strPublicPwd = "" Then
            lngRet = lngRet + 32
        End If
        If strSsl = "" Then
            lngRet = lngRet + 64
        End If
        If strCertOrgName = "" Then
            lngRet = lngRet + 128
        End If
        If strCertData = "" Then
            lngRet = lngRet + 512
        End If
        If Not lngRet = 0 Then
            ' Or-ing with Long.MinValue sets the top bit, so Hex always gives 16 digits. For
            ' example, missing ServerPort and PublicPassword give 2 + 32 = 34, shown as
            ' 0x8000000000000022.
            MessageBox.Show("定義ファイル入力エラー　(0x" & Hex(lngRet Or Long.MinValue) & ")", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If

        Dim strFireFoxFolder As String = ""
        Dim strUseFireFox As String = ""

        ' This branch runs only when useFireFox is yes in any letter case. An empty FireFox key
        ' falls back to the fixed default folder.
        strUseFireFox = getIni("useFireFox")
        If UCase(strUseFireFox) = "YES" Then
            strFireFoxFolder = getIni("FireFox")
            If strFireFoxFolder = "" Then
                strFireFoxFolder = "C:\Program Files\Mozilla Firefox"
            End If
            ' A missing folder ends the program before EditConfig changes any profile.
            If Not System.IO.Directory.Exists(strFireFoxFolder) Then
                Dim strErrMsg As String = _
                    "FireFoxがインストールされていないか指定パスが違います。"
                MessageBox.Show(strErrMsg, _
                    "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If
            ' EditConfig reads strSsl, strServerName and strServerPort, so it must stay after the
            ' INI values are loaded. It compares strSsl through UCase, so it does not depend on
            ' the proper-case conversion just below.
            EditConfig()
        End If
        ' Proper case turns true or TRUE into True, and yes into Yes. The exact comparisons
        ' against True (ActiveX) and Yes (Trace) below rely on this.
        strActiveX = StrConv(strActiveX, VbStrConv.ProperCase)
        strSsl = StrConv(strSsl, VbStrConv.ProperCase)
        strTrace = StrConv(strTrace, VbStrConv.ProperCase)
        strInstallFolder = My.Computer.FileSystem.SpecialDirectories.ProgramFiles & _
            "\selnovio\RD1"

        ' All three certificate byte arrays are prepared before anything is written. A bad
        ' embedded text or an undecryptable CertData therefore stops the program before the
        ' install folder or any store is touched.
        Dim bytVBARootCert As Byte() = New Byte() {}
        Try
            Trace("Convert The VBA root certificate.")
            bytVBARootCert = Convert.FromBase64String(strVBARootCert)
            Trace("Converted The VBA root certificate")
        Catch ex As Exception
            Trace("Detected an Exception in the conversion process")
            Dim errMsg As String = _
                "RD1提供物ではありません。(1)" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
        Dim bytVBARD1Cert As Byte() = New Byte() {}
        Try
            Trace("Convert The Trusted authority certificate.")
            bytVBARD1Cert = Convert.FromBase64String(strVBARD1Cert)
            Trace("Converted The Trusted authority certificate.")
        Catch ex As Exception
            Trace("Detected an Exception in the conversion process")
            Dim errMsg As String = _
                "RD1提供物ではありません。(2)" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
        Dim bytVBACert As Byte() = New Byte() {}
        Try
            Trace("Convert The VBA certificate.")
            ' CertData is Base64 of AES-encrypted bytes. DecryptString throws on bad Base64 or a
            ' key mismatch, and that ends the program here.
            bytVBACert = DecryptString(strCertData)
            Trace("Converted The VBA certificate.")
        Catch ex As Exception
            Trace("Detected an Exception in the conversion process")
            Dim errMsg As String = _
                "EXCELマクロ証明書取込みができませんでした。(1)" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        Try
            Trace("Make The Install folder.")
            ' CreateDirectory also creates missing parent folders and does nothing if the folder
            ' already exists.
            System.IO.Directory.CreateDirectory(strInstallFolder)
            Trace("Made The Install folder.")
        Catch ex As Exception
            Trace("Detected an Exception in making folder process")
            Dim errMsg As String = _
                "出力先フォルダが作成できませんでした。"
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        ' Each certificate goes through the same cycle: write the bytes to a file in the install
        ' folder, load an X509Certificate2 from that file, add it to a LocalMachine store, then
        ' delete the file.
        Dim strCertFile As String = strInstallFolder & "\" & "RD1RootVBA.cer"
        Try
            Trace("Make VBA root certificate.")
            ' FileMode.Create overwrites a file of the same name left from an earlier run.
            Dim fsCert As New IO.FileStream( _
                strCertFile, IO.FileMode.Create, IO.FileAccess.Write)
            fsCert.Write(bytVBARootCert, 0, bytVBARootCert.Length)
            fsCert.Close()
            fsCert.Dispose()
            Trace("Made VBA root certificate.")
        Catch ex As Exception
            Trace("Detected an Exception in making VBA root certificate process")
            Dim errMsg As String = _
                "RD1提供物ではありません。(3)" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
        Try
            Trace("Install VBA root certificate.")
            Dim errFinc As String = " (Ph1)"
            Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(strCertFile)
            errFinc = " (Ph2)"
            Dim store As New System.Security.Cryptography.X509Certificates.X509Store( _
                System.Security.Cryptography.X509Certificates.StoreName.Root, _
                System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
            ' Add needs ReadWrite, and opening a LocalMachine store for writing needs the
            ' administrator rights checked at the start.
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)
            errFinc = " (Ph3)"
            store.Add(cert)
            errFinc = " (Ph4)"
            store.Close()
            store = Nothing
            cert = Nothing
            Trace("Installed VBA root certificate.")
        Catch ex As Exception
            Trace("Detected an Exception in install VBA root certificate process")
            Dim errMsg As String = _
                "RD1提供物ではありません。(4)" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
        Try
            ' The file only carries the certificate into X509Certificate2; once the certificate is
            ' in the store, the file is removed.
            My.Computer.FileSystem.DeleteFile(strCertFile)
        Catch ex As Exception
            Dim errMsg As String = _
                "RD1提供物ではありません。(5)" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
        ' The second embedded certificate goes to TrustedPublisher rather than Root.
        strCertFile = strInstallFolder & "\" & "RD1VBA.cer"
        Try
            Dim fsCert As New IO.FileStream( _
                strCertFile, IO.FileMode.Create, IO.FileAccess.Write)
            fsCert.Write(bytVBARD1Cert, 0, bytVBARD1Cert.Length)
            fsCert.Close()
            fsCert.Dispose()
        Catch ex As Exception
            Dim errMsg As String = _
                "RD1提供物ではありません。(6)" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        Try
            Dim errFinc As String = " (Ph1)"
            Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(strCertFile)
            errFinc = " (Ph2)"
            Dim store As New System.Security.Cryptography.X509Certificates.X509Store( _
                System.Security.Cryptography.X509Certificates.StoreName.TrustedPublisher, _
                System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
            errFinc = " (Ph3)"
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)
            errFinc = " (Ph4)"
            store.Add(cert)
            errFinc = " (Ph5)"
            store.Close()
            store = Nothing
            cert = Nothing
        Catch ex As Exception
            Dim errMsg As String = _
                "RD1提供物ではありません。(7)" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
        Try
            My.Computer.FileSystem.DeleteFile(strCertFile)
        Catch ex As Exception
            Dim errMsg As String = _
                "RD1提供物ではありません。(8)" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        ' The file name is the last backslash-separated part of CertFileOrg: C:\certs\macro.cer
        ' splits into three parts and gives macro.cer, and a value without a backslash is used
        ' whole. CertFileOrg was checked non-empty above, so the array has at least one element.
        Dim strSpCertFile() = Split(strCertOrgName, "\")
        Dim intSpCertFileC As Long = strSpCertFile.Length
        strCertFile = strInstallFolder & "\" & strSpCertFile(intSpCertFileC - 1)
        Try
            Dim fsCert As New IO.FileStream( _
                strCertFile, IO.FileMode.Create, IO.FileAccess.Write)
            fsCert.Write(bytVBACert, 0, bytVBACert.Length)
            fsCert.Close()
            fsCert.Dispose()
        Catch ex As Exception
            Dim errMsg As String = _
                "EXCELマクロ証明書が作成できませんでした。" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        Try
            Dim errFinc As String = " (Ph1)"
            ' The decrypted CertData certificate is added to TrustedPublisher, like RD1VBA.cer.
            Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(strCertFile)
            errFinc = " (Ph2)"
            Dim store As New System.Security.Cryptography.X509Certificates.X509Store( _
                System.Security.Cryptography.X509Certificates.StoreName.TrustedPublisher, _
                System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
            errFinc = " (Ph3)"
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)
            errFinc = " (Ph4)"
            store.Add(cert)
            errFinc = " (Ph5)"
            store.Close()
            store = Nothing
            cert = Nothing
        Catch ex As Exception
            Dim errMsg As String = _
                "EXCELマクロ証明書が登録できませんでした。" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
        Try
            My.Computer.FileSystem.DeleteFile(strCertFile)
        Catch ex As Exception
            Dim errMsg As String = _
                "EXCELマクロ証明書登録中にエラーが発生しました。" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        ' The SSL certificate step runs only when DerData is present. Its file name is taken from
        ' CertFileOrg in the same way as above.
        If strDerData <> "" Then
            Dim bytSslCert As Byte() = New Byte() {}
            Try
                bytSslCert = DecryptString(strDerData)
            Catch ex As Exception
                Dim errMsg As String = _
                    "SSL証明書取込みができませんでした。(2)" & vbCrLf & ex.Message
                MessageBox.Show(errMsg, _
                    "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try

            strSpCertFile = Split(strCertOrgName, "\")
            intSpCertFileC = strSpCertFile.Length
            Dim strSslCertFile As String = strInstallFolder & "\" & strSpCertFile(intSpCertFileC - 1)

            Try
                Dim fsCert As New IO.FileStream(strSslCertFile, IO.FileMode.Create, IO.FileAccess.Write)
                fsCert.Write(bytSslCert, 0, bytSslCert.Length)
                fsCert.Close()
                fsCert.Dispose()
            Catch ex As Exception
                Dim errMsg As String = "SSL証明書が作成できませんでした。" & vbCrLf & ex.Message
                MessageBox.Show(errMsg, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try

            Try
                Dim errFinc As String = " (Ph1)"
                Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(strSslCertFile)
                errFinc = " (Ph2)"
                Dim store As New System.Security.Cryptography.X509Certificates.X509Store( _
                    System.Security.Cryptography.X509Certificates.StoreName.TrustedPublisher, _
                System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
                errFinc = " (Ph3)"
                ' The store variable is reassigned before Open, so the certificate from DerData
                ' ends up in the Root store.
                store = New System.Security.Cryptography.X509Certificates.X509Store( _
                    System.Security.Cryptography.X509Certificates.StoreName.Root, _
                    System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
                store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)
                errFinc = " (Ph4)"
                store.Add(cert)
                errFinc = " (Ph5)"
                store.Close()
                store = Nothing
                cert = Nothing
            Catch ex As Exception
                Dim errMsg As String = "SSL証明書が登録できませんでした。" & vbCrLf & ex.Message
                MessageBox.Show(errMsg, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try
            Try
                My.Computer.FileSystem.DeleteFile(strSslCertFile)
            Catch ex As Exception
                Dim errMsg As String = "SSL証明書登録中にエラーが発生しました。" & vbCrLf & _
                    ex.Message
                MessageBox.Show(errMsg, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try
        End If

        Dim rkSubKey As Microsoft.Win32.RegistryKey
        ' サーバの信頼　設定
        Try
            ' Under the current user's ZoneMap, a value named * set to 2 maps every scheme for the
            ' server name to zone 2. That zone's Flags are adjusted in the next step.
            rkSubKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey( _
                "Software\Microsoft\windows\CurrentVersion\Internet Settings\ZoneMap\Domains\" & strServerName)
            rkSubKey.SetValue("*", 2)
            rkSubKey.Close()
        Catch ex As Exception
            Dim errMsg As String = "サーバの信頼機関登録を失敗しました。" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
        Try
            ' The key is opened writable, and created instead when it does not exist.
            rkSubKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\windows\CurrentVersion\Internet Settings\Zones\2", True)
            If rkSubKey Is Nothing Then
                rkSubKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey( _
                "Software\Microsoft\windows\CurrentVersion\Internet Settings\Zones\2", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            End If
            ' A missing Flags value comes back as Nothing and converts to 0.
            Dim lngUrl2Flag As Integer = rkSubKey.GetValue("Flags")
            If UCase(strSsl) = "TRUE" Then
                ' Only bit &H4 changes. With SSL True, &H43 becomes &H47. Otherwise the mask
                ' &HFFFFFFFB, which is the Integer -5 with every bit except &H4 set, turns &H47
                ' back into &H43.
                lngUrl2Flag = lngUrl2Flag Or &H4
            Else
                lngUrl2Flag = lngUrl2Flag And &HFFFFFFFB
            End If
            rkSubKey.SetValue("Flags", lngUrl2Flag)
            rkSubKey.Close()
        Catch ex As Exception
            Dim errMsg As String = "サーバの信頼機関登録を失敗しました。(2)" & vbCrLf & ex.Message
            MessageBox.Show(errMsg, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        ' EditHostsFile maps strServerName to strServerAddr, so it needs both loaded. It ends the
        ' program itself on failure.
        EditHostsFile()
        Trace("Editted Hosts Definition.")
        ' The control is copied with overwrite from the RD1INIFILE folder next to the executable,
        ' then registered with Regsvr32. The two nested Try blocks give copy failures and
        ' registration failures separate messages.
        If strActiveX = "True" Then
            Try
                Dim AppFolder As String = System.Windows.Forms.Application.StartupPath
                System.IO.File.Copy(AppFolder & "\RD1INIFILE\rd1Control.ocx", strInstallFolder & "\rd1Control.ocx", True)
                Trace("Copied OCX file.")
                Try
                    ' /s suppresses Regsvr32's own dialogs. The path is quoted because Program
                    ' Files contains a space.
                    Dim proc As Process = Process.Start("Regsvr32.exe", "/s """ & strInstallFolder & "\rd1Control.ocx""")
                    ' After WaitForExit returns, HasExited is true, so procResult takes the exit
                    ' code. Any non-zero code is treated as failure and shown in the message.
                    proc.WaitForExit()
                    Dim procResult As Integer = -1
                    If proc.HasExited Then
                        procResult = proc.ExitCode
                    End If
                    If Not procResult = 0 Then
                        MessageBox.Show("高速化モジュールの登録に失敗しました。(" & procResult & ")", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End
                    End If
                    Trace("Catalogued OCX file.")
                Catch ex As Exception
                    MessageBox.Show("高速化モジュールの登録に失敗しました。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End
                End Try
            Catch ex As Exception
                MessageBox.Show("高速化モジュールのコピーに失敗しました。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try
        End If

        ' The icon is copied into the install folder so that the shortcut below points at that
        ' copy.
        Dim iconFile As String = System.Windows.Forms.Application.StartupPath & "\RD1INIFILE\RD1.ico"
        Dim iconDist As String = strInstallFolder & "\RD1.ico"

        Try
            File.Copy(iconFile, iconDist, True)
        Catch ex As Exception
            MessageBox.Show("組込処理中にエラーが発生しました。(Icon)" & vbCrLf & ex.Message, _
            "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        ' The ICON key gives the shortcut's file name without .lnk; an empty value skips shortcut
        ' creation entirely.
        Dim shortcut_name As String = getIni("ICON")
        If shortcut_name <> "" Then
            Try
                Dim strHttp As String
                If UCase(strSsl) = "TRUE" Then
                    strHttp = "https://"
                Else
                    strHttp = "http://"
                End If
                strHttp = strHttp & strServerName
                If Not strServerPort = "" Then
                    strHttp = strHttp & ":" & strServerPort
                End If
                strHttp = strHttp & "/webapp/rd1/jsp/business/authorize/cmoag1000.jsp?"
                strHttp = strHttp & Space(1)
                strHttp = strHttp & "&PublicId="
                strHttp = strHttp & strPublicId
                strHttp = strHttp & "&PublicPassword="
                strHttp = strHttp & strPublicPwd

                ' VBスクリプトでショートカットの作成.
                Dim ln As Object
                Dim ws As Object
                ' The surrounding quotes keep the whole URL, with its space, as one browser
                ' argument.
                Dim strTarget As Object = """" & strHttp & """"
                ' WScript.Shell is used late-bound through Object. Member names on ln are resolved
                ' only at run time, so a misspelt member fails there, not at compile time.
                ws = CreateObject("WScript.Shell")
                ln = ws.CreateShortcut(strInstallFolder & "\" & shortcut_name & ".lnk")
                Dim strBrowser As String = ""
                ' The shortcut target follows the same useFireFox switch as the earlier check;
                ' otherwise a fixed browser path under Program Files is used.
                If UCase(strUseFireFox) = "YES" Then
                    strBrowser = strFireFoxFolder & "\Firefox.exe"
                Else
                    strBrowser = "C:\Program Files\Internet Explorer\iexplore.exe"
                End If

                With ln
                    .TargetPath = strBrowser
                    .Arguments = strTarget
                    ' Window style 1 opens the browser in a normal window.
                    .WindowStyle = 1
                    .Hotkey = ""
                    .Description = ""
                    .WorkingDirectory = strInstallFolder

                    .IconLocation = iconDist
                    .Save()
                End With
            Catch ex As Exception
                MessageBox.Show("組込処理中にエラーが発生しました。(SC_TG)" & vbCrLf & ex.Message & ex.StackTrace, _
                 "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Reads key from section Rd1Setup of strIniFile into an 8192-character buffer and keeps the
    ''' text before the first NUL the call wrote. A missing key yields the empty default. Example:
    ''' the value abc leaves abc followed by NUL, InStr returns 4, and Left keeps 3 characters.
    ''' Longer values are cut to fit the buffer.
    ''' </summary>
    Private Function getIni(ByVal key As String) As String
        Dim buf As String = Space(8192)
        GetPrivateProfileString(SectName, key, "", buf, buf.Length, strIniFile)
        getIni = Left(buf, InStr(1, buf, Chr(0)) - 1)
    End Function
    ''' <summary>
    ''' Decodes the Base64 text, then decrypts it with RijndaelManaged at its defaults (256-bit key,
    ''' 128-bit block, CBC, PKCS7 padding), using a key and IV derived from cntPassword.
    ''' TransformFinalBlock throws when data or padding do not match that key, and every caller
    ''' treats this as fatal.
    ''' </summary>
    Private Function DecryptString(data As String) As Byte()
        Dim myRijndael As New System.Security.Cryptography.RijndaelManaged()
        Dim key As Byte() = New Byte() {}
        Dim iv As Byte() = New Byte() {}

        GenerateKeyFromPassword(cntPassword, myRijndael.KeySize, key, myRijndael.BlockSize, iv)

        myRijndael.Key = key
        myRijndael.IV = iv

        Dim encryptedData As Byte() = Convert.FromBase64String(data)
        Dim decryptor As System.Security.Cryptography.ICryptoTransform = _
            myRijndael.CreateDecryptor()
        Dim decryptedData As Byte() = _
            decryptor.TransformFinalBlock(encryptedData, 0, encryptedData.Length)
        decryptor.Dispose()
        Return decryptedData
    End Function
    ''' <summary>
    ''' Derives key and IV with PBKDF2 (Rfc2898DeriveBytes) from password and the UTF-8 bytes of
    ''' cntSaltKey. Sizes arrive in bits and are divided by 8, so a 256-bit key and a 128-bit block
    ''' take 32 and 16 bytes.
    ''' </summary>
    Private Sub GenerateKeyFromPassword(password As String, keySize As Integer, _
        ByRef key As Byte(), blockSize As Integer, ByRef iv As Byte())

        Dim salt As Byte() = System.Text.Encoding.UTF8.GetBytes(cntSaltKey)

        Dim deriveBytes As _
            New System.Security.Cryptography.Rfc2898DeriveBytes(password, salt)
        ' The iteration count is part of the derivation; any other value yields a different key
        ' and IV for the same password.
        deriveBytes.IterationCount = 1000

        key = deriveBytes.GetBytes(keySize \ 8)

        ' This second GetBytes call continues the same derived stream, so the IV is the 16 bytes
        ' that follow the key. Swapping the two calls would change both values and break
        ' decryption of existing data.
        iv = deriveBytes.GetBytes(blockSize \ 8)
    End Sub

    ''' <summary>
    ''' Rewrites the system hosts file so that strServerName resolves to strServerAddr. Every active
    ''' line naming the server is commented out, a new address-tab-name line is appended, and the
    ''' previous file is kept as hosts.bak.
    ''' </summary>
    Private Sub EditHostsFile()
        Dim i As Long
        Dim sr As StreamReader
        Dim sw As StreamWriter

        Try
            Dim hostsPath As String = Environment.SystemDirectory & "\drivers\etc\hosts"
            sr = New StreamReader(hostsPath)
            Dim tmpStr As String = sr.ReadToEnd()
            sr.Close()
            sr.Dispose()
            sr = Nothing
            ' Lines are split on CRLF only, so a file with LF-only endings is treated as a single
            ' line.
            Dim strHostTemp() = Split(tmpStr, vbCrLf)
            tmpStr = Nothing
            Dim convHosts As String = ""
            Try
                For i = 0 To strHostTemp.Length - 1
                    If Array.IndexOf(strHostTemp(i).Split(" "c, ControlChars.Tab), strServerName) >= 0 And Not Left(strHostTemp(i), 1) = "#" Then
                        convHosts = convHosts & "#"
                    End If
                    convHosts = convHosts & strHostTemp(i) & vbCrLf
                Next i
                ' The new entry is always appended. Each run therefore adds one more line and
                ' comments out the line added by the previous run.
                convHosts = convHosts & strServerAddr & vbTab & strServerName & vbCrLf
                Try
                    ' File.Delete does not fail when hosts.bak is absent. Removing it first lets
                    ' File.Move succeed, because Move will not overwrite an existing file.
                    File.Delete(hostsPath & ".bak")
                Catch ex As Exception
                    MessageBox.Show("hostsファイルのバックアップに失敗しました。(1)", _
                        "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End
                End Try
                Try
                    File.Move(hostsPath, hostsPath & ".bak")
                Catch ex As Exception
                    MessageBox.Show("hostsファイルのバックアップに失敗しました。(2)" & vbCrLf & ex.Message, _
                        "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End
                End Try
                ' The hosts file was moved away above, so this creates it anew. WriteLine adds one
                ' more CRLF after text that already ends with one.
                sw = New StreamWriter(hostsPath, False)
                sw.WriteLine(convHosts)
                sw.Close()
                sw.Dispose()
                convHosts = Nothing
            Catch ex As Exception
                ' If this handler is reached after the move, the original content survives only in
                ' hosts.bak, which the message points the user to.
                MessageBox.Show( _
                    "hostsファイルの変更に失敗しました。(2)" & vbCrLf & _
                    "バックアップファイルから回復してください。" & vbCrLf & _
                    ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End Try
        Catch ex As Exception
            MessageBox.Show("hostsファイルの変更に失敗しました。", _
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Writes a timestamped line to standard output only when strTrace is exactly Yes, which the
    ''' proper-case step in Main produces from yes or YES. Milliseconds are padded to three digits:
    ''' 7 becomes 007, and 123 stays 123.
    ''' </summary>
    Private Sub Trace(ByVal Msg As String)
        If strTrace <> "Yes" Then
            Exit Sub
        End If
        Dim dtNow As DateTime = DateTime.Now
        Console.WriteLine(dtNow.ToString("yyyy-MM-dd HH:mm:ss.") & Right("000" & CStr(dtNow.Millisecond), 3) & " " & Msg)
    End Sub
    ''' <summary>
    ''' Recursively copies every file and subfolder of sourceDirName into destDirName, overwriting
    ''' files of the same name. The destination's attributes are copied from the source only when
    ''' this call creates the folder. A trailing separator is added so that file names can be
    ''' appended directly.
    ''' </summary>
    Public Sub CopyDirectory(ByVal sourceDirName As String, _
        ByVal destDirName As String)

        If Not System.IO.Directory.Exists(destDirName) Then
            System.IO.Directory.CreateDirectory(destDirName)
            System.IO.File.SetAttributes(destDirName, _
                System.IO.File.GetAttributes(sourceDirName))
        End If
        If destDirName(destDirName.Length - 1) <> _
            System.IO.Path.DirectorySeparatorChar Then
            destDirName = destDirName + System.IO.Path.DirectorySeparatorChar
        End If

        Dim files As String() = System.IO.Directory.GetFiles(sourceDirName)
        Dim file1 As String
        For Each file1 In files
            System.IO.File.Copy(file1, destDirName & System.IO.Path.GetFileName(file1), True)
        Next

        Dim dirs As String() = System.IO.Directory.GetDirectories(sourceDirName)
        Dim dir1 As String
        For Each dir1 In dirs
            CopyDirectory(dir1, destDirName & System.IO.Path.GetFileName(dir1))
        Next
    End Sub
    ''' <summary>
    ''' Adds the server to the extensions.ietab.filterlist preference in prefs.js of the first
    ''' browser profile listed in profiles.ini, under the user's application data, whose prefs.js
    ''' exists. Returns 0 after editing one profile and -1 when none was edited.
    ''' </summary>
    Public Function EditConfig()
        Dim a As Long
        Dim strIniString As String = Space(8192)
        Dim strIniFileName As String = ""
        Dim strIniSectionName As String = "General"
        Dim strIniKeyName As String = "StartWithLastProfile"
        strIniFileName = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Mozilla\Firefox\profiles.ini"
        ' The number of profiles tried is the integer in General/StartWithLastProfile, or -1 when
        ' it is missing. With 1, only Profile0 is tried; with 0 or -1 the loop does not run and
        ' the result stays -1.
        Dim intDefaultProfile As Long = GetPrivateProfileInt(strIniSectionName, strIniKeyName, -1, strIniFileName)
        EditConfig = -1
        If intDefaultProfile >= 0 Then
            For a = 1 To intDefaultProfile
                strIniSectionName = "Profile" & a - 1
                strIniKeyName = "Path"
                strIniString = Space(8192)
                GetPrivateProfileString(strIniSectionName, strIniKeyName, "", strIniString, strIniString.Length, strIniFileName)
                ' Profile paths in profiles.ini use forward slashes. They become backslashes, and
                ' the text is then trimmed at the NUL the API wrote, as in getIni.
                strIniString = strIniString.Replace("/", "\")
                strIniString = Left(strIniString, InStr(1, strIniString, Chr(0)) - 1)
                Dim strConfigFile As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Mozilla\Firefox\" & strIniString & "\prefs.js"
                If File.Exists(strConfigFile) Then
                    Dim srConfig As StreamReader
                    Dim swConfig As StreamWriter
                    srConfig = New StreamReader(strConfigFile)
                    Dim strFileConfigTemp As String = System.IO.Path.GetTempFileName
                    swConfig = New StreamWriter(strFileConfigTemp, False)
                    Dim blnBeFirstConfigTime As Boolean = True
                    While Not srConfig.EndOfStream
                        Dim strConfigRead As String = srConfig.ReadLine()
                        ' InStr with CompareMethod.Text matches case-insensitively. A result below
                        ' 1 means the line is not the filter-list preference, and it is copied
                        ' unchanged.
                        If InStr(strConfigRead, "user_pref(""extensions.ietab.filterlist""", CompareMethod.Text) < 1 Then
                            swConfig.WriteLine(strConfigRead)
                        Else
                            blnBeFirstConfigTime = False
                            Dim strConfigWrite As String = Left(strConfigRead, strConfigRead.Length - 3)
                            If UCase(strSsl) = "TRUE" Then
                                strConfigWrite = strConfigWrite & " https://" & strServerName
                            Else
                                strConfigWrite = strConfigWrite & " http://" & strServerName
                            End If
                            If strServerPort <> "" Then
                                strConfigWrite = strConfigWrite & ":" & strServerPort
                            End If
                            strConfigWrite = strConfigWrite & "/*"");"
                            swConfig.WriteLine(strConfigWrite)
                        End If
                    End While
                    ' When no filter-list line existed, a new one is written with two default
                    ' entries followed by the server pattern.
                    If blnBeFirstConfigTime Then
                        Dim strConfigLast As String = "user_pref(""extensions.ietab.filterlist"",""" & _
                            " /^file:\\/\\/\\/.*\\.(mht|mhtml)$/ http://*update.microsoft.com/*"
                        If UCase(strSsl) = "TRUE" Then
                            strConfigLast = strConfigLast & " https://" & strServerName
                        Else
                            strConfigLast = strConfigLast & " http://" & strServerName
                        End If
                        If strServerPort <> "" Then
                            strConfigLast = strConfigLast & ":" & strServerPort
                        End If
                        strConfigLast = strConfigLast & "/*"");"
                        swConfig.WriteLine(strConfigLast)
                    End If
                    srConfig.Close()
                    swConfig.Close()
                    ' The edited text goes to a temporary file first and is then copied over
                    ' prefs.js, so the original has been read to the end before it is overwritten.
                    srConfig = New StreamReader(strFileConfigTemp)
                    swConfig = New StreamWriter(strConfigFile, False)
                    swConfig.Write(srConfig.ReadToEnd())
                    srConfig.Close()
                    swConfig.Close()
                    File.Delete(strFileConfigTemp)
                    ' Only the first profile with an existing prefs.js is edited; the function
                    ' returns as soon as that is done.
                    EditConfig = 0
                    Exit Function
                End If
            Next
        End If

    End Function
    ''' <summary>
    ''' Looks up msgId in section Msg of the relative path .\RD1INIFILE\msg.ini. Returns the text
    ''' before the first NUL, and the empty string both for a missing key and when anything throws.
    ''' </summary>
    Public Function GetMessageText(ByVal msgId As String) As String
        Try
            GetMessageText = ""
            Dim strBuff As String = Space(8192)
            Dim strIniFileName As String = ".\RD1INIFILE\msg.ini"
            GetPrivateProfileString("Msg", msgId, "", strBuff, strBuff.Length, strIniFileName)
            GetMessageText = Left(strBuff, InStr(1, strBuff, Chr(0)) - 1)
        Catch ex As Exception
            GetMessageText = ""
        End Try
    End Function

End Module
