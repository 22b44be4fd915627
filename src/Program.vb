''' <summary>
''' Updates the app folder when the published version text differs from the stored one: download the
''' version file, stop if it matches, download the package, uninstall, release handles, extract over
''' the app folder and reinstall. Any exception, including a failed download, is reported through
''' Notificar with False.
''' </summary>
Module Program

    Sub Main()
        Try
            Dim versionPath As String = C.TmpPath & C.WEB_MyVersionFile
            If Not DownloadFile(C.WEB_MyVersionFile, versionPath) Then _
                Throw New Exception("Erro ao descarregar a versão: " & DownloadFileLastError)

            Dim version As String = File.ReadAllText(versionPath)
            If File.Exists(C.StatePath) AndAlso File.ReadAllText(C.StatePath) = version Then _
                Return

            Dim zipPath As String = C.TmpPath & C.ZipFileName
            If Not DownloadFile(C.ZipFileName, zipPath) Then _
                Throw New Exception("Erro ao descarregar o pacote: " & DownloadFileLastError)

            Instance.Uninstall()
            Try
                If Not HandlesManager.Release() Then _
                    Throw New Exception("Erro ao libertar os ficheiros em uso")

                ZipFile.ExtractToDirectory(zipPath, C.AppPath, True)
            Finally
                Instance.Install()
            End Try

            ' Written only after Install has run, so a failed release or extraction keeps the old
            ' state and the next run tries again.
            File.WriteAllText(C.StatePath, version)
            Notificar("Atualizado para a versão " & version, True)
        Catch ex As Exception
            Notificar(ex.ToString(), False)
        End Try
    End Sub

End Module
