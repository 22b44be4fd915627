Imports System.IO
Imports Xunit

Public Class MirrorsTests

    <Fact>
    Sub DownloadFallsToTheNextMirrorOnAnErrorOrAnEmptyAnswer()
        Using first As New Mirror(), second As New Mirror()
            ' URLs() reads root_urls.dat once per process: this is the only test that calls it.
            File.WriteAllLines(Path.Combine(C.AppPath, "root_urls.dat"),
                               {"not a url", "http://127.0.0.1:" & FreePort() & "/", first.Url, second.Url})
            Dim data = Text.Encoding.UTF8.GetBytes("dados do pacote")
            first.Add("data.bin", data)
            ' An empty answer counts as a failure, so both.bin has to come from the second mirror.
            first.Add("both.bin", {})
            second.Add("both.bin", data)
            ' The sub folder does not exist yet, so DownloadFile has to create it.
            Dim target = Path.Combine(NewFolder(), "sub", "file.bin")

            Assert.True(C.DownloadFile("data.bin", target))
            Assert.Equal(data, File.ReadAllBytes(target))
            Assert.True(C.DownloadFile("both.bin", target))
            Assert.Equal(data, File.ReadAllBytes(target))
            Assert.False(C.DownloadFile("missing.bin", target))
            ' When every mirror fails, the error text includes the mirrors' 404.
            Assert.Contains("404", C.DownloadFileLastError)
        End Using
    End Sub

End Class
