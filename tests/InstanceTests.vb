Imports System.IO
Imports Xunit

Public Class InstanceTests

    <Fact>
    Sub InstallKeepsTheNameThatUninstallRead()
        ' Works in a fresh current folder, so the relative install.bat and services.txt are this
        ' test's own.
        Directory.SetCurrentDirectory(NewFolder())
        File.Copy(Path.Combine(Output, "install.bat"), "install.bat")
        C.Instance.Uninstall()

        ' The package brings a fresh install.bat.
        Dim fresh = File.ReadAllLines("install.bat")
        ' Index 8 is the set svcName line; changing it shows that Install restores the name
        ' Uninstall read instead of using the new script's.
        fresh(8) = "set svcName=""Outro Servico"""
        File.WriteAllLines("install.bat", fresh)
        C.Instance.Install()

        Dim services = File.ReadAllLines("services.txt")
        Assert.Equal("removed Galmelio Mais - Update Service", services(0))
        Assert.StartsWith("installed Galmelio Mais - Update Service " & C.AppPath, services(1))
        Dim script = File.ReadAllLines("install.bat")
        Assert.Equal("set svcName=""Galmelio Mais - Update Service""", script(8))
        Assert.Contains(C.AppPath, script(9))
        Assert.Contains("GalmelioUpdater.Service.exe", script(9))
    End Sub

End Class
