<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One test for each of the installer's jobs, then the branches they rest on.
Public Class JobTests

    ''' <summary>
    ''' Path of the game jar that the install patches.
    ''' </summary>
    Friend Shared ReadOnly Jar As String = Path.Combine(Installer.Minecraft, "bin", "minecraft.jar")
    ''' <summary>
    ''' Lists every entry name; the list is built before the archive is closed.
    ''' </summary>
    Private Shared Function Entries(zip As String) As List(Of String)
        Using archive As New ZipFile(zip)
            Return archive.Cast(Of ZipEntry).Select(Function(e) e.Name).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Answers are set before the click because a box is answered from Answers the moment it
    ''' appears; backup is the button text "Yes" or "No".
    ''' </summary>
    Friend Shared Sub Install(run As Installer, backup As String)
        run.Answers("Backup Minecraft before installing?") = backup
        run.Answers("Team Fortress 2 Mod Installed") = "OK"
        run.Click("Button1")
        run.PumpUntilMessage("Team Fortress 2 Mod Installed")
        ' Also waits for ProgressBar1 to hide, so checks run only after the form has finished its
        ' install state.
        run.Pump(Function() Not run.Find(Of ProgressBar)("ProgressBar1").Visible)
    End Sub

    <Fact>
    Public Sub StartOpensTabsOrRefusesWithoutJar()
        Using run As New Installer
            run.Show(False)
            ' Show(False) skips the version wait, since only the tab titles are checked.
            Assert.Equal({"Install", "Restore", "Options"}, run.Find(Of TabControl)("TabControl1").TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
        End Using
        Using run As New Installer
            ' Without the jar, exactly one box appears, and the form then closes or hides.
            File.Delete(Jar)
            run.Answers("Minecraft.jar") = "OK"
            Dim form = run.Show(False)
            run.Pump(Function() form.IsDisposed OrElse Not form.Visible)
            Assert.StartsWith("Minecraft.jar file could not be found!", run.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub VersionCheckShowsModVersionAndKeepsIt()
        Using run As New Installer
            ' With ModTemp present, the check is expected to write the mod version to a text file
            ' beside the cached zip's name.
            Directory.CreateDirectory(Installer.ModTemp)
            run.Show()
            ' Button1 turning on marks the end of the version check.
            run.Pump(Function() run.Find(Of Button)("Button1").Enabled)
            Assert.Equal("Team Fortress 2 1.2 for Minecraft 1.4.2", run.Find(Of Label)("Label4").Text)
            ' The version file may be written after the button is enabled, so it is awaited
            ' separately.
            run.Pump(Function() File.Exists(Installer.CachedMod & ".txt"))
            Assert.Equal("1.2", File.ReadAllText(Installer.CachedMod & ".txt"))
        End Using
    End Sub

    <Fact>
    Public Sub InstallModPatchesJarAndCopiesFiles()
        Using run As New Installer
            run.Show()
            Install(run, "No")
            Dim jarEntries = Entries(Jar)
            ' Subset(superset, subset): the names listed must all be in the jar, which may hold
            ' more.
            Assert.Subset(jarEntries.ToHashSet(), {"a.class", "TF2Mod.class", "tf2/Sentry.class", "fmlversion.properties", "forge/Forge.class", "aux.class"}.ToHashSet())
            ' The jar must hold no META-INF entries after patching.
            Assert.DoesNotContain(jarEntries, Function(e) e.StartsWith("META-INF"))
            Dim aux4 = Path.Combine(Installer.Prerequisites, "AuxFix", "aux4.class")
            ' The patched aux.class must match AuxFix/aux4.class byte for byte.
            Using patched As New ZipFile(Jar), aux = patched.GetInputStream(patched.GetEntry("aux.class")), copy As New MemoryStream
                aux.CopyTo(copy)
                Assert.Equal(File.ReadAllBytes(aux4), copy.ToArray())
            End Using
            Assert.True(File.Exists(Path.Combine(Installer.Prerequisites, "forge-1.4.2.zip")))
            For Each copied In {"mods/TF2Mod.txt", "resources/tf2/sentry.ogg", "config/TF2Mod.cfg"}
                Assert.True(File.Exists(Path.Combine(Installer.Minecraft, copied)), copied)
            Next
            ' The constructor deleted this library from Work, so a copy equal to the site's shows
            ' it was fetched again.
            Assert.Equal(File.ReadAllBytes(Path.Combine(Installer.Site, "req", "ICSharpCode.SharpZipLib.dll")), File.ReadAllBytes(Path.Combine(Installer.Work, "ICSharpCode.SharpZipLib.dll")))
        End Using
    End Sub

    <Fact>
    Public Sub BackupZipsMinecraftBeforeInstalling()
        Using run As New Installer
            ' The backup shows two more boxes, answered OK.
            run.Answers("Depending on how many world saves") = "OK"
            run.Answers("A backup of your Minecraft has been created.") = "OK"
            run.Show()
            Install(run, "Yes")
            Dim backup = Directory.GetFiles(Installer.Backups).Single()
            ' Name: three dash-separated number groups, "@" with a three- or four-digit time, then
            ' the fixed suffix.
            Assert.Matches("\d\d-\d\d-\d{4}@\d{3,4} \(Before Installing Team Fortress 2\)\.zip$", backup)
            Dim backedUp = Entries(backup)
            Assert.Subset(backedUp.ToHashSet(), {"bin/minecraft.jar", "mods/OtherMod.txt", "config/OtherMod.cfg"}.ToHashSet())
            ' TF2Mod.txt is absent, which shows the backup was zipped before the mod files were
            ' copied.
            Assert.DoesNotContain("mods/TF2Mod.txt", backedUp)
        End Using
        'a file the game holds stops the backup: the installer says so and no install is left running
        Using run As New Installer
            run.Answers("Backup Minecraft before installing?") = "Yes"
            Dim form = run.Show()
            ' FileShare.None keeps the file locked while the backup runs, so zipping it fails.
            Using File.Open(Path.Combine(Installer.Minecraft, "config", "OtherMod.cfg"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                run.Click("Button1")
                ' Only the backup prompt has a set answer; the other boxes get their last button.
                run.Pump(Function() run.Messages.Count = 3)
            End Using
            run.Pump(Function() Not run.Find(Of Label)("Label2").Visible)
            form.Close()
            ' Close disposes the form without a wait prompt, and the message count stays at three,
            ' so no install is running.
            Assert.True(form.IsDisposed)
            Assert.Equal(3, run.Messages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RestorePutsChosenBackupBack()
        Using run As New Installer
            Dim backup = Path.Combine(Installer.Backups, "backup.zip")
            ' Zips the whole game folder recursively with no filter, before the folder is changed.
            Call New FastZip().CreateZip(backup, Installer.Minecraft, True, "")
            ' One file is removed and one added, so the restore must bring back the first and drop
            ' the second.
            File.Delete(Path.Combine(Installer.Minecraft, "config", "OtherMod.cfg"))
            File.WriteAllText(Path.Combine(Installer.Minecraft, "mods", "New.txt"), "new")
            run.Show()
            run.Find(Of TabControl)("TabControl1").SelectedIndex = 1
            ' The restore tab shows the backup folder in its Windows form.
            run.Pump(Function() run.Find(Of Label)("Label5").Text = "C:\Minecraft_Backup")
            ' Set before Button4 so the timer types this path into the dialog that opens.
            run.BackupToSelect = backup
            run.Click("Button4")
            Assert.Equal(backup, run.Find(Of TextBox)("TextBox1").Text)
            run.Answers("Are you sure") = "Yes"
            run.Answers("Your backup has been restored.") = "OK"
            run.Click("Button2")
            ' Checked right after the click, since the modal boxes were answered inside it.
            Assert.True(File.Exists(Path.Combine(Installer.Minecraft, "config", "OtherMod.cfg")))
            Assert.False(File.Exists(Path.Combine(Installer.Minecraft, "mods", "New.txt")))
            Assert.Equal("Your backup has been restored.", run.Messages.Last())
        End Using
    End Sub

    <Fact>
    Public Sub OptionsClearFoldersAndOpenMinecraft()
        Using run As New Installer
            ' One prefix covers the confirmation boxes for both folders.
            run.Answers("Clear all") = "Yes"
            run.Answers("Mods Folder Cleared") = "OK"
            run.Answers("Config Folder Cleared") = "OK"
            run.Show()
            run.Find(Of TabControl)("TabControl1").SelectedIndex = 2
            run.Click("Button7")
            run.Click("Button8")
            Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(Installer.Minecraft, "mods")))
            Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(Installer.Minecraft, "config")))
            run.Click("Button5")
            ' Button5 hands the folder to xdg-open, whose log is read here.
            run.Pump(Function() Installer.OpenedFiles().Length > 0)
            ' The folder is expected as logged, with a trailing slash.
            Assert.Equal(Installer.Minecraft & "/", Installer.OpenedFiles().Single())
        End Using
    End Sub

    'Reset Installer ends in Application.Restart, so it runs in an installer process of its own,
    'driven with xdotool
    <Fact>
    Public Sub ResetInstallerDropsDownloadsAndRestarts()
        Using run As New Installer
            Dim forge = Path.Combine(Installer.Prerequisites, "forge-1.4.2.zip")
            Directory.CreateDirectory(Installer.ModTemp)
            Directory.CreateDirectory(Path.GetDirectoryName(forge))
            ' 201 zero bytes serve as cached downloads, which the reset must delete.
            File.WriteAllBytes(Installer.CachedMod, New Byte(200) {})
            File.WriteAllBytes(forge, New Byte(200) {})
            Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TeamFortress2ModInstaller.exe")
            ' Runs the built installer as a separate mono process, so its restart does not end the
            ' test.
            Dim first = Diagnostics.Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
            Try
                ' search --sync waits for a visible window with exactly this title and prints its
                ' id.
                Dim window = XDo("search --sync --onlyvisible --name ""^Team Fortress 2 Mod Installer$""")
                XDo("mousemove --window " & window & " 127 9 click 1")
                XDo("search --sync --onlyvisible --name ""^Team Fortress 2 1.2 for Minecraft 1.4.2$""")
                ' %1 stands for the first window the search found.
                XDo("search --sync --onlyvisible --name ""^Reset Installer$"" mousemove --window %1 5 5 click 1")
                XDo("search --sync --onlyvisible --name ""^OK$"" mousemove --window %1 5 5 click 1")
                ' The first process must exit within 30 seconds; the title search that follows
                ' waits for the restarted installer's window.
                Assert.True(first.WaitForExit(30000))
                XDo("search --sync --onlyvisible --name ""^Team Fortress 2 Mod Installer$""")
                Assert.False(File.Exists(Installer.CachedMod))
                Assert.False(File.Exists(forge))
                ' The reset must leave the library in Work.
                Assert.True(File.Exists(Path.Combine(Installer.Work, "ICSharpCode.SharpZipLib.dll")))
            Finally
                ' pkill -f matches the full command line, so the restarted installer is killed
                ' however the test ends.
                Diagnostics.Process.Start("pkill", "-f """ & exe & """").WaitForExit()
            End Try
        End Using
    End Sub

    Private Shared Function XDo(arguments As String) As String
        ' timeout stops a --sync search that never matches; the non-zero exit then fails the
        ' assertion.
        Dim xdotool = Diagnostics.Process.Start(New ProcessStartInfo("timeout", "30 xdotool " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Output is read before WaitForExit so a full pipe cannot block xdotool.
        Dim output = xdotool.StandardOutput.ReadToEnd().Trim()
        xdotool.WaitForExit()
        Assert.True(xdotool.ExitCode = 0, "xdotool " & arguments)
        Return output
    End Function

    <Fact>
    Public Sub SupportTheModOpensForumPage()
        Using run As New Installer
            run.Show()
            run.Click("Button3")
            run.Pump(Function() Installer.OpenedFiles().Length > 0)
            Assert.StartsWith("http://www.minecraftforum.net/topic/334760-", Installer.OpenedFiles().Single())
        End Using
    End Sub

    <Fact>
    Public Sub ClosingDuringInstallAsksToWait()
        Using run As New Installer
            run.Answers("Backup Minecraft before installing?") = "No"
            run.Answers("Please wait until installation finishes.") = "OK"
            run.Answers("Team Fortress 2 Mod Installed") = "OK"
            Dim form = run.Show()
            'the install thread waits on its lock while the test holds it
            Threading.Monitor.Enter("runner2")
            Try
                run.Click("Button1")
                form.Close()
                ' Close comes while the install thread is blocked, so the wait box shows and the
                ' form stays open.
                Assert.Equal("Please wait until installation finishes.", run.Messages.Last())
                Assert.True(form.Visible)
            Finally
                Threading.Monitor.Exit("runner2")
            End Try
            ' Once the lock is released, the install must finish.
            run.PumpUntilMessage("Team Fortress 2 Mod Installed")
        End Using
    End Sub

End Class

Public Class BranchTests

    <Fact>
    Public Sub SiteUnreachableSaysSoOrInstallsFromCachedZip()
        Dim proxy = Net.WebRequest.DefaultWebProxy
        ' Nothing listens on port 1, so every request fails; DefaultWebProxy is process-wide, so
        ' it is restored in Finally.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://localhost:1")
        Try
            Using run As New Installer
                run.Show()
                ' A non-empty Label2 marks the failed check.
                run.Pump(Function() run.Find(Of Label)("Label2").Text <> "")
                Assert.Equal("can't connect to download site", run.Find(Of Label)("Label2").Text)
                Assert.False(run.Find(Of Button)("Button1").Enabled)
            End Using
            Using run As New Installer
                Directory.CreateDirectory(Installer.ModTemp)
                ' A text file under the cached name is enough to enable installing offline.
                File.WriteAllText(Installer.CachedMod, "cached mod zip")
                run.Show()
                run.Pump(Function() run.Find(Of Button)("Button1").Enabled)
                Assert.False(run.Find(Of Label)("Label2").Visible)
            End Using
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

    <Fact>
    Public Sub NewerInstallerOpensItsPage()
        ' The site serves "v2 " where its version line had "v1 ".
        WithVersionLine("v1 ", "v2 ",
            Sub()
                Using run As New Installer
                    Directory.CreateDirectory(Installer.ModTemp)
                    run.Answers("There is an updated installer") = "Yes"
                    run.Show()
                    run.PumpUntilMessage("There is an updated installer")
                    run.Pump(Function() Installer.OpenedFiles().Length > 0)
                    Assert.Equal("http://www.modhost.example/installers/TF2Mod1.4.2/", Installer.OpenedFiles().Single())
                End Using
            End Sub)
    End Sub

    ' runs test while the site serves its version line with part replaced by changed
    Private Shared Sub WithVersionLine(part As String, changed As String, test As Action)
        Dim versionLine = Path.Combine(Installer.Site, "mods", "1.4.2", "TF2Mod1.4.2.txt")
        Dim served = File.ReadAllText(versionLine)
        ' Replace changes every occurrence, and the original text is written back even when the
        ' test fails.
        File.WriteAllText(versionLine, served.Replace(part, changed))
        Try
            test()
        Finally
            File.WriteAllText(versionLine, served)
        End Try
    End Sub

    <Fact>
    Public Sub ChangedModVersionDropsCachedZip()
        Using run As New Installer
            Directory.CreateDirectory(Installer.ModTemp)
            File.WriteAllBytes(Installer.CachedMod, New Byte(200) {})
            ' The cache claims version 1.1; the check must rewrite the file to 1.2 and delete the
            ' zip.
            File.WriteAllText(Installer.CachedMod & ".txt", "1.1")
            run.Show()
            run.Pump(Function() File.ReadAllText(Installer.CachedMod & ".txt") = "1.2")
            Assert.False(File.Exists(Installer.CachedMod))
        End Using
    End Sub

    <Fact>
    Public Sub RestoreRefusesEmptyBoxAndNo()
        Using run As New Installer
            run.Show()
            run.Find(Of TabControl)("TabControl1").SelectedIndex = 1
            run.Answers("Are you sure") = "Yes"
            run.Answers("Please select a backup") = "OK"
            ' The first click has an empty TextBox1 and is confirmed; the second is refused at the
            ' confirmation.
            run.Click("Button2")
            run.Answers("Are you sure") = "No"
            run.Answers("Restore Aborted.") = "OK"
            run.Click("Button2")
            ' Confirmation boxes are left out, so only the two results are compared, in order.
            Assert.Equal({"Please select a backup before trying to restore.", "Restore Aborted."}, run.Messages.Where(Function(m) Not m.StartsWith("Are you sure")))
            ' Neither click may touch the game folder.
            Assert.True(File.Exists(Path.Combine(Installer.Minecraft, "mods", "OtherMod.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub ForgeSkippedWhenJarHasItOrSiteNamesNone()
        ' Both cases install with no backup and need the mod classes in the jar without
        ' forge/Forge.class.
        Dim installsWithoutForge = Sub(run As Installer)
                                       run.Show()
                                       JobTests.Install(run, "No")
                                       Using patched As New ZipFile(JobTests.Jar)
                                           Assert.NotNull(patched.GetEntry("tf2/Sentry.class"))
                                           Assert.Null(patched.GetEntry("forge/Forge.class"))
                                       End Using
                                   End Sub
        Using run As New Installer
            Using patched As New ZipFile(JobTests.Jar)
                patched.BeginUpdate()
                ' The entry's content is the jar's own bytes; the test checks only entry names.
                patched.Add(New StaticDiskDataSource(JobTests.Jar), "fmlversion.properties")
                patched.CommitUpdate()
            End Using
            installsWithoutForge(run)
        End Using
        ' Removing the zip name from the version line means the site names no Forge zip.
        WithVersionLine(" forge-1.4.2.zip", "",
            Sub()
                Using run As New Installer
                    installsWithoutForge(run)
                End Using
            End Sub)
    End Sub

End Class
