Imports System.IO
Imports IniParser
Imports Xunit

''' <summary>
''' The base constructor deletes the settings folder, so SettingsFile exists only after
''' CreateMetadataFile has run in the same test.
''' </summary>
Public Class SettingsTests
    Inherits StandInTest

    Private Shared ReadOnly SettingsFile As String = Path.Combine(Evrinix, "docmoupddatesettings.ini")

    <Fact>
    Public Sub CreateMetadataFile_WritesTemplate_AndOnAnExistingFileResetsOnlySelfUpdate()
        UpdateManager.CreateMetadataFile()
        ' The lines are compared in order, so the sections, their key order and the "Key =" form
        ' for empty values are all fixed.
        Assert.Equal({"[AccountSettings]", "AccountId =", "Products =", "LicensePaid = False", "[UpdateSettings]", "SelfUpdate = True", "LastUpdatedAt ="}, File.ReadAllLines(SettingsFile))

        UpdateManager.SaveAccountMetadata(New Dictionary(Of String, String) From {{"AccountId", "42"}})
        UpdateManager.SaveUpdateMetadata(New Dictionary(Of String, String) From {{"SelfUpdate", "False"}})
        ' A second call on an existing file is expected to keep AccountId 42 but put SelfUpdate
        ' back to True, which is why IsManualUpdateCheckNeeded then reports True.
        UpdateManager.CreateMetadataFile()

        Assert.Equal(42, UpdateManager.GetAccountId())
        Assert.True(UpdateManager.IsManualUpdateCheckNeeded())
    End Sub

    <Fact>
    Public Sub SaveMetadata_OverwritesExistingKeys_AndAddsNewOnes_EachInItsSection()
        UpdateManager.CreateMetadataFile()

        UpdateManager.SaveAccountMetadata(New Dictionary(Of String, String) From {{"AccountId", "7"}, {"Region", "EU"}})
        UpdateManager.SaveUpdateMetadata(New Dictionary(Of String, String) From {{"LastUpdatedAt", "2026-12-15"}, {"Channel", "beta"}})

        ' Reading the file with IniParser, rather than through the library's readers, shows which
        ' section each key landed in. Keys missing from the template are added only to the section
        ' of the method that saved them.
        Dim data = New FileIniDataParser().ReadFile(SettingsFile)
        Assert.Equal("7", data("AccountSettings")("AccountId"))
        Assert.Equal("EU", data("AccountSettings")("Region"))
        Assert.Equal("2026-12-15", data("UpdateSettings")("LastUpdatedAt"))
        Assert.Equal("beta", data("UpdateSettings")("Channel"))
        Assert.False(data("UpdateSettings").ContainsKey("Region"))
        Assert.False(data("AccountSettings").ContainsKey("Channel"))
    End Sub

    <Fact>
    Public Sub Readers_AnswerFromTheStoredSettings()
        ' With no settings file at all, GetAccountId is expected to return -1.
        Assert.Equal(-1, UpdateManager.GetAccountId())

        UpdateManager.CreateMetadataFile()
        ' An empty Products value is expected to give Nothing, not an empty array.
        Assert.Null(UpdateManager.GetProducts())
        Assert.False(UpdateManager.IsLicensePaid())

        UpdateManager.SaveAccountMetadata(New Dictionary(Of String, String) From {{"AccountId", "12"}, {"Products", "Core|Word"}, {"LicensePaid", "True"}})
        UpdateManager.SaveUpdateMetadata(New Dictionary(Of String, String) From {{"SelfUpdate", "False"}})

        Assert.Equal(12, UpdateManager.GetAccountId())
        ' Products is split at "|", so "Core|Word" yields two names in their stored order.
        Assert.Equal({"Core", "Word"}, UpdateManager.GetProducts())
        Assert.True(UpdateManager.IsLicensePaid())
        ' IsManualUpdateCheckNeeded follows SelfUpdate: it is True with the template value and
        ' False once SelfUpdate is saved as False.
        Assert.False(UpdateManager.IsManualUpdateCheckNeeded())
    End Sub
End Class
