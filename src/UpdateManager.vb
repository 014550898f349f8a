' Keeps the add-in's local settings in an INI file under the common application data folder, and
' fetches new add-in versions by reading the update server's HTML directory listings. The settings
' readers fall back to defaults when the file is absent, but the Save methods expect
' CreateMetadataFile to have made the file first. The update flow runs in order:
' PrepareInstallDirectory builds the local folder tree and fetches the root manifests;
' DownloadLatestUpdates or its Shell FPC variant picks the newest version folder per product and
' mirrors it; InstallUpdates then launches the returned .vsto paths. PerformLocalUpdate runs the
' download step only after an account and product check.
Imports System.IO
Imports IniParser
Imports IniParser.Model
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class UpdateManager
    Public Shared Property EnableSelfUpdate As Boolean = True
    ' The update and account server; every address below is built from it.
    Public Shared Property ServerAddress As String = "https://updates.example/"

    Private Shared Function GetMetadataFilePath() As String
        ' Every settings reader and writer goes through this one path, so moving the file only
        ' needs a change here.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Evrinix", "docmoupddatesettings.ini")
    End Function

    ''' <summary>
    ''' Anchor holds the whole anchor markup, not only the href, paired with its listing date.
    ''' </summary>
    Private Class Link
        Public Property Anchor As String
        Public Property [DateTime] As DateTime
    End Class

    ''' <summary>
    ''' A missing file is the signal the readers use to return their defaults instead of parsing.
    ''' </summary>
    Private Shared Function CheckMetadataFileExists() As Boolean
        Dim strFile = GetMetadataFilePath()
        Return File.Exists(strFile)
    End Function

    ''' <summary>
    ''' A first call writes the full template with both sections, so later Save calls find them. A
    ''' later call leaves account data alone and only resets SelfUpdate to True.
    ''' </summary>
    Public Shared Sub CreateMetadataFile()
        Dim strFile = GetMetadataFilePath()

        If Not File.Exists(strFile) Then
            CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Evrinix"))
            ' Creating and disposing the file releases the handle before the StreamWriter reopens
            ' and overwrites it.
            Dim newFile As FileStream = File.Create(strFile)
            newFile.Dispose()

            Dim lines As List(Of String) = New List(Of String)
            lines.Add("[AccountSettings]")
            lines.Add("AccountId =")
            lines.Add("Products =")
            lines.Add("LicensePaid = False")
            lines.Add("[UpdateSettings]")
            lines.Add("SelfUpdate = True")
            lines.Add("LastUpdatedAt =")

            Using writer As StreamWriter = New StreamWriter(strFile)
                For Each line As String In lines
                    writer.WriteLine(line)
                Next

            End Using
        Else
            Dim dataToBeSaved As Dictionary(Of String, String) = New Dictionary(Of String, String)
            dataToBeSaved.Add("SelfUpdate", "True")
            SaveUpdateMetadata(dataToBeSaved)
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole INI file, then overwrites matching keys in UpdateSettings or appends new
    ''' ones, and writes it all back, so other sections survive. The file must already exist,
    ''' because ReadFile is called without a check.
    ''' </summary>
    Public Shared Sub SaveUpdateMetadata(dataToBeSaved As Dictionary(Of String, String))
        Dim strFile = GetMetadataFilePath()

        Dim parser As FileIniDataParser = New FileIniDataParser()
        Dim data As IniData = parser.ReadFile(strFile)

        For Each key As String In dataToBeSaved.Keys
            If data("UpdateSettings").ContainsKey(key) Then
                data("UpdateSettings")(key) = dataToBeSaved.Item(key)
            Else
                data("UpdateSettings").AddKey(key, dataToBeSaved.Item(key))
            End If
        Next

        parser.WriteFile(strFile, data)
    End Sub

    ''' <summary>
    ''' Same read-merge-write cycle as SaveUpdateMetadata, applied to the AccountSettings section.
    ''' </summary>
    Public Shared Sub SaveAccountMetadata(dataToBeSaved As Dictionary(Of String, String))
        Dim strFile = GetMetadataFilePath()

        Dim parser As FileIniDataParser = New FileIniDataParser()
        Dim data As IniData = parser.ReadFile(strFile)

        For Each key As String In dataToBeSaved.Keys
            If data("AccountSettings").ContainsKey(key) Then
                data("AccountSettings")(key) = dataToBeSaved.Item(key)
            Else
                data("AccountSettings").AddKey(key, dataToBeSaved.Item(key))
            End If
        Next

        parser.WriteFile(strFile, data)
    End Sub

    ''' <summary>
    ''' Returns -1 when the settings file is missing, and PerformLocalUpdate treats that as no
    ''' account. Integer.Parse throws if the stored value is not a whole number.
    ''' </summary>
    Public Shared Function GetAccountId() As Integer
        Dim accountId As Integer = -1
        Dim strFile = GetMetadataFilePath()

        If File.Exists(strFile) Then
            Dim parser As FileIniDataParser = New FileIniDataParser()
            Dim data As IniData = parser.ReadFile(strFile)
            accountId = Integer.Parse(data("AccountSettings")("AccountId"))
        End If

        Return accountId
    End Function

    ''' <summary>
    ''' Stays False when the file is missing. Boolean.Parse accepts "True" or "False" in any letter
    ''' case and throws otherwise.
    ''' </summary>
    Public Shared Function IsLicensePaid() As Boolean
        Dim licensePaid As Boolean
        Dim strFile = GetMetadataFilePath()

        If File.Exists(strFile) Then
            Dim parser As FileIniDataParser = New FileIniDataParser()
            Dim data As IniData = parser.ReadFile(strFile)
            licensePaid = Boolean.Parse(data("AccountSettings")("LicensePaid"))
        End If

        Return licensePaid
    End Function

    ''' <summary>
    ''' Products are stored pipe-separated, and empty entries are dropped, so "Core||Word" yields
    ''' two items. The result is Nothing, not an empty list, when the file or value is missing, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Shared Function GetProducts() As List(Of String)
        Dim products As List(Of String) = Nothing
        Dim strFile = GetMetadataFilePath()

        If File.Exists(strFile) Then
            Dim parser As FileIniDataParser = New FileIniDataParser()
            Dim data As IniData = parser.ReadFile(strFile)
            Dim productsLine = data("AccountSettings")("Products")

            If Not String.IsNullOrWhiteSpace(productsLine) Then
                products = productsLine.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            End If
        End If

        Return products
    End Function

    ''' <summary>
    ''' Returns the stored SelfUpdate flag, which CreateMetadataFile sets to True, or False when
    ''' there is no settings file.
    ''' </summary>
    Public Shared Function IsManualUpdateCheckNeeded() As Boolean
        Dim isSelfUpdateRequired As Boolean
        Dim strFile = GetMetadataFilePath()

        If File.Exists(strFile) Then
            Dim parser As FileIniDataParser = New FileIniDataParser()
            Dim data As IniData = parser.ReadFile(strFile)

            isSelfUpdateRequired = Boolean.Parse(data("UpdateSettings")("SelfUpdate"))
        End If

        Return isSelfUpdateRequired
    End Function

    Private Shared Function GetEvrinixInstallDirectory() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Evrinix", "Evrinix-Install")
    End Function

    ''' <summary>
    ''' The folder tree has to exist before PrepareInstallerFiles saves manifests into it, and
    ''' before the Shell FPC files land under the SFPC subfolder.
    ''' </summary>
    Public Shared Sub PrepareInstallDirectory()
        Dim installDirectory = GetEvrinixInstallDirectory()

        CreateDirectory(installDirectory)
        CreateDirectory(Path.Combine(installDirectory, "Application Files"))
        CreateDirectory(Path.Combine(installDirectory, "SFPC", "Application Files"))

        PrepareInstallerFiles()
    End Sub

    ''' <summary>
    ''' Each root manifest is fetched only when missing locally, so a copy that is already present
    ''' is never refreshed here.
    ''' </summary>
    Private Shared Sub PrepareInstallerFiles()
        Dim wc As WebClient = New WebClient()
        Dim evrinixInstallDirectory As String = GetEvrinixInstallDirectory()

        If Not File.Exists(Path.Combine(evrinixInstallDirectory, "Evrinix-Core.vsto")) Then
            wc.DownloadFile(ServerAddress & "coreL/Evrinix-Core.vsto", Path.Combine(evrinixInstallDirectory, "Evrinix-Core.vsto"))
        End If

        If Not File.Exists(Path.Combine(evrinixInstallDirectory, "Evrinix-Word.vsto")) Then
            wc.DownloadFile(ServerAddress & "coreL/Evrinix-Word.vsto", Path.Combine(evrinixInstallDirectory, "Evrinix-Word.vsto"))
        End If

        If Not File.Exists(Path.Combine(evrinixInstallDirectory, "SFPC", "Shell FPC.vsto")) Then
            wc.DownloadFile(ServerAddress & "coreL/SFPC/Shell%20FPC.vsto", Path.Combine(evrinixInstallDirectory, "SFPC", "Shell FPC.vsto"))
        End If
    End Sub

    Private Shared Sub CreateDirectory(dir As String)
        If Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If
    End Sub

    ''' <summary>
    ''' Returns paths of manifests from newly downloaded version folders only. With no products
    ''' given, it defaults to Core, Word and Control Panel.
    ''' </summary>
    Public Shared Function DownloadLatestUpdates(Optional products As List(Of String) = Nothing) As List(Of String)
        Dim installerList As List(Of String) = New List(Of String)
        Dim baseInstallPath = GetEvrinixInstallDirectory()
        Dim webAppUri As String = ServerAddress & "coreL/Application%20Files/"
        Dim productList As List(Of String)

        If products IsNot Nothing Then
            productList = products
        Else
            productList = New List(Of String)
            productList.Add("Core")
            productList.Add("Word")
            productList.Add("Control Panel")
        End If

        ' One URL per product, each pointing at that product's newest version folder on the
        ' server.
        Dim appPathList As List(Of String) = GetNewestWebDirectories(webAppUri, productList)

        For Each appPath As String In appPathList
            ' The local folder name is the last URL segment, unescaped:
            ' ".../Application%20Files/Word_1_0_0_5/" becomes "Word_1_0_0_5" under "Application
            ' Files".
            Dim localApp = Path.Combine(baseInstallPath, "Application Files", System.Uri.UnescapeDataString(appPath).TrimEnd("/"c).Split("/"c).Last())

            ' An existing version folder counts as installed, so that version is skipped and adds
            ' nothing to the result.
            If Directory.Exists(localApp) Then
                Continue For
            End If

            ' A download that fails midway removes its version folder, which would else count as
            ' installed next time.
            Try
                Dim vstoPath = DownloadRecursive(appPath, baseInstallPath)
                installerList.Add(vstoPath)
            Catch
                If Directory.Exists(localApp) Then Directory.Delete(localApp, True)
                Throw
            End Try
        Next

        Return installerList
    End Function

    ''' <summary>
    ''' Mirrors DownloadLatestUpdates for the single Shell FPC product. It uses the SFPC subfolder
    ''' locally and "/SFPC/" as the split marker, so downloaded paths are relative to the SFPC root.
    ''' </summary>
    Public Shared Function DownloadLatestUpdatesForShellFpc() As List(Of String)
        Dim installerList As List(Of String) = New List(Of String)
        Dim baseInstallPath = Path.Combine(GetEvrinixInstallDirectory(), "SFPC")
        Dim webAppUri As String = ServerAddress & "coreL/SFPC/Application%20Files/"
        Dim appPathList As List(Of String) = GetNewestWebDirectories(webAppUri, New List(Of String) From {"Shell FPC"})

        For Each appPath As String In appPathList
            Dim localApp = Path.Combine(baseInstallPath, "Application Files", System.Uri.UnescapeDataString(appPath).TrimEnd("/"c).Split("/"c).Last())

            If Directory.Exists(localApp) Then
                Continue For
            End If

            Try
                Dim vstoPath = DownloadRecursive(appPath, baseInstallPath, "/SFPC/")
                installerList.Add(vstoPath)
            Catch
                If Directory.Exists(localApp) Then Directory.Delete(localApp, True)
                Throw
            End Try
        Next

        Return installerList
    End Function

    ''' <summary>
    ''' Only entries containing ".vsto" are launched, each through rundll32 and the ClickOnce shim
    ''' dfshim.dll. Process.Start does not wait, so installs may still be running when this returns.
    ''' </summary>
    Public Shared Sub InstallUpdates(availableProducts As List(Of String))
        For Each pd In availableProducts

            If pd.Contains(".vsto") Then
                Dim processInfo = New ProcessStartInfo()
                processInfo.FileName = "rundll32.exe"
                processInfo.Arguments = "dfshim.dll,ShOpenVerbApplication " & pd
                processInfo.UseShellExecute = True
                processInfo.CreateNoWindow = True
                Process.Start(processInfo)
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each pattern, picks the anchor with the newest listing date whose markup contains that
    ''' pattern. Because this is a substring test, a pattern matches anywhere in the link text or
    ''' href. First() throws when no anchor matches a pattern.
    ''' </summary>
    Private Shared Function GetNewestWebDirectories(strWebDirectory As String, strMatchPattern As List(Of String)) As List(Of String)
        Dim strReturn As List(Of String) = New List(Of String)
        Dim newestmatchingwebDirectories As List(Of String) = New List(Of String)

        Dim wc = New WebClient()
        Dim html As Stream = wc.OpenRead(New System.Uri(strWebDirectory))
        Dim reader As StreamReader = New StreamReader(html)

        Dim str As StringBuilder = New StringBuilder()
        Dim buf As Char() = New Char(255) {}
        ' The listing is read in 256-character chunks until Read returns 0, then parsed as one
        ' string.
        Dim len As Integer = reader.Read(buf, 0, 256)

        While len > 0
            str.Append(buf, 0, len)
            len = reader.Read(buf, 0, 256)
        End While

        reader.Close()

        Dim linkParser As Regex = New Regex("<a[\s]+([^>]+)>((?:.(?!\<\/a\>))*.)</a>", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        Dim matches As MatchCollection = linkParser.Matches(str.ToString)


        ' Dates must look like two digits, a three-letter month, a four-digit year and hh:mm.
        ' Convert.ToDateTime parses them with the current culture.
        Dim dateParse As Regex = New Regex("(\d{2}([.\-/])[A-Z][a-z][a-z]([.\-/])\d{4} \d{2}:\d{2})", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        Dim matchesDates As MatchCollection = dateParse.Matches(str.ToString)

        Dim strDates As List(Of DateTime) = New List(Of DateTime)
        For Each strDate In matchesDates
            strDates.Add(Convert.ToDateTime(strDate.ToString))
        Next

        Dim mappedlinks As List(Of Link) = New List(Of Link)

        ' The first anchor on the page is skipped, so anchor i+1 pairs with the i-th date. The
        ' listing must hold at least as many dates as anchors after the first, or strDates(i) is
        ' out of range.
        For i As Integer = 0 To matches.Count - 2
            mappedlinks.Add(New Link() With
                {
                    .Anchor = matches(i + 1).Value,
                    .DateTime = strDates(i)
                })
        Next

        For Each strPattern As String In strMatchPattern
            Dim matchedLinks = mappedlinks.Where(Function(x) x.Anchor.Contains(strPattern))
            strReturn.Add(matchedLinks.OrderByDescending(Function(x) x.DateTime).First().Anchor)
        Next

        For Each strWebPath As String In strReturn
            ' The first quoted value in the anchor markup, normally the href, is taken and its
            ' double quotes are stripped before it is appended to the listing URL.
            Dim strLink As String = Regex.Match(strWebPath, "([""""'](?<url>.*?)[""""'])", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Value
            strLink = strLink.Replace("""", "")
            newestmatchingwebDirectories.Add(strWebDirectory + strLink)
        Next

        GetNewestWebDirectories = newestmatchingwebDirectories
    End Function

    ''' <summary>
    ''' Downloads every file linked from the listing at url and recurses into each subfolder except
    ''' "../". It returns the last .vsto or .application manifest found directly in this listing, or
    ''' Nothing when none is there. Return values from nested calls are discarded.
    ''' </summary>
    Private Shared Function DownloadRecursive(url As String, strLocalRootDestination As String, Optional installSubDir As String = "") As String
        Dim vstoPath As String
        Dim wc = New WebClient()
        Dim html As Stream = wc.OpenRead(New System.Uri(url))
        Dim reader As StreamReader = New StreamReader(html)

        Dim str As StringBuilder = New StringBuilder()

        Dim buf As Char() = New Char(255) {}
        Dim len As Integer = reader.Read(buf, 0, 256)

        If installSubDir = "" Then
            installSubDir = "/coreL/"
        End If

        While len > 0
            str.Append(buf, 0, len)
            len = reader.Read(buf, 0, 256)
        End While

        reader.Close()

        Dim links = ExtractAnchors(str.ToString)

        For Each anchor As String In links
            If Not anchor.EndsWith("/") Then
                Dim strFullUrl = url + anchor


                Dim MyWebClient As New WebClient()

                ' The local relative path is whatever follows the last installSubDir in the full
                ' URL. For example, ".../coreL/Application%20Files/Word_1/a.dll" gives
                ' "Application%20Files/Word_1/a.dll", with directory "Application%20Files/Word_1".
                Dim parts = Split(strFullUrl, installSubDir).Last().Split("/"c)
                Dim filenamePath = String.Join("/", parts)
                Dim directoryPath = String.Join("/", parts.Take(parts.Count() - 1))

                ' Both paths are unescaped and then checked by ResolveInsideDirectory, so a
                ' listing entry cannot place files outside the install root.
                Dim localDirectory = ResolveInsideDirectory(strLocalRootDestination, System.Uri.UnescapeDataString(directoryPath))
                Dim localFile = ResolveInsideDirectory(strLocalRootDestination, System.Uri.UnescapeDataString(filenamePath))

                If Not Directory.Exists(localDirectory) Then
                    Directory.CreateDirectory(localDirectory)
                End If

                MyWebClient.DownloadFile(strFullUrl, localFile)

                ' A manifest is saved a second time at the install root by file name alone. This
                ' is the path that InstallUpdates later opens.
                If filenamePath.EndsWith(".vsto") Or filenamePath.EndsWith(".application") Then
                    Dim fileName = System.Uri.UnescapeDataString(filenamePath.Split("/"c).Last())
                    vstoPath = ResolveInsideDirectory(strLocalRootDestination, fileName)
                    MyWebClient.DownloadFile(strFullUrl, vstoPath)
                End If
            Else
                If anchor <> "../" Then
                    DownloadRecursive(url + anchor, strLocalRootDestination, installSubDir)
                End If

            End If
        Next

        Return vstoPath

    End Function

    ''' <summary>
    ''' Throws IOException when the combined path leaves baseDirectory. For example, base
    ''' "C:\X\Install" with "..\Other" resolves to "C:\X\Other\", which fails the prefix test.
    ''' </summary>
    Private Shared Function ResolveInsideDirectory(baseDirectory As String, relativePath As String) As String
        ' The trailing separator on root stops a sibling such as "C:\X\Install2" from passing as a
        ' prefix match of "C:\X\Install".
        Dim root = Path.GetFullPath(baseDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullPath = Path.GetFullPath(Path.Combine(root, relativePath))

        ' The separator is added to fullPath as well, so a path equal to the root itself still
        ' passes.
        If Not (fullPath & Path.DirectorySeparatorChar).StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("The path '" & relativePath & "' lies outside of the install directory.")
        End If

        Return fullPath
    End Function

    ''' <summary>
    ''' Uses the same anchor pattern and first-quoted-value rule as GetNewestWebDirectories, but
    ''' keeps every anchor, including "../" and subfolder links ending in "/".
    ''' </summary>
    Private Shared Function ExtractAnchors(html As String) As List(Of String)
        Dim linkParser As Regex = New Regex("<a[\s]+([^>]+)>((?:.(?!\<\/a\>))*.)</a>", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        Dim matches As MatchCollection = linkParser.Matches(html)
        Dim links As List(Of String) = New List(Of String)

        For Each m As Match In matches
            Dim strLink As String = Regex.Match(m.Value, "([""""'](?<url>.*?)[""""'])", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Value
            strLink = strLink.Replace("""", "")
            links.Add(strLink)
        Next

        ExtractAnchors = links

    End Function

    ''' <summary>
    ''' Returns True once the download step finishes without error, even when nothing new was found.
    ''' Otherwise it returns False and sets msg for a missing account, an unlisted product or a
    ''' failed download.
    ''' </summary>
    Public Shared Function PerformLocalUpdate(product As String, ByRef msg As String) As Boolean
        Dim result As Boolean = False
        msg = ""
        Dim accountId As Integer = UpdateManager.GetAccountId()

        If accountId <= 0 Then
            msg = "Your account information was not found. Please contact Evrinix support."

            Return result
        End If


        ' The account's products are compared by lower-cased, trimmed Name against searchName.
        Dim productsForAccount = Server_Comms.GetProductsForAccount(accountId)
        Dim searchName As String = ""
        Dim friendlyName As String = ""

        ' A product string other than the three handled here leaves searchName empty, so it passes
        ' only if the account lists a product with a blank name.
        If product = "Word" Then
            searchName = "word addin"
            friendlyName = "Word"
        ElseIf product = "Core" Then
            searchName = "excel addin"
            friendlyName = "Excel"
        ElseIf product = "Shell FPC" Then
            searchName = "shell fpc"
            friendlyName = "Excel"
        End If

        If productsForAccount.Any(Function(p) p.Name.ToLower().Trim() = searchName) Then

            Try
                Dim productList = New List(Of String) From {
                        product
                    }

                Dim availableProducts As List(Of String)

                ' Shell FPC uses its own server path and local subfolder. Every other product goes
                ' through the general downloader with a one-item list.
                If product <> "Shell FPC" Then
                    availableProducts = UpdateManager.DownloadLatestUpdates(productList)
                Else
                    availableProducts = UpdateManager.DownloadLatestUpdatesForShellFpc()
                End If

                result = True

                ' The restart prompt appears only when at least one new version folder was
                ' downloaded.
                If availableProducts.Count > 0 Then
                    MsgBox(String.Format("Successfully downloaded updates. Please restart {0} to avail updates.", friendlyName))
                End If
            Catch ex As Exception
                msg = "There was a problem downloading updates. Please try again later."
            End Try
        Else
            msg = "You are not authorized to use this addin. Please contact Evrinix support."
        End If

        Return result
    End Function
End Class
