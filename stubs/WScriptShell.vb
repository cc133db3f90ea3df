' Stand-in for the COM class WScript.Shell: CreateShortcut returns a shortcut
' whose Save writes the fields that were set to the .lnk file as text.
<ProgId("WScript.Shell")>
Public Class WScriptShell
    Public Function CreateShortcut(ByVal path As String) As Shortcut
        Return New Shortcut(path)
    End Function
End Class

Public Class Shortcut
    Private ReadOnly path As String
    Public Property TargetPath As String = ""
    Public Property Arguments As String = ""
    Public Property WindowStyle As Integer = 1
    Public Property Hotkey As String = ""
    Public Property Description As String = ""
    Public Property WorkingDirectory As String = ""
    Public Property IconLocation As String = ""

    Public Sub New(ByVal path As String)
        Me.path = path
    End Sub

    Public Sub Save()
        IO.File.WriteAllLines(path, New String() {
            "TargetPath=" & TargetPath, "Arguments=" & Arguments, "WindowStyle=" & WindowStyle,
            "Hotkey=" & Hotkey, "Description=" & Description,
            "WorkingDirectory=" & WorkingDirectory, "IconLocation=" & IconLocation})
    End Sub
End Class
