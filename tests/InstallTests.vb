Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Each test runs an install method, then checks two things: the first activity records sent to the
''' server, and an "arguments" file, one argument per line, in a folder under Store named after the
''' manifest.
''' </summary>
Public Class InstallTests
    Inherits StandInTest

    ''' <summary>
    ''' This is the same per-user folder that Utilities.CountDirectoriesInAppData counts, so
    ''' directories created here change the count that the background install check compares
    ''' against.
    ''' </summary>
    Private Shared ReadOnly Store As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Apps", "2.0")

    Public Sub New()
        ' A non-empty store, so the background check polls for the new install.
        If Directory.Exists(Store) Then Directory.Delete(Store, True)
        Directory.CreateDirectory(Path.Combine(Store, "earlier install"))
    End Sub

    ''' <summary>
    ''' Waits for two activity lines and expects Initializing before Successful. The arguments are
    ''' compared line by line, so their order and count both matter; for example, a silent install
    ''' adds "/silent" as a third line.
    ''' </summary>
    Private Shared Sub AssertInstalled(activity As String, folder As String, ParamArray arguments As String())
        Assert.Equal({activity & ": Initializing", activity & ": Successful"}, ActivityRecord(2))
        Assert.Equal(arguments, File.ReadAllLines(Path.Combine(Store, folder, "arguments")))
    End Sub

    <Fact>
    Public Sub Install_Excel_RunsTheInstallerOnTheBuiltInManifest()
        VSTO_Installation.Install_Excel()
        ' With no manifest argument, the install is expected to use the built-in manifest address
        ' and end up in the Addin-Core folder.
        AssertInstalled("Installation - Excel", "Addin-Core", "/install", "https://downloads.addins.example/core/Addin-Core.vsto")
    End Sub

    <Fact>
    Public Sub Install_Excel_QuotesAGivenManifestWithASpace()
        ' Although the path contains a space, it must reach the installer as a single argument, so
        ' the whole path is expected on one line.
        VSTO_Installation.Install_Excel("/tmp/Evrinix Install/Evrinix-Core.vsto")
        AssertInstalled("Installation - Excel", "Evrinix-Core", "/install", "/tmp/Evrinix Install/Evrinix-Core.vsto")
    End Sub

    <Fact>
    Public Sub Install_Word_RunsTheInstallerOnAGivenManifestWithASpace_Silently()
        ' Passing True is expected to append "/silent" after the manifest path.
        VSTO_Installation.Install_Word("/tmp/Evrinix Install/Evrinix-Word.vsto", True)
        AssertInstalled("Installation - Word", "Evrinix-Word", "/install", "/tmp/Evrinix Install/Evrinix-Word.vsto", "/silent")
    End Sub

    <Fact>
    Public Sub Install_ShellFpc_QuotesAGivenManifestWithASpace()
        VSTO_Installation.Install_ShellFpc("/tmp/Evrinix Install/Shell FPC.vsto", True)
        AssertInstalled("Installation - Shell FPC", "Shell FPC", "/install", "/tmp/Evrinix Install/Shell FPC.vsto", "/silent")
    End Sub

    <Fact>
    Public Sub Install_Word_StillRuns_WhenTheActivityCannotBeSent()
        ' Nothing listens on port 1, so sending each record fails, and LogActivity's empty Catch
        ' swallows that failure.
        UpdateManager.ServerAddress = "http://127.0.0.1:1/"
        VSTO_Installation.Install_Word()
        ' Lets the background check send its record to nowhere too, not to the next test's server.
        Thread.Sleep(500)
        ' Only the arguments file is checked here, because no activity record can reach the
        ' server.
        Assert.True(File.Exists(Path.Combine(Store, "Addin-Word", "arguments")))
    End Sub

    <Fact>
    Public Sub TryInstallExcel_LogsATimeout_WhenNoNewInstallAppears()
        ' This program exits without creating a directory, so the store keeps its one directory.
        ' The method still returns True, and the wait is raised from the default 5 seconds to 15
        ' so the timeout line has time to arrive.
        Assert.True(VSTO_Installation.TryInstallExcel("/bin/true", Nothing, False))
        Assert.Equal({"Installation - Excel: Initializing", "Installation - Excel: Install detection timeout."}, ActivityRecord(2, 15))
    End Sub
End Class
