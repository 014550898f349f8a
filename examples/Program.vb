' Usage: Example.exe <server address> [product ...]
' Fetches the newest versions of the products (the default products when none are named) from the
' update server and starts their installs.
Module Program
    Sub Main(args As String())
        UpdateManager.ServerAddress = args(0)
        UpdateManager.CreateMetadataFile()
        UpdateManager.PrepareInstallDirectory()

        Dim manifests = UpdateManager.DownloadLatestUpdates(If(args.Length > 1, args.Skip(1).ToList(), Nothing))
        For Each manifest In manifests
            Console.WriteLine(manifest)
        Next
        UpdateManager.InstallUpdates(manifests)
    End Sub
End Module
