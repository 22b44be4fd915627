Imports System.IO

Class HandlesManager

    ''' <summary>
    ''' Walks the .exe and .dll files in C.AppPath, skipping names that contain "autoupdate" or
    ''' "handle". For each remaining file it kills that file's processes, then closes every handle
    ''' still open on it. Any exception ends the whole scan and returns False.
    ''' </summary>
    Friend Shared Function Release() As Boolean
        Try
            For Each file In Directory.GetFiles(C.AppPath).Where(Function(x) {".exe", ".dll"}.Contains(Path.GetExtension(x).ToLower()))
                Dim fileName As String = Path.GetFileName(file).ToLower
                If fileName.Contains("autoupdate") Then _
                    Continue For
                If fileName.Contains("handle") Then _
                    Continue For

                CloseProcess(file)

                For Each handle In CheckHandles(file)
                    Dim parts = Split(handle, " ").ToList()
                    parts.RemoveAll(Function(x) String.IsNullOrWhiteSpace(x))

                    ' After blank tokens are removed, the third token is taken as the process id
                    ' and the sixth as the handle value, with its trailing colon stripped.
                    Dim pid As String = parts(2)
                    Dim handleKey As String = Replace(parts(5), ":", "")

                    CloseHandle(pid, handleKey)
                Next
            Next
        Catch
            Return False
        End Try
        Return True
    End Function

    Private Shared Sub CloseProcess(file As String)
        If Not IO.File.Exists(file) Then _
            Return

        Dim appPathFolder As String = Path.GetDirectoryName(C.AppPath)

        Dim processName As String = Path.GetFileNameWithoutExtension(file)

        For Each proc In Process.GetProcessesByName(processName)
            ' Verifica se o processo corresponde à pasta de instalação
            If Not Path.GetDirectoryName(proc.Modules(0).FileName) = appPathFolder Then _
                Continue For

            proc.Kill()
            proc.WaitForExit()
            proc.Close()
            proc.Dispose()
        Next

    End Sub

    Private Shared Sub CloseHandle(pid As String, handle As String)
        Dim args = String.Format("-c {0} -y -p {1}", handle, pid)
        Using proc = StartHandleProcess(args)
            proc.WaitForExit()
        End Using
    End Sub

    Private Shared Function CheckHandles(file As String) As List(Of String)
        Using proc = StartHandleProcess("""" & file & """")
            Using stream = proc.StandardOutput
                ' Output is split on carriage returns and the first four lines are dropped as
                ' banner text. With fewer than five lines, the raw list is returned unfiltered.
                Dim [handles] = Split(stream.ReadToEnd(), vbCr).ToList()
                If [handles].Count < 5 Then _
                    Return [handles]

                [handles].RemoveRange(0, 4)
                [handles].RemoveAll(Function(x) String.IsNullOrWhiteSpace(x))
                [handles].RemoveAll(Function(x) x.Contains("No matching handles found."))
                Return [handles]
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns a process that is already started, with redirected output and no window. The caller
    ''' owns it and must dispose it.
    ''' </summary>
    Private Shared Function StartHandleProcess(arg As String) As Process
        Dim proc As New Process()

        With proc.StartInfo
            .FileName = "handle.exe"
            .Arguments = arg & " /accepteula"
            .CreateNoWindow = True
            .ErrorDialog = False
            .UseShellExecute = False
            .RedirectStandardInput = True
            .RedirectStandardOutput = True
        End With

        proc.Start()
        Return proc
    End Function

End Class
