Imports System.IO
Imports System.io.Directory
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Net
Imports System.Threading



''' <summary>
''' The form installs a mod archive into the game's data folder under %APPDATA%\.minecraft, backs
''' that folder up to zip files, and restores it from them. Long file and network work runs on
''' separate threads, and each UI change from those threads goes through Me.Invoke.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Every path below, except the backup folder, is built from the roaming application-data
    ''' folder of the current user.
    ''' </summary>
    Dim appdata As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    ''' <summary>
    ''' The game jar is extracted, then overwritten by the repacked copy, and is also edited in
    ''' place as a zip by AuxFixDelete and AuxFixAdd.
    ''' </summary>
    Dim jarPath As String = appdata & "\.minecraft\bin\minecraft.jar"
    ''' <summary>
    ''' The jar is unpacked here. This folder is also the source that Installer zips back into
    ''' jarNewPath, so anything copied into it ends up in the new jar.
    ''' </summary>
    Dim savePath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_jar\"
    ''' <summary>
    ''' The repacked jar is written outside savePath, so CreateZip never tries to add the file it is
    ''' writing.
    ''' </summary>
    Dim jarNewPath As String = appdata & "\.minecraft\bin\backups\temp\minecraft.jar"
    ''' <summary>
    ''' Installer deletes this folder after extraction, so the repacked jar carries no META-INF
    ''' entries from the original jar.
    ''' </summary>
    Dim Metainf As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_jar\META-INF"
    ''' <summary>
    ''' The forgeversion archive and the mod zip are both extracted here. Their class, mods,
    ''' resources and minecraft subfolders are then routed to the four destinations below.
    ''' </summary>
    Dim modPath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_mod\"
    Dim classPath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_mod\class\"
    Dim modsPath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_mod\mods\"
    Dim resPath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_mod\resources\"
    Dim minecraftPath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_mod\minecraft\"
    ''' <summary>
    ''' This is the same folder as savePath, so class files copied here are merged straight into the
    ''' extracted jar tree.
    ''' </summary>
    Dim class1Path As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_jar\"
    Dim res1Path As String = appdata & "\.minecraft\resources\"
    Dim mods1Path As String = appdata & "\.minecraft\mods\"
    ''' <summary>
    ''' This is the game data root. Backups zip all of it, restores extract over it, and the mod's
    ''' minecraft subfolder is copied into it.
    ''' </summary>
    Dim minecraft1Path As String = appdata & "\.minecraft\"
    Dim configPath As String = appdata & "\.minecraft\config\"
    Dim minecraftBackup As String = "C:\Minecraft_Backup"
    ''' <summary>
    ''' Set to True when a backup or install thread starts. Only install_complete, install_error's
    ''' callers and FormClosing reset it, and FormClosing reads it to decide whether to block
    ''' closing.
    ''' </summary>
    Dim threadwork As Boolean
    ''' <summary>
    ''' Holds the whitespace-separated tokens of the downloaded version file. Index 0 is compared
    ''' with version, 1 is the update page, 2 is the mod version, and the optional 3 is the
    ''' forgeversion file path.
    ''' </summary>
    Dim versionFields() As String
    Dim version_info As String
    Dim modVersion_Installed As String
    Dim modVersion_new As String
    Dim webpage As String = "http://www.minecraftforum.net/topic/334760-132smpssplan-team-fortress-2-teleporter-sentry-dispenser/"
    Dim modIs As String = "Team Fortress 2"
    ''' <summary>
    ''' BackgroundWorker1 downloads this text file, and Timer1_Tick parses its contents.
    ''' </summary>
    Dim aboutdownload As String = "http://www.modhost.example/mods/1.4.2/TF2Mod1.4.2.txt" 'file you download to check version
    Dim mod_download As String = "http://www.modhost.example/mods/1.4.2/TF2Mod1.4.2.zip"
    ''' <summary>
    ''' This is the cached mod zip. The file at modtemp &amp; ".txt" records which mod version the
    ''' cache belongs to, and Timer1_Tick deletes the cache when that version changes.
    ''' </summary>
    Dim modtemp As String = appdata & "\brivanor\mod_temp\TF2Mod1.4.2.zip"
    ''' <summary>
    ''' This is compared with the first token of the version file. Any other value triggers the
    ''' update prompt.
    ''' </summary>
    Dim version As String = "v1"
    Dim msgboxname As String = modIs & " Mod Installed"
    Dim minecraftversion As String = " for Minecraft 1.4.2"
    Dim backupname As String = "Before Installing " & modIs

    ''' <summary>
    ''' Pressing OK cancels the close. Pressing Cancel clears threadwork and calls Close again,
    ''' which re-enters this handler with threadwork False, so the form closes.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If threadwork = True Then
            Dim Result As MsgBoxResult = MsgBox("Please wait until installation finishes.", MsgBoxStyle.OkCancel)
            If Result = MsgBoxResult.Cancel Then
                threadwork = False
                Me.Close()
            ElseIf Result = MsgBoxResult.Ok Then
                e.Cancel = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' On startup the form checks for the jar, starts the version check, and clears temp folders
    ''' left by an earlier run.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If My.Computer.FileSystem.FileExists(jarPath) = False Then
            MsgBox("Minecraft.jar file could not be found! Please run minecraft, log in and then use the installer.")
            Me.Close()
        End If

        ' The IsBusy guard stops RunWorkerAsync from throwing if the worker is already running.
        If BackgroundWorker1.IsBusy = False Then
            BackgroundWorker1.RunWorkerAsync()
        End If

        ' tempclear runs on its own thread so that deleting large temp trees does not hold up the
        ' form.
        Dim thread As New Threading.Thread(AddressOf tempclear)

        thread.Start()

    End Sub


#Region "Download ICSharpCode.SharpZipLib.dll"
    ''' <summary>
    ''' Downloads the zip library next to the working directory only if it is missing, then restarts
    ''' the application. A failure shows instructions for getting the file by hand instead of
    ''' throwing.
    ''' </summary>
    Sub SharpDownloadCheck()
        Try
            If My.Computer.FileSystem.FileExists(System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll") = False Then

                _Downloader = New WebFileDownloader
                _Downloader.DownloadFileWithProgress("https://files.modhost.example/req/ICSharpCode.SharpZipLib.dll", System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll")

                ' The restart lets the next run load the library from disk. The zip types are only
                ' resolved when a method that uses them first runs.
                Application.Restart()

            End If
        Catch ex As Exception
            MsgBox("Installer cannot download file for resource extracting. Please either restart the installer and try again or run the installer as administrator or download the file manually and place it next to the installer." & vbNewLine & _
                   " To download manually open this link in web browser https://files.modhost.example/req/ICSharpCode.SharpZipLib.dll")
        End Try
    End Sub

    ''' <summary>
    ''' Each download creates a new instance here, both in SharpDownloadCheck and in Installer.
    ''' </summary>
    Private WithEvents _Downloader As WebFileDownloader
    ''' <summary>
    ''' Cached prerequisite archives are kept here. forgeversion stays Nothing until Timer1_Tick
    ''' reads a fourth token from the version file.
    ''' </summary>
    Dim forgetouse As String = appdata & "\brivanor\mod_prerequisites\"
    Dim forgeversion As String
    ''' <summary>
    ''' Installer appends forgeversion to this base to form the download address.
    ''' </summary>
    Dim forgetodownload As String = "http://www.modhost.example/requisites/1.4.2/"
#End Region

#Region "Install Mod"

    ''' <summary>
    ''' Puts the zip library on disk before InstallMod runs, first from embedded resources and, if
    ''' that throws, by downloading it. InstallMod is called either way.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click

        Try
            If My.Computer.FileSystem.FileExists(System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll") = False Then

                ResourcesExtract.SaveToDisk("ICSharpCode.SharpZipLib.dll", System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll")
                Me.Refresh()

            End If
        Catch ex As Exception
            SharpDownloadCheck()
        End Try
        InstallMod()
    End Sub

    ''' <summary>
    ''' Both answers end in Installer. Yes goes through the backup thread, which chains to
    ''' callInstaller through backup_done. No calls callInstaller directly.
    ''' </summary>
    Private Sub InstallMod()

        Try

            Dim Result As MsgBoxResult = MsgBox("Backup Minecraft before installing?", MsgBoxStyle.YesNo)

            If Result = MsgBoxResult.Yes Then
                Label2.Visible = True
                Label2.Text = "Backing Up Minecraft.."

                threadwork = True
                Dim thread As New Threading.Thread(AddressOf backup)
                thread.Start()

            ElseIf Result = MsgBoxResult.No Then
                Label2.Visible = True
                Label2.Text = "Installing Mod.."

                callInstaller()

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' This must run on the UI thread because it shows ProgressBar1. InstallMod calls it there
    ''' directly, and backup_done reaches it through Invoke.
    ''' </summary>
    Sub callInstaller()
        Try
            threadwork = True
            ProgressBar1.Visible = True
            Dim thread As New Threading.Thread(AddressOf Installer)
            thread.Start()
        Catch ex As Exception

        End Try

    End Sub

#End Region
#Region "Backup MC"
    ''' <summary>
    ''' Runs on a worker thread and zips the whole game folder into a timestamped file in the backup
    ''' folder. When it finishes, it hands off to the installer on the UI thread.
    ''' </summary>
    Sub backup()

        ' Literal strings are interned, so every backup call locks the same object and two backups
        ' cannot run at once.
        SyncLock "runner"
            Try
                MsgBox("Depending on how many world saves you have and how big they are the backup might take a while. Please be Patient!")

                If Not System.IO.Directory.Exists("C:\Minecraft_Backup\") Then
                    System.IO.Directory.CreateDirectory("C:\Minecraft_Backup\")
                End If

                Me.Invoke(New MethodInvoker(AddressOf backup_pack))
                Dim today As String = Format(Now, "dd-MM-yyyy")
                ' "Hmm" gives the hour without padding, followed by two-digit minutes. For
                ' example, 9:05 gives "905" and 14:30 gives "1430".
                Dim time As String = Format(Now, "Hmm")

                Dim todaynow As String = today & "@" & time

                Me.Invoke(New MethodInvoker(AddressOf backup_removetga))
                ' Dir returns an empty string when nothing matches. Kill then deletes every .tga
                ' screenshot from the game folder itself, so they are left out of the backup.
                If Dir(appdata & "\.minecraft\screenshots\" & "*.tga") <> "" Then Kill(appdata & "\.minecraft\screenshots\" & "*.tga")

                Dim backuppath As String = "C:\Minecraft_Backup\" & todaynow & " (" & backupname & ").zip"

                Me.Invoke(New MethodInvoker(AddressOf backup_compressing))
                Dim fz As New FastZip()
                ' The True argument makes the zip recurse into subfolders, and the empty filter
                ' includes every file.
                fz.CreateZip(backuppath, minecraft1Path, True, "")
                MsgBox("A backup of your Minecraft has been created." & vbNewLine & vbNewLine & "It can be found by going to C:\Minecraft_Backup")

                ' Installation starts only after a successful backup. The error path below clears
                ' threadwork and does not install.
                Me.Invoke(New MethodInvoker(AddressOf backup_done))
            Catch ex As Exception
                threadwork = False
                Me.Invoke(New MethodInvoker(AddressOf install_error))
                MsgBox(ex.Message)
            End Try

        End SyncLock
    End Sub
    Private Sub backup_pack()
        Label2.Text = "packing backup files"
    End Sub
    Private Sub backup_removetga()
        Label2.Text = "removing tga files"
    End Sub
    Private Sub backup_compressing()
        Label2.Text = "compressing backup files"
    End Sub
    Private Sub backup_done()
        callInstaller()
    End Sub
#End Region
#Region "Main Installer"

    ''' <summary>
    ''' This cached class file is written into the jar as the entry "aux.class" after repacking.
    ''' AuxFixAdd deletes it on failure so that the next run downloads it again.
    ''' </summary>
    Private auxpath As String = appdata & "\brivanor\mod_prerequisites\AuxFix\aux4.class"

    ''' <summary>
    ''' This is the install sequence. It fetches prerequisites and the mod zip, strips aux.class
    ''' from the jar, and unpacks the jar. It then merges the extracted archives' class files into
    ''' the jar tree and copies the mods, resources and minecraft folders into the game folders.
    ''' Finally it repacks and replaces the jar, re-adds aux.class, and deletes the temp folders.
    ''' Any exception goes to the cleanup in the outer Catch.
    ''' </summary>
    Public Sub Installer()

        ' A separate interned lock object from backup's, so only one install runs at a time.
        SyncLock "runner2"
            Try

                Me.Invoke(New MethodInvoker(AddressOf install_clear))

                Me.Invoke(New MethodInvoker(AddressOf install_loadpackage))

#Region "Download package files"

                If My.Computer.FileSystem.FileExists(auxpath) = False Then

                    If My.Computer.FileSystem.DirectoryExists(appdata & "\brivanor\mod_prerequisites\AuxFix\") = False Then
                        My.Computer.FileSystem.CreateDirectory(appdata & "\brivanor\mod_prerequisites\AuxFix\")
                    End If


                    _Downloader = New WebFileDownloader
                    _Downloader.DownloadFileWithProgress("http://www.modhost.example/requisites/vital/aux4.class", auxpath)

                End If

                ' In VB, comparing a String with Nothing treats Nothing as an empty string, so
                ' this block is skipped both before the version check fills forgeversion and when
                ' it is empty.
                If forgeversion <> Nothing Then

                    If My.Computer.FileSystem.DirectoryExists(forgetouse) = False Then
                        My.Computer.FileSystem.CreateDirectory(forgetouse)

                    End If

                    If My.Computer.FileSystem.FileExists(forgetouse & forgeversion) = False Then
                        _Downloader = New WebFileDownloader
                        _Downloader.DownloadFileWithProgress(forgetodownload & forgeversion, forgetouse & forgeversion)

                    End If

                End If

                If My.Computer.FileSystem.FileExists(modtemp) = False Then

                    ' The arguments show a progress dialog, set a 2000 ms connection timeout and
                    ' overwrite any existing file. The download happens only when the cache is
                    ' missing, for example after Timer1_Tick deleted it because of a version
                    ' change.
                    My.Computer.Network.DownloadFile(mod_download, modtemp, "", "", True, 2000, True)

                End If

#End Region

                Me.Invoke(New MethodInvoker(AddressOf install_extract))

                ' "aux" is a reserved device name on Windows, so an aux.class file cannot be
                ' created on disk. The entry is therefore removed from the jar before extraction
                ' and written back directly into the zip by AuxFixAdd.
                AuxFixDelete()

                'extract minecraft.jar stuff
                If My.Computer.FileSystem.FileExists(jarPath) Then
                    Dim fz As New FastZip()
                    fz.ExtractZip(jarPath, savePath, "")
                Else
                    ' If the jar has disappeared, the method returns here with no further steps.
                    Exit Sub
                End If

                Me.Invoke(New MethodInvoker(AddressOf install_check))

                If My.Computer.FileSystem.DirectoryExists(Metainf) Then
                    My.Computer.FileSystem.DeleteDirectory(Metainf, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If

                Me.Invoke(New MethodInvoker(AddressOf install_create))
                ' If the extracted jar already contains fmlversion.properties, the forgeversion
                ' archive is not extracted. When forgeversion is empty, the combined path is just
                ' the folder, so FileExists returns False and this is skipped too.
                If My.Computer.FileSystem.FileExists(savePath & "fmlversion.properties") = False Then
                    If My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then

                        Dim fz As New FastZip()
                        fz.ExtractZip(forgetouse & forgeversion, modPath, "")

                    End If

                End If

                'extract mod.zip to folders
                If My.Computer.FileSystem.FileExists(modtemp) Then

                    Dim fz As New FastZip()
                    ' The mod zip is extracted after the forgeversion archive into the same
                    ' modPath, so both contribute to the class, mods, resources and minecraft
                    ' subfolders.
                    fz.ExtractZip(modtemp, modPath, "")

                End If

#Region "change jar"

                'copy class to minecraft package
                If My.Computer.FileSystem.DirectoryExists(classPath) Then

                    Dim dir As New DirectoryInfo(classPath)
                    Dim file1 As FileSystemInfo
                    Dim filename As String

                    ' Only top-level entries are enumerated. Files are copied with overwrite, and
                    ' subfolders are copied whole by CopyDirectory, which merges them into any
                    ' existing folder and overwrites files.
                    For Each file1 In dir.GetFileSystemInfos()
                        filename = System.IO.Path.Combine(class1Path, file1.Name)
                        If TypeOf file1 Is IO.FileInfo Then
                            File.Copy(file1.FullName, filename, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(file1.FullName, filename, True)
                        End If
                    Next

                End If

#End Region

                'force create mods folder if it does not exist
                Me.Invoke(New MethodInvoker(AddressOf install_movingmods))
                ' The folder is created here because File.Copy below cannot create a missing
                ' destination folder.
                If My.Computer.FileSystem.DirectoryExists(mods1Path) = False Then
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                End If

#Region "Move Files to minecraft folder"

                'copy mods to .minecraft\mods
                Me.Invoke(New MethodInvoker(AddressOf install_forge))
                If My.Computer.FileSystem.DirectoryExists(modsPath) Then

                    Dim dir3 As New DirectoryInfo(modsPath)
                    Dim file3 As FileSystemInfo
                    Dim filename3 As String

                    For Each file3 In dir3.GetFileSystemInfos()
                        filename3 = System.IO.Path.Combine(mods1Path, file3.Name)
                        If TypeOf file3 Is IO.FileInfo Then
                            File.Copy(file3.FullName, filename3, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(file3.FullName, filename3, True)
                        End If
                    Next

                End If

                'copy resources to .minecraft\resources
                Me.Invoke(New MethodInvoker(AddressOf install_movingres))

                If My.Computer.FileSystem.DirectoryExists(resPath) Then

                    Dim dir2 As New DirectoryInfo(resPath)

                    ' This runs only when the mod supplies a resources folder. The same applies to
                    ' install_movingmc2 below.
                    Me.Invoke(New MethodInvoker(AddressOf install_movingres2))

                    Dim file2 As FileSystemInfo
                    Dim filename2 As String

                    For Each file2 In dir2.GetFileSystemInfos()
                        filename2 = System.IO.Path.Combine(res1Path, file2.Name)
                        If TypeOf file2 Is IO.FileInfo Then
                            File.Copy(file2.FullName, filename2, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(file2.FullName, filename2, True)
                        End If
                    Next

                End If

                'Copy minecraft folders
                Me.Invoke(New MethodInvoker(AddressOf install_movingmc))

                If My.Computer.FileSystem.DirectoryExists(minecraftPath) Then

                    Dim dir4 As New DirectoryInfo(minecraftPath)

                    Me.Invoke(New MethodInvoker(AddressOf install_movingmc2))

                    Dim file4 As FileSystemInfo
                    Dim filename4 As String

                    For Each file4 In dir4.GetFileSystemInfos()
                        filename4 = System.IO.Path.Combine(minecraft1Path, file4.Name)
                        If TypeOf file4 Is IO.FileInfo Then
                            File.Copy(file4.FullName, filename4, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(file4.FullName, filename4, True)
                        End If
                    Next

                End If

#End Region

                'compress into jar

                Me.Invoke(New MethodInvoker(AddressOf install_compressing)) 'progress bar

                Me.Invoke(New MethodInvoker(AddressOf install_compressing2)) 'progress bar

                Dim fz2 As New FastZip()
                ' The extracted tree, now holding the mod's class files and no META-INF, is zipped
                ' recursively into the new jar.
                fz2.CreateZip(jarNewPath, savePath, True, "")

                Me.Invoke(New MethodInvoker(AddressOf install_finishing)) 'progress bar

                Me.Invoke(New MethodInvoker(AddressOf install_finishing2)) 'progress bar

                'copy to default jar location
                My.Computer.FileSystem.CopyFile(jarNewPath, jarPath, True)

                Me.Invoke(New MethodInvoker(AddressOf install_remove)) 'progress bar

                ' If AuxFixAdd fails it rethrows, so the temp deletes below are skipped and the
                ' outer Catch starts tempclear instead.
                AuxFixAdd()

                'delete temp files
                My.Computer.FileSystem.DeleteDirectory(savePath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Me.Invoke(New MethodInvoker(AddressOf install_remove2)) 'progress bar

                ' The extracted archives are deleted. Together with the two neighbouring deletes,
                ' this removes every temp path that tempclear checks.
                My.Computer.FileSystem.DeleteDirectory(modPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Me.Invoke(New MethodInvoker(AddressOf install_remove3)) 'progress bar

                My.Computer.FileSystem.DeleteFile(jarNewPath)
                Me.Invoke(New MethodInvoker(AddressOf install_remove4)) 'progress bar

                MsgBox(msgboxname)

                Me.Invoke(New MethodInvoker(AddressOf install_complete))
            Catch ex As Exception
                ' Cleanup after any failure. It deletes the cached mod zip, the forgeversion
                ' archive and the version marker so the next attempt downloads them again, checks
                ' for the zip library, clears temp folders on another thread, and shows the error.
                ' The inner Catch swallows errors raised during cleanup.
                Try
                    threadwork = False
                    Me.Invoke(New MethodInvoker(AddressOf install_error))

                    If My.Computer.FileSystem.FileExists(modtemp) Then My.Computer.FileSystem.DeleteFile(modtemp)
                    If My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then My.Computer.FileSystem.DeleteFile(forgetouse & forgeversion)

                    If My.Computer.FileSystem.FileExists(modtemp & ".txt") Then My.Computer.FileSystem.DeleteFile(modtemp & ".txt")

                    SharpDownloadCheck()

                    Dim thread As New Threading.Thread(AddressOf tempclear)
                    thread.Start()

                    MsgBox(ex.Message)

                Catch ex1 As Exception

                End Try
            End Try
        End SyncLock

    End Sub
    Private Sub install_clear()
        ProgressBar1.Value = 2
        Label2.Text = "clearing check"
    End Sub
    ''' <summary>
    ''' This is the only place a successful install clears threadwork, which lets the form close
    ''' without a prompt.
    ''' </summary>
    Private Sub install_complete()
        Label2.Text = " "
        ProgressBar1.Visible = False
        Label2.Visible = False

        threadwork = False
    End Sub
    ''' <summary>
    ''' Only hides the progress UI. Callers clear threadwork themselves before invoking it.
    ''' </summary>
    Private Sub install_error()
        ProgressBar1.Visible = False
        Label2.Visible = False
    End Sub
    Private Sub install_loadpackage()
        ProgressBar1.Value = 6
        Label2.Text = "loading package"
    End Sub
    Private Sub install_extract()
        ProgressBar1.Value = 10
        Label2.Text = "extracting resources"
    End Sub
    Private Sub install_check()
        ProgressBar1.Value = 15
        Label2.Text = "check META-INF"
    End Sub
    Private Sub install_create()
        ProgressBar1.Value = 22
        Label2.Text = "adding resources"
    End Sub
    Private Sub install_movingmods()
        ProgressBar1.Value = 29
        Label2.Text = "adding class files"
    End Sub
    Private Sub install_forge()
        ProgressBar1.Value = 33
    End Sub
    Private Sub install_movingres()
        ProgressBar1.Value = 37
        Label2.Text = "adding resources"
    End Sub
    Private Sub install_movingres2()
        ProgressBar1.Value = 39
    End Sub
    Private Sub install_movingmc()
        ProgressBar1.Value = 45
        Label2.Text = "doing more stuff"
    End Sub
    Private Sub install_movingmc2()
        ProgressBar1.Value = 50
    End Sub
    Private Sub install_compressing()
        ProgressBar1.Value = 56
        Label2.Text = "adding resources.."
    End Sub
    Private Sub install_compressing2()
        ProgressBar1.Value = 60
    End Sub
    Private Sub install_finishing()
        ProgressBar1.Value = 69
        Label2.Text = "finishing.."
    End Sub
    Private Sub install_finishing2()
        ProgressBar1.Value = 72
    End Sub
    Private Sub install_remove()
        ProgressBar1.Value = 78
        Label2.Text = "almost done.."
    End Sub
    Private Sub install_remove2()
        ProgressBar1.Value = 89
        Label2.Text = "removing temp files"
    End Sub
    Private Sub install_remove3()
        ProgressBar1.Value = 94
    End Sub
    Private Sub install_remove4()
        ProgressBar1.Value = 100
        Label2.Text = "installed"
    End Sub
#End Region

    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click
        Process.Start(webpage)
    End Sub

    ''' <summary>
    ''' Deletes the two extraction folders and the repacked jar if they exist. It is started on
    ''' startup and after a failed install.
    ''' </summary>
    Private Sub tempclear()
        If My.Computer.FileSystem.DirectoryExists(savePath) Then My.Computer.FileSystem.DeleteDirectory(savePath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        If My.Computer.FileSystem.DirectoryExists(modPath) Then My.Computer.FileSystem.DeleteDirectory(modPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        If My.Computer.FileSystem.FileExists(jarNewPath) Then My.Computer.FileSystem.DeleteFile(jarNewPath)
    End Sub

#Region "Restore"
    ''' <summary>
    ''' Restores by extracting the chosen backup zip over the game folder. The mods folder is
    ''' emptied first, so mods added since the backup do not remain. Other files that are not in the
    ''' zip stay as they are.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Try

            Dim Result As MsgBoxResult = MsgBox("Are you sure you wish to restore to earlier backup?", MsgBoxStyle.YesNo)

            If Result = MsgBoxResult.Yes Then

                ' The non-empty check stops the mods folder from being wiped when no backup has
                ' been selected.
                If TextBox1.Text <> "" AndAlso My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    My.Computer.FileSystem.DeleteDirectory(mods1Path, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(mods1Path)

                End If

                If TextBox1.Text = "" Then
                    MsgBox("Please select a backup before trying to restore.")
                    Exit Sub

                Else
                    Label3.Text = "Please Wait... Restoring"
                    ' Refresh repaints the label now, because the extraction below blocks the UI
                    ' thread until it finishes.
                    Label3.Refresh()

                    Label3.Text = "Please Wait... Restoring"
                    Dim fz As New FastZip()
                    fz.ExtractZip(TextBox1.Text, minecraft1Path, "")

                    Beep()
                    MsgBox("Your backup has been restored.")
                    TextBox1.Text = ""
                    Label3.Text = ""

                End If

            ElseIf Result = MsgBoxResult.No Then
                MsgBox("Restore Aborted.")

            End If

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' The backup folder path is shown only once that folder exists.
    ''' </summary>
    Private Sub TabPage2_Enter(sender As System.Object, e As System.EventArgs) Handles TabPage2.Enter
        If My.Computer.FileSystem.DirectoryExists(minecraftBackup) Then
            Label5.Text = minecraftBackup
        End If

    End Sub
    Private Sub Label5_Click(sender As System.Object, e As System.EventArgs) Handles Label5.Click

        If My.Computer.FileSystem.DirectoryExists("C:\Minecraft_Backup") Then
            Process.Start("C:\Minecraft_Backup")

        End If

    End Sub
#End Region

    ''' <summary>
    ''' Fetches the version text off the UI thread. ReportProgress passes the text to
    ''' ProgressChanged, which runs on the UI thread.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            Dim reader As String
            Dim web As New WebClient

            reader = web.DownloadString(aboutdownload) 'enter your file url here
            BackgroundWorker1.ReportProgress(100, reader) 'change 100 for percent to show at end
            BackgroundWorker1.CancelAsync()

        Catch ex As Exception
            ' If the fetch fails, the label is shown without a version number. Install is enabled
            ' only when a cached zip of at least 2 bytes exists. When no cached zip exists, a
            ' can't-connect message is shown. A cached zip of 0 or 1 bytes does neither.
            Me.Invoke(New MethodInvoker(Sub() Timer1.Enabled = False))

            Me.Invoke(New MethodInvoker(Sub() Label4.Text = modIs & " " & minecraftversion))

            If My.Computer.FileSystem.FileExists(modtemp) Then

                Dim sizeFile As FileInfo
                sizeFile = My.Computer.FileSystem.GetFileInfo(modtemp)
                If sizeFile.Length >= 2 Then

                    Me.Invoke(New MethodInvoker(AddressOf cant_connect))
                End If

            Else
                Me.Invoke(New MethodInvoker(AddressOf cant_connect2))

            End If

            BackgroundWorker1.CancelAsync()

        End Try

    End Sub
    ''' <summary>
    ''' Only stores the text and starts Timer1. Parsing happens in Timer1_Tick on the UI thread.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged

        version_info = e.UserState.ToString.Trim()

        Timer1.Enabled = True

    End Sub
    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click

        Dim ofd As New OpenFileDialog
        ofd.InitialDirectory = "C:\Minecraft_Backup\"
        ofd.Filter = "Zip Files|*.zip"
        ofd.FilterIndex = 1
        ofd.RestoreDirectory = True

        If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            TextBox1.Text = ofd.FileName
        End If

    End Sub

#Region "Version Check"
    ''' <summary>
    ''' Parses the version text once. It sets the mod and forgeversion names, manages the cached mod
    ''' zip against the version marker, enables install, and offers an update page when the
    ''' installer version differs.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            If version_info <> Nothing Then

                ' The timer is disabled before parsing, so this block runs once per download.
                Timer1.Enabled = False
                ' Splitting with no separator characters splits on whitespace, and
                ' RemoveEmptyEntries drops repeated spaces. For example, "v1 page 3.2
                ' req/file.zip" gives four fields, and GetFileName turns the fourth into
                ' "file.zip". With fewer than three fields, versionFields(2) throws, and the empty
                ' Catch leaves Button1 disabled.
                versionFields = version_info.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)

                modVersion_new = versionFields(2).Trim

                If versionFields.Count > 3 Then

                    forgeversion = Path.GetFileName(versionFields(3).Trim)


                End If

                Label4.Text = modIs & " " & modVersion_new & minecraftversion

                If My.Computer.FileSystem.FileExists(modtemp) Then


                    Dim sizeFile As FileInfo
                    sizeFile = My.Computer.FileSystem.GetFileInfo(modtemp)


                    ' A cached zip of 120 bytes or less is deleted, so Installer downloads it
                    ' again.
                    If sizeFile.Length <= 120 Then

                        My.Computer.FileSystem.DeleteFile(modtemp)

                    End If

                End If

                Button1.Enabled = True

                ' The first run writes a marker holding the current version. Later runs compare
                ' against it. For example, a marker of "3.1" and a new version of "3.2" deletes
                ' the cached zip and rewrites the marker as "3.2".
                If My.Computer.FileSystem.FileExists(modtemp & ".txt") = False Then

                    My.Computer.FileSystem.WriteAllText(modtemp & ".txt", modVersion_new, False)

                ElseIf My.Computer.FileSystem.FileExists(modtemp & ".txt") Then


                    modVersion_Installed = My.Computer.FileSystem.ReadAllText(modtemp & ".txt")

                    If modVersion_Installed = modVersion_new Then

                    Else
                        If My.Computer.FileSystem.FileExists(modtemp) Then My.Computer.FileSystem.DeleteFile(modtemp)

                        My.Computer.FileSystem.WriteAllText(modtemp & ".txt", modVersion_new, False)

                    End If

                End If


                If versionFields(0) = "" Then
                    Exit Sub
                End If

                ' When the first field equals version, for example "v1", no prompt is shown. Any
                ' other value, such as "v2", leads to the update prompt.
                If versionFields(0) = version Then
                    Exit Sub
                End If

                Dim appAuto As MsgBoxResult = MsgBox("There is an updated installer for this mod!" & vbNewLine & "Would you like to visit installer page for download?", MsgBoxStyle.YesNo)

                If appAuto = MsgBoxResult.Yes Then
                    Try
                        Dim updateUri As Uri = Nothing
                        ' The second field is opened only if it parses as an absolute http or
                        ' https address.
                        If Uri.TryCreate(versionFields(1).Trim, UriKind.Absolute, updateUri) AndAlso (updateUri.Scheme = Uri.UriSchemeHttp OrElse updateUri.Scheme = Uri.UriSchemeHttps) Then
                            Process.Start(updateUri.AbsoluteUri)
                        End If
                    Catch ex As Exception
                        'nothing
                    End Try

                    My.Computer.FileSystem.DeleteFile(modtemp)

                End If


            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub Button5_Click(sender As System.Object, e As System.EventArgs) Handles Button5.Click
        Try
            Process.Start(minecraft1Path)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the cached downloads and the version marker, downloads the zip library if it is
    ''' missing, and restarts. After the restart, the version check and downloads start fresh.
    ''' </summary>
    Private Sub Button6_Click(sender As System.Object, e As System.EventArgs) Handles Button6.Click
        Try
            If My.Computer.FileSystem.FileExists(modtemp) Then My.Computer.FileSystem.DeleteFile(modtemp)
            If My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then My.Computer.FileSystem.DeleteFile(forgetouse & forgeversion)

            If My.Computer.FileSystem.FileExists(modtemp & ".txt") Then My.Computer.FileSystem.DeleteFile(modtemp & ".txt")

            If My.Computer.FileSystem.FileExists(System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll") = False Then
                My.Computer.Network.DownloadFile("https://files.modhost.example/req/ICSharpCode.SharpZipLib.dll", System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll", "", "", True, 2000, True)
            End If

            MsgBox("Reset Complete - Restart Installer")
            Application.Restart()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#Region "Clear functions"
    ''' <summary>
    ''' Both branches leave an empty mods folder. If the folder does not exist, it is simply
    ''' created.
    ''' </summary>
    Private Sub Button7_Click(sender As System.Object, e As System.EventArgs) Handles Button7.Click
        Try
            Dim click0 As DialogResult = MessageBox.Show("Clear all mods in the mods folder?", "Delete Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If click0 = DialogResult.Yes Then


                If My.Computer.FileSystem.DirectoryExists(mods1Path) = False Then

                    My.Computer.FileSystem.CreateDirectory(mods1Path)

                Else

                    My.Computer.FileSystem.DeleteDirectory(mods1Path, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(mods1Path)

                End If

                MsgBox("Mods Folder Cleared")

            Else
                Exit Sub
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works like Button7_Click, but on the config folder.
    ''' </summary>
    Private Sub Button8_Click(sender As System.Object, e As System.EventArgs) Handles Button8.Click
        Try
            Dim click0 As DialogResult = MessageBox.Show("Clear all config files in the config folder?", "Delete Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If click0 = DialogResult.Yes Then


                If My.Computer.FileSystem.DirectoryExists(configPath) = False Then

                    My.Computer.FileSystem.CreateDirectory(configPath)

                Else

                    My.Computer.FileSystem.DeleteDirectory(configPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(configPath)

                End If

                MsgBox("Config Folder Cleared")

            Else
                Exit Sub
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region
#Region "AuxFix"
    ''' <summary>
    ''' Opens the jar as a zip and rewrites it without the aux.class entry. Any failure is swallowed
    ''' after closing the file, so installation continues.
    ''' </summary>
    Private Sub AuxFixDelete()
        Dim zf1 As ICSharpCode.SharpZipLib.Zip.ZipFile = Nothing
        Try
            zf1 = New ICSharpCode.SharpZipLib.Zip.ZipFile(jarPath)
            zf1.BeginUpdate()
            zf1.Delete("aux.class")
            zf1.CommitUpdate()
            zf1.Close()
        Catch ex As Exception
            If zf1 IsNot Nothing Then zf1.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the cached aux file into the jar under the entry name "aux.class". On failure it
    ''' closes the zip, tells the user to close the game, deletes the cache so it is downloaded
    ''' again, and rethrows to Installer's Catch.
    ''' </summary>
    Private Sub AuxFixAdd()

        Dim zf1 As ICSharpCode.SharpZipLib.Zip.ZipFile = Nothing
        Try

            zf1 = New ICSharpCode.SharpZipLib.Zip.ZipFile(jarPath)
            zf1.BeginUpdate()
            zf1.Add(auxpath, "aux.class")
            zf1.CommitUpdate()
            zf1.Close()

        Catch ex As Exception
            If zf1 IsNot Nothing Then zf1.Close()
            MsgBox("Cannot add aux.class! Please make sure minecraft is closed the try installing again!!")
            If My.Computer.FileSystem.FileExists(auxpath) Then My.Computer.FileSystem.DeleteFile(auxpath)
            Throw
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Lets the user install from the cached zip when the version file could not be fetched.
    ''' </summary>
    Private Sub cant_connect()
        Button1.Enabled = True
    End Sub
    Private Sub cant_connect2()
        Label2.Visible = True
        Label2.Text = "can't connect to download site"
    End Sub
End Class
