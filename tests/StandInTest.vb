Imports System.IO
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts from a clean settings folder, with the library pointed at the stand-in server
''' that stubs/start runs and stubs/ on PATH.
''' </summary>
Public MustInherit Class StandInTest
    Public Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
    Public Shared ReadOnly Evrinix As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Evrinix")
    Public Shared ReadOnly InstallRoot As String = Path.Combine(Evrinix, "Evrinix-Install")

    Shared Sub New()
        Environment.SetEnvironmentVariable("PATH", Stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Protected Sub New()
        If Directory.Exists(Evrinix) Then Directory.Delete(Evrinix, True)
        UpdateManager.ServerAddress = "http://127.0.0.1:18480/"
        File.WriteAllText(Path.Combine(Stubs, "run", "activity.log"), "")
    End Sub

    ' The lines of a stand-in's record, unescaped, once it holds at least count of them.
    Protected Shared Function WaitForLines(record As String, count As Integer, Optional seconds As Integer = 5) As String()
        Dim lines As String() = {}
        For i = 1 To seconds * 10
            If File.Exists(record) Then lines = File.ReadAllLines(record).Select(Function(l) Uri.UnescapeDataString(l)).ToArray()
            If lines.Length >= count Then Exit For
            Thread.Sleep(100)
        Next
        Return lines
    End Function

    Protected Shared Function ActivityRecord(count As Integer, Optional seconds As Integer = 5) As String()
        Return WaitForLines(Path.Combine(Stubs, "run", "activity.log"), count, seconds)
    End Function
End Class
