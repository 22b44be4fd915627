Imports System.IO
Imports Xunit

Public Class UpdateRunTests

    ''' <summary>
    ''' Any text works: it is published as the version file and must come back unchanged in appstate
    ''' and in the log.
    ''' </summary>
    Private Const Version = "<version>2.0</version>"

    <Fact>
    Sub NewVersionIsInstalledAndTheSameVersionChangesNothing()
        Using mirror As New Mirror()
            mirror.AddRelease(Version)
            Dim app = NewAppFolder(mirror.Url)
            RunUpdater(app)

            ' "novo" is what AddRelease packed, so this proves extraction overwrote the old empty
            ' file.
            Assert.Equal("novo", File.ReadAllText(Path.Combine(app, "GalmelioUpdater.Service.exe")))
            Dim services = File.ReadAllLines(Path.Combine(app, "services.txt"))
            Assert.Equal("removed Galmelio Mais - Update Service", services(0))
            Assert.StartsWith("installed Galmelio Mais - Update Service " & app, services(1))
            Assert.Equal(Version, File.ReadAllText(Path.Combine(app, "appstate")))
            Dim log = Assert.Single(Logs(app))
            Dim logText = File.ReadAllText(log)
            Assert.Contains("Escola Exemplo (123456789)", logText)
            Assert.Contains(Version, logText)

            ' A second run with the same version must return before uninstalling, leaving no log
            ' and services.txt unchanged.
            File.Delete(log)
            RunUpdater(app)
            Assert.Empty(Logs(app))
            Assert.Equal(services, File.ReadAllLines(Path.Combine(app, "services.txt")))
        End Using
    End Sub

    <Fact>
    Sub ReleaseEndsTheFolderProcessesAndClosesHandlesOnItsFiles()
        Using mirror As New Mirror()
            mirror.AddRelease(Version)
            Dim app = NewAppFolder(mirror.Url)
            Dim service = Path.Combine(app, "GalmelioUpdater.Service")
            ' A copy of sleep named like the service runs from the app folder, and a shell holds
            ' the .exe open on descriptor 3, standing in for a running service and a reader of its
            ' file.
            File.Copy("/usr/bin/sleep", service)
            Using running = Process.Start(service, "60"),
                  holder = Process.Start("sh", {"-c", "exec sleep 60 3<""$0""", service & ".exe"})
                Try
                    ' Descriptor 3 listed under /proc shows that the shell still has the file
                    ' open.
                    Dim held = Function() Directory.GetFileSystemEntries($"/proc/{holder.Id}/fd", "3").Length > 0
                    Until(held)
                    RunUpdater(app)

                    Assert.True(running.WaitForExit(10000))
                    Assert.False(held())
                    ' The holder survives: only its handle was closed, while the process run from
                    ' the folder was ended.
                    Assert.False(holder.HasExited)
                Finally
                    running.Kill()
                    holder.Kill()
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Sub AFailureAfterUninstallStillReinstallsAndIsNotified()
        Using mirror As New Mirror()
            mirror.AddRelease(Version)
            Dim app = NewAppFolder(mirror.Url)
            ' Without handle.exe the release fails after Uninstall, which exercises the Finally
            ' that reinstalls.
            File.Delete(Path.Combine(app, "handle.exe"))
            RunUpdater(app)

            Dim services = File.ReadAllLines(Path.Combine(app, "services.txt"))
            Assert.Equal({"removed", "installed"}, services.Select(Function(line) line.Split(" "c)(0)))
            ' No appstate is written, so the next run will try again.
            Assert.False(File.Exists(Path.Combine(app, "appstate")))
            Assert.Contains("Erro ao libertar", File.ReadAllText(Assert.Single(Logs(app))))
        End Using
    End Sub

End Class
