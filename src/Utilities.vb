Imports System.IO

Public Module Utilities
    ' Counts, recursively, the directories in the per-user store where VSTOInstaller puts
    ' installed add-ins; 0 when the store does not exist yet.
    Public Function CountDirectoriesInAppData() As Integer
        Dim appsFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Apps", "2.0")
        If Not Directory.Exists(appsFolder) Then Return 0
        Return Directory.GetDirectories(appsFolder, "*", SearchOption.AllDirectories).Length
    End Function
End Module
