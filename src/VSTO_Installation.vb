' Locates the Office add-in deployment utility VSTOInstaller.exe and runs it to install an Excel,
' Word or Shell FPC add-in from a manifest. Each Install_ entry point tries four folder searches
' in a fixed order. It hands the first path found to the matching TryInstall function. That
' function runs the installer synchronously, then starts a background task that watches for a new
' AppData folder to confirm the install. Activity is logged through Server_Comms at start, on
' success and on timeout, and the user is asked to restart the Office app if it was running during
' installation.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading


''' <summary>
''' The module holds no state of its own. The only value carried between steps is the AppData folder
''' count taken before the installer runs.
''' </summary>
Public Module VSTO_Installation

#Region "Installation"
    'Executes download and installation of Evrinix for Excel
    Public Sub Install_Excel(Optional manifestPath As String = Nothing, Optional silent As Boolean = False)
        ' The searches run lazily: each Search function is called only when the previous
        ' TryInstallExcel returned False, which happens only for a Nothing path. The order is the
        ' native Common Files VSTO folder, the x86 VSTO folder, then the full Common Files trees.
        ' A found installer ends the chain even if the install later fails, because
        ' TryInstallExcel returns True as soon as a path exists.
        If Not TryInstallExcel(SearchVSTO10(), manifestPath, silent) Then
            If Not TryInstallExcel(SearchVSTO10_X86(), manifestPath, silent) Then
                If Not TryInstallExcel(SearchProgramFiles(), manifestPath, silent) Then
                    If Not TryInstallExcel(SearchProgramFiles_X86(), manifestPath, silent) Then
                        ' Reached only when all four searches returned Nothing.
                        MsgBox("Windows utility VSTOInstaller.exe not found." & vbCr & vbCr &
                          "Contact support or email support@addins.example for the manual installation files.", vbExclamation, "Cannot Install")
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same search chain as Install_Excel, ending in TryInstallWord, so a found installer uses the
    ''' Word manifest by default.
    ''' </summary>
    Public Sub Install_Word(Optional manifestPath As String = Nothing, Optional silent As Boolean = False)
        If Not TryInstallWord(SearchVSTO10(), manifestPath, silent) Then
            If Not TryInstallWord(SearchVSTO10_X86(), manifestPath, silent) Then
                If Not TryInstallWord(SearchProgramFiles(), manifestPath, silent) Then
                    If Not TryInstallWord(SearchProgramFiles_X86(), manifestPath, silent) Then
                        MsgBox("Windows utility VSTOInstaller.exe not found." & vbCr & vbCr &
                          "Contact support or email support@addins.example for the manual installation files.", vbExclamation, "Cannot Install")
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same search chain as Install_Excel, ending in TryInstallShellFpc.
    ''' </summary>
    Public Sub Install_ShellFpc(Optional manifestPath As String = Nothing, Optional silent As Boolean = False)
        If Not TryInstallShellFpc(SearchVSTO10(), manifestPath, silent) Then
            If Not TryInstallShellFpc(SearchVSTO10_X86(), manifestPath, silent) Then
                If Not TryInstallShellFpc(SearchProgramFiles(), manifestPath, silent) Then
                    If Not TryInstallShellFpc(SearchProgramFiles_X86(), manifestPath, silent) Then
                        MsgBox("Windows utility VSTOInstaller.exe not found." & vbCr & vbCr &
                          "Contact support or email support@addins.example for the manual installation files.", vbExclamation, "Cannot Install")
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' GetActiveObject looks up a registered running instance by ProgID and throws when none is
    ''' registered, so the Catch turns "not running" into False rather than an error.
    ''' </summary>
    Public Function IsWordRunning() As Boolean
        Try
            Dim wordApp As Object = Marshal.GetActiveObject("Word.Application")
            Return wordApp IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as IsWordRunning, for Excel. It is used both in the success log text and to
    ''' decide on the restart prompt.
    ''' </summary>
    Public Function IsExcelRunning() As Boolean
        Try
            Dim excelApp As Object = Marshal.GetActiveObject("Excel.Application")
            Return excelApp IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns False only when InstallerExePath is Nothing, letting Install_Excel try the next
    ''' search. With a path it returns True after the installer exits, whatever the installer's exit
    ''' code. Success is judged later, off the calling thread.
    ''' </summary>
    Public Function TryInstallExcel(InstallerExePath As String, manifestPath As String, silent As Boolean) As Boolean
        If InstallerExePath IsNot Nothing Then
            ' Captured before the installer runs. The background check treats any later count
            ' above this as proof the add-in landed; for example, 12 before and 13 after counts as
            ' success.
            Dim installDirCount As Integer = Utilities.CountDirectoriesInAppData()
            Dim installCommand As String = "/install "
            ' Nothing selects the built-in default manifest address. Any other value is passed to
            ' the installer in quotes, so a path with spaces stays one argument.
            If manifestPath Is Nothing Then
                installCommand &= "https://downloads.addins.example/core/Addin-Core.vsto"
            Else
                installCommand &= $"""{manifestPath}"""
            End If
            ' For example, manifestPath C:\a b\x.vsto with silent set gives the arguments /install
            ' "C:\a b\x.vsto" /silent.
            If silent = True Then
                installCommand &= " /silent"
            End If

            Server_Comms.LogActivity("Installation - Excel", "Initializing")

            ' UseShellExecute must be False for the Redirect settings to be allowed, and
            ' CreateNoWindow keeps the installer's console hidden.
            Dim startInfo As New ProcessStartInfo() With {
                .FileName = InstallerExePath,
                .Arguments = installCommand,
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True
                }

            Dim installerProcess As Process = Process.Start(startInfo)
            installerProcess.EnableRaisingEvents = True
            ' Blocks the calling thread until the installer exits, so Install_Excel does not
            ' return before that.
            installerProcess.WaitForExit()
            installerProcess.Dispose()

            ' Built with New Task and started explicitly below, so it runs on the thread pool and
            ' the function returns True without waiting for it.
            Dim verificationTask As New Task(Sub()
                                                 Try
                                                     Dim counter As Integer = 0
                                                     ' Polls every 100 ms. When installDirCount is 0 the
                                                     ' loop is skipped and success is logged at once. The
                                                     ' counter passes 100 after the 101st sleep, so the
                                                     ' wait lasts about 10.1 seconds before the timeout
                                                     ' exception.
                                                     While installDirCount > 0 AndAlso Not Utilities.CountDirectoriesInAppData() > installDirCount
                                                         Thread.Sleep(100)
                                                         counter += 1
                                                         If counter > 100 Then
                                                             ' Thrown only to jump to the Catch below, which logs
                                                             ' a timeout instead of success and shows no prompt.
                                                             Throw New Exception("Installation not detected at timeout.")
                                                         End If
                                                     End While
                                                     Server_Comms.LogActivity("Installation - Excel", "Successful" & If(IsExcelRunning(), " (with running app)", ""))
                                                     ' Checked again separately from the log line, so the
                                                     ' two calls can give different answers if Excel
                                                     ' starts or closes between them.
                                                     If IsExcelRunning() Then
                                                         MsgBox("Please close all Excel files and reopen Excel." & vbCr & vbCr &
                                                                "Installation will complete after Excel restarts.", vbInformation, "Restart Excel")
                                                     End If
                                                 Catch ex As Exception
                                                     Server_Comms.LogActivity("Installation - Excel", "Install detection timeout.")
                                                 End Try
                                             End Sub)

            verificationTask.Start()
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Same flow as TryInstallExcel, with the Word manifest, Word log labels and a Word running
    ''' check for the restart prompt.
    ''' </summary>
    Public Function TryInstallWord(InstallerExePath As String, manifestPath As String, silent As Boolean) As Boolean
        If InstallerExePath IsNot Nothing Then
            Dim installDirCount As Integer = Utilities.CountDirectoriesInAppData()
            Dim installCommand As String = "/install "
            If manifestPath Is Nothing Then
                installCommand &= "https://downloads.addins.example/core/Addin-Word.vsto"
            Else
                installCommand &= $"""{manifestPath}"""
            End If
            If silent = True Then
                installCommand &= " /silent"
            End If

            Server_Comms.LogActivity("Installation - Word", "Initializing")

            Dim startInfo As New ProcessStartInfo() With {
                .FileName = InstallerExePath,
                .Arguments = installCommand,
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True
                }
            Dim installerProcess As Process = Process.Start(startInfo)
            installerProcess.EnableRaisingEvents = True
            installerProcess.WaitForExit()
            installerProcess.Dispose()

            Dim verificationTask As New Task(Sub()
                                                 Try
                                                     Dim counter As Integer = 0
                                                     ' Same 100 ms poll with a limit of about 10.1
                                                     ' seconds; a starting count of zero goes straight to
                                                     ' success.
                                                     While installDirCount > 0 AndAlso Not Utilities.CountDirectoriesInAppData() > installDirCount
                                                         Thread.Sleep(100)
                                                         counter += 1
                                                         If counter > 100 Then
                                                             Throw New Exception("Installation not detected at timeout.")
                                                         End If
                                                     End While
                                                     Server_Comms.LogActivity("Installation - Word", "Successful" & If(IsWordRunning(), " (with running app)", ""))
                                                     If IsWordRunning() Then
                                                         MsgBox("Please close all Word documents and reopen Word." & vbCr & vbCr &
                                                                "Installation will complete after Word restarts.", vbInformation, "Restart Word")
                                                     End If
                                                 Catch ex As Exception
                                                     Server_Comms.LogActivity("Installation - Word", "Install detection timeout.")
                                                 End Try
                                             End Sub)

            verificationTask.Start()
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Same flow as TryInstallExcel, with its own manifest and log label. The add-in is treated as
    ''' Excel-hosted, since the restart prompt checks for a running Excel.
    ''' </summary>
    Public Function TryInstallShellFpc(InstallerExePath As String, manifestPath As String, silent As Boolean) As Boolean
        If InstallerExePath IsNot Nothing Then
            Dim installDirCount As Integer = Utilities.CountDirectoriesInAppData()
            Dim installCommand As String = "/install "
            If manifestPath Is Nothing Then
                installCommand &= "https://downloads.addins.example/coreL/Shell%20FPC.vsto"
            Else
                ' The quotes keep a path with spaces as one argument. The default address uses %20
                ' for its space instead.
                installCommand &= $"""{manifestPath}"""
            End If
            If silent = True Then
                installCommand &= " /silent"
            End If

            Server_Comms.LogActivity("Installation - Shell FPC", "Initializing")

            Dim startInfo As New ProcessStartInfo() With {
                .FileName = InstallerExePath,
                .Arguments = installCommand,
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True
                }
            Dim installerProcess As Process = Process.Start(startInfo)
            installerProcess.EnableRaisingEvents = True
            installerProcess.WaitForExit()
            installerProcess.Dispose()

            Dim verificationTask As New Task(Sub()
                                                 Try
                                                     Dim counter As Integer = 0
                                                     While installDirCount > 0 AndAlso Not Utilities.CountDirectoriesInAppData() > installDirCount
                                                         Thread.Sleep(100)
                                                         counter += 1
                                                         If counter > 100 Then
                                                             Throw New Exception("Installation not detected at timeout.")
                                                         End If
                                                     End While
                                                     ' Unlike the Excel and Word versions, this log text
                                                     ' carries no running-app suffix.
                                                     Server_Comms.LogActivity("Installation - Shell FPC", "Successful")
                                                     If IsExcelRunning() Then
                                                         MsgBox("Please close all Excel files and reopen Excel." & vbCr & vbCr &
                                                                "Installation will complete after Excel restarts.", vbInformation, "Restart Excel")
                                                     End If
                                                 Catch ex As Exception
                                                     Server_Comms.LogActivity("Installation - Shell FPC", "Install detection timeout.")
                                                 End Try
                                             End Sub)
            verificationTask.Start()
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Searches the native Common Files VSTO folder and all its subfolders, and returns Nothing
    ''' when the folder is missing so the caller moves on.
    ''' </summary>
    Private Function SearchVSTO10() As String
        Dim vstoFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) & "\microsoft shared\VSTO"
        If Not System.IO.Directory.Exists(vstoFolder) Then Return Nothing
        Dim fileList() As String = System.IO.Directory.GetFiles(vstoFolder,
                 "*VSTOInstaller.exe", IO.SearchOption.AllDirectories)
        If fileList.Count > 0 Then
            ' Only the first match is used. The Replace strips " (x86)" from it, so a match under
            ' Common Files (x86) is turned into the same path under the non-x86 Common Files
            ' folder.
            Return fileList.First.Replace(" (x86)", "")
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same search as SearchVSTO10 but under the x86 Common Files folder, and the path is returned
    ''' unchanged.
    ''' </summary>
    Private Function SearchVSTO10_X86() As String
        Dim vstoFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86) & "\microsoft shared\VSTO"
        If Not System.IO.Directory.Exists(vstoFolder) Then Return Nothing
        Dim fileList() As String = System.IO.Directory.GetFiles(vstoFolder,
                 "*VSTOInstaller.exe", IO.SearchOption.AllDirectories)
        If fileList.Count > 0 Then
            Return fileList.First
        Else
            Return Nothing
        End If
    End Function
    Private Function SearchProgramFiles() As String
        ' There is no Exists check here, and the whole tree is searched recursively. A subfolder
        ' that can't be read falls through to the next search; any other exception from GetFiles
        ' reaches the Install_ caller.
        Dim fileList() As String
        Try
            fileList = System.IO.Directory.GetFiles(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles),
                 "*VSTOInstaller.exe", IO.SearchOption.AllDirectories)
        Catch ex As UnauthorizedAccessException
            Return Nothing
        End Try
        If fileList.Count > 0 Then
            ' As in SearchVSTO10, the first match is returned with " (x86)" removed from its path.
            Return fileList.First.Replace(" (x86)", "")
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same recursive search over the whole x86 Common Files tree. A match is returned as found,
    ''' and an unreadable subfolder gives Nothing.
    ''' </summary>
    Private Function SearchProgramFiles_X86() As String
        Dim fileList() As String
        Try
            fileList = System.IO.Directory.GetFiles(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86),
                 "*VSTOInstaller.exe", IO.SearchOption.AllDirectories)
        Catch ex As UnauthorizedAccessException
            Return Nothing
        End Try
        If fileList.Count > 0 Then
            Return fileList.First
        Else
            Return Nothing
        End If
    End Function
#End Region

End Module
