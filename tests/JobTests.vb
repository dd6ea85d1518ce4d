<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class JobTests

    <Fact>
    Public Sub StartOpensTabsOrRefusesWithoutJar()
        Using run As New Installer
            Dim form = run.Show(False)
            Assert.Equal({"Install", "Restore", "Options"}, run.Find(Of TabControl)("Restore").TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
        End Using
        Using run As New Installer
            File.Delete(Path.Combine(Installer.Minecraft, "bin", "minecraft.jar"))
            run.Answers("Minecraft.jar") = "OK"
            Dim form = run.Show(False)
            run.Pump(Function() form.IsDisposed OrElse Not form.Visible)
            Assert.StartsWith("Minecraft.jar file could not be found!", run.Messages.Single())
        End Using
    End Sub

End Class
