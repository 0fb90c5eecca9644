' Stand-in for the Windows Script Host's COM object "WScript.Shell" (there is no COM here).
' CreateObject("WScript.Shell") finds this class by its ProgId in the assembly deployed
' beside the program. Only what FrmOrdenesCompra.CreateShortCut calls: CreateShortcut and
' a shortcut whose Save writes a small text file naming target, folder, icon and window style.
<ComVisible(True), ProgId("WScript.Shell")>
Public Class WshShell
    Public Function CreateShortcut(pathLink As String) As WshShortcut
        Return New WshShortcut(pathLink)
    End Function
End Class

<ComVisible(True)>
Public Class WshShortcut
    Public ReadOnly Property FullName As String
    Public Property WorkingDirectory As String
    Public Property TargetPath As String
    Public Property IconLocation As String
    Public Property WindowStyle As Integer

    Public Sub New(pathLink As String)
        FullName = pathLink
    End Sub

    Public Sub Save()
        Dim folder As String = Path.GetDirectoryName(FullName)
        If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)
        File.WriteAllLines(FullName, {"[Shortcut]", "TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory,
            "IconLocation=" & IconLocation, "WindowStyle=" & WindowStyle})
    End Sub
End Class
