Imports System.IO
Imports System.IO.Compression
Imports System.Net

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' A python3 http.server mirror on a free port of 127.0.0.1, serving the files under galmelioupdater/.
Friend Class Mirror
    Implements IDisposable

    Public ReadOnly Url As String
    ''' <summary>
    ''' The server's root folder; Add and AddRelease write into its galmelioupdater subfolder.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Server As Process

    Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "galmelioupdater"))
        Dim port = FreePort()
        Url = "http://127.0.0.1:" & port & "/"
        Server = Process.Start(New ProcessStartInfo("python3", {"-m", "http.server", "--bind", "127.0.0.1", "-d", Folder, port.ToString()}) With {
            .RedirectStandardError = True, .RedirectStandardOutput = True})
        ' Blocks until a TCP connect to the port succeeds, which means http.server is listening,
        ' or fails the test after 20 seconds.
        Until(Function()
                  Try
                      Using client As New Sockets.TcpClient("127.0.0.1", port)
                      End Using
                      Return True
                  Catch
                      Return False
                  End Try
              End Function)
    End Sub

    Sub Add(name As String, data As Byte())
        File.WriteAllBytes(Path.Combine(Folder, "galmelioupdater", name), data)
    End Sub

    ' The package: stubs' install.bat and a GalmelioUpdater.Service.exe holding "novo".
    Sub AddRelease(version As String)
        ' The zip is built from a fresh temp folder, so it holds exactly these two entries at its
        ' root; CreateFromDirectory throws if the zip already exists, so AddRelease can run only
        ' once per mirror.
        Dim package = NewFolder()
        File.Copy(Path.Combine(Output, "install.bat"), Path.Combine(package, "install.bat"))
        File.WriteAllText(Path.Combine(package, "GalmelioUpdater.Service.exe"), "novo")
        ZipFile.CreateFromDirectory(package, Path.Combine(Folder, "galmelioupdater", C.ZipFileName))
        ' The version file holds the given text as UTF-8, and the updater compares it as a whole
        ' with its stored state.
        Add(C.WEB_MyVersionFile, Text.Encoding.UTF8.GetBytes(version))
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' Kill and then WaitForExit, so the server has exited before the next test starts.
        Server.Kill()
        Server.WaitForExit()
    End Sub

End Class

Friend Module Helpers

    ''' <summary>
    ''' The test binaries' folder, where the build puts the stubs and the updater files that
    ''' NewAppFolder copies.
    ''' </summary>
    Public ReadOnly Output As String = AppContext.BaseDirectory

    Function NewFolder() As String
        Return Directory.CreateTempSubdirectory().FullName
    End Function

    Function FreePort() As Integer
        ' Port 0 lets the OS pick a free loopback port; the port is read and the listener stopped
        ' so the caller can bind it.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Sub Until(condition As Func(Of Boolean))
        ' Polls every 100 ms; once 20 seconds pass, Assert.True throws and fails the test with
        ' "timed out".
        Dim deadline = Now.AddSeconds(20)
        Do Until condition()
            Xunit.Assert.True(Now < deadline, "timed out")
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ' An app folder as the service's own: the built updater, configs.xml, stubs' install.bat and
    ' handle.exe, root_urls.dat for the mirror and the old GalmelioUpdater.Service.exe.
    Function NewAppFolder(mirrorUrl As String) As String
        Dim app = NewFolder()
        For Each name In {"AutoUpdate", "AutoUpdate.dll", "AutoUpdate.runtimeconfig.json", "AutoUpdate.deps.json",
                          "RestSharp.dll", "configs.xml", "install.bat", "handle.exe"}
            File.Copy(Path.Combine(Output, name), Path.Combine(app, name))
        Next
        File.WriteAllText(Path.Combine(app, "root_urls.dat"), mirrorUrl)
        ' Left empty, so a test can tell it was overwritten when it later reads "novo".
        File.WriteAllText(Path.Combine(app, "GalmelioUpdater.Service.exe"), "")
        Return app
    End Function

    ' Runs the updater from its folder, as the service's host does.
    Sub RunUpdater(app As String)
        Using updater = Process.Start(New ProcessStartInfo(Path.Combine(app, "AutoUpdate")) With {.WorkingDirectory = app})
            ' Fails if the updater runs past two minutes; disposing the Process releases the
            ' handle but does not kill the updater.
            Xunit.Assert.True(updater.WaitForExit(120000))
        End Using
    End Sub

    Function Logs(folder As String) As String()
        Return Directory.GetFiles(folder, "auto_update_log_*")
    End Function

End Module
