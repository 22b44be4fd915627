Imports System.IO
Imports Xunit

Public Class NotifyTests

    <Fact>
    Sub NotificarWritesTheSchoolLog()
        ' Old logs are deleted first, since Assert.Single requires exactly one log after the call.
        Array.ForEach(Logs(Output), AddressOf File.Delete)
        C.Notificar("corpo da mensagem", True)

        Dim log = File.ReadAllText(Assert.Single(Logs(Output)))
        ' The school name and code come from the test configs.xml.
        Assert.Contains("Escola Exemplo (123456789)", log)
        Assert.Contains("corpo da mensagem", log)
    End Sub

    <Fact>
    Sub WithoutConfigsTheErrorGoesToTheSecondLog()
        Dim configs = Path.Combine(C.AppPath, C.ConfFileName)
        ' With configs moved away, the lookup throws FileNotFoundException, and that goes to a log
        ' whose name ends in an underscore.
        File.Move(configs, configs & ".away")
        Try
            Array.ForEach(Logs(Output), AddressOf File.Delete)
            C.Notificar("corpo da mensagem", False)

            Dim log = Assert.Single(Logs(Output))
            Assert.EndsWith("_", log)
            Assert.Contains("FileNotFoundException", File.ReadAllText(log))
        Finally
            File.Move(configs & ".away", configs)
        End Try
    End Sub

End Class
