Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' These tests download from the folders under Stubs through the base class's server address. Each
''' test starts without InstallRoot, because InstallRoot lies inside the settings folder that the
''' base constructor deletes.
''' </summary>
Public Class UpdateTests
    Inherits StandInTest

    <Fact>
    Public Sub PrepareInstallDirectory_MakesTheFolders_AndFetchesOnlyMissingRootManifests()
        Directory.CreateDirectory(InstallRoot)
        ' Giving an existing root manifest different content shows that PrepareInstallDirectory
        ' fetches only the missing manifests and leaves this one untouched.
        File.WriteAllText(Path.Combine(InstallRoot, "Evrinix-Word.vsto"), "already here")

        UpdateManager.PrepareInstallDirectory()

        Assert.True(Directory.Exists(Path.Combine(InstallRoot, "Application Files")))
        Assert.True(Directory.Exists(Path.Combine(InstallRoot, "SFPC", "Application Files")))
        Assert.Equal("Stand-in root manifest of Evrinix-Core", File.ReadAllText(Path.Combine(InstallRoot, "Evrinix-Core.vsto")).Trim())
        Assert.Equal("Stand-in root manifest of Shell FPC", File.ReadAllText(Path.Combine(InstallRoot, "SFPC", "Shell FPC.vsto")).Trim())
        Assert.Equal("already here", File.ReadAllText(Path.Combine(InstallRoot, "Evrinix-Word.vsto")))
    End Sub

    <Fact>
    Public Sub DownloadLatestUpdates_MirrorsTheNewestVersionByDate_OfTheDefaultProducts()
        UpdateManager.PrepareInstallDirectory()

        ' Calling with no product list means the default products, returned in the order Core,
        ' Word, Control Panel. Program.Main passes Nothing for the same effect when only a server
        ' address is given.
        Dim manifests = UpdateManager.DownloadLatestUpdates()

        Assert.Equal({"Evrinix-Core.vsto", "Evrinix-Word.vsto", "Control Panel.vsto"}.Select(Function(f) Path.Combine(InstallRoot, f)), manifests)
        ' 1_0_0_10 is listed before 1_0_0_9 but carries the later date.
        Assert.Equal("Stand-in manifest of Evrinix-Core 1.0.0.10", File.ReadAllText(manifests(0)).Trim())
        ' Only the newest version's folder is mirrored, including subfolders such as Resources;
        ' the older version's folder must not appear.
        Dim core = Path.Combine(InstallRoot, "Application Files", "Evrinix-Core_1_0_0_10")
        Assert.True(File.Exists(Path.Combine(core, "Evrinix-Core.dll.deploy")))
        Assert.True(File.Exists(Path.Combine(core, "Resources", "Evrinix-Core.dll.config.deploy")))
        Assert.False(Directory.Exists(Path.Combine(InstallRoot, "Application Files", "Evrinix-Core_1_0_0_9")))
        Assert.True(File.Exists(Path.Combine(InstallRoot, "Application Files", "Control Panel_1_0_0_1", "Resources", "Control Panel.dll.config.deploy")))

        ' Once Core's newest version is mirrored, a second call is expected to return no
        ' manifests, so only newly fetched versions are reported.
        Assert.Empty(UpdateManager.DownloadLatestUpdates(New List(Of String) From {"Core"}))
    End Sub

    <Fact>
    Public Sub DownloadLatestUpdates_FetchesAVersionAgain_AfterADownloadFailedMidway()
        UpdateManager.PrepareInstallDirectory()
        ' A broken link, listed by the stand-in server but not delivered.
        Dim missing = Path.Combine(Stubs, "www", "coreL", "Application Files", "Evrinix-Core_1_0_0_10", "missing.deploy")
        Process.Start("ln", $"-s nowhere ""{missing}""").WaitForExit()
        Try
            ' The link is listed but cannot be delivered, so the download must fail partway
            ' through with a WebException. Finally removes the link even if the assertion fails,
            ' so the retry below and later tests see a complete version.
            Assert.Throws(Of Net.WebException)(Function() UpdateManager.DownloadLatestUpdates(New List(Of String) From {"Core"}))
        Finally
            File.Delete(missing)
        End Try

        ' A version whose download broke off is not treated as present: the retry returns its
        ' manifest again and finishes mirroring the files still missing from its folder.
        Assert.Equal({Path.Combine(InstallRoot, "Evrinix-Core.vsto")}, UpdateManager.DownloadLatestUpdates(New List(Of String) From {"Core"}))
        Assert.True(File.Exists(Path.Combine(InstallRoot, "Application Files", "Evrinix-Core_1_0_0_10", "Resources", "Evrinix-Core.dll.config.deploy")))
    End Sub

    <Fact>
    Public Sub DownloadLatestUpdatesForShellFpc_MirrorsItsNewestVersionUnderSfpc()
        UpdateManager.PrepareInstallDirectory()

        Dim manifests = UpdateManager.DownloadLatestUpdatesForShellFpc()

        ' The Shell FPC manifest and its versions go under SFPC, kept apart from the other
        ' products' Application Files.
        Assert.Equal({Path.Combine(InstallRoot, "SFPC", "Shell FPC.vsto")}, manifests)
        Assert.Equal("Stand-in manifest of Shell FPC 1.0.0.2", File.ReadAllText(manifests(0)).Trim())
        Assert.True(File.Exists(Path.Combine(InstallRoot, "SFPC", "Application Files", "Shell FPC_1_0_0_2", "Resources", "Shell FPC.dll.config.deploy")))
        Assert.Empty(UpdateManager.DownloadLatestUpdatesForShellFpc())
    End Sub

    <Fact>
    Public Sub InstallUpdates_OpensEachVstoEntryWithDfshim_AndNothingElse()
        Dim record = Path.Combine(Stubs, "run", "rundll32.log")
        File.Delete(record)

        ' Only the entry ending in .vsto is expected to be opened; the .deploy entry is skipped.
        UpdateManager.InstallUpdates(New List(Of String) From {"/tmp/Evrinix-Core.dll.deploy", "/tmp/Evrinix-Core.vsto"})

        Assert.Equal({"dfshim.dll,ShOpenVerbApplication /tmp/Evrinix-Core.vsto"}, WaitForLines(record, 1))
        ' The extra wait gives any second, later launch time to reach the record before the line
        ' count is checked.
        Thread.Sleep(500)
        Assert.Single(File.ReadAllLines(record))
    End Sub

    <Fact>
    Public Sub PerformLocalUpdate_RefusesWithoutAnAccount_AndForAnAccountWithoutTheProduct()
        Dim msg As String = Nothing

        ' With no settings file there is no account, so the update is refused with the account
        ' message.
        Assert.False(UpdateManager.PerformLocalUpdate("Core", msg))
        Assert.Equal("Your account information was not found. Please contact Evrinix support.", msg)

        UpdateManager.CreateMetadataFile()
        UpdateManager.SaveAccountMetadata(New Dictionary(Of String, String) From {{"AccountId", "12"}})

        ' The account now exists, but the product list the server returns for account 12 is
        ' expected to lack Core, so the update is refused with the authorization message instead.
        Assert.False(UpdateManager.PerformLocalUpdate("Core", msg))
        Assert.Equal("You are not authorized to use this addin. Please contact Evrinix support.", msg)
    End Sub
End Class
