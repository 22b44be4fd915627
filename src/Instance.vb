Imports System.IO
Imports System.Text

Class Instance

    Private Const SERVICE_NAME_PREFIX = "Galmelio Mais - Update Service"
    Public Const SERVICE_EXE = "GalmelioUpdater.Service.exe"
    Public Const SERVICE_EXE_CONFIG = "GalmelioUpdater.Service.exe.config"
    Public Const INSTALL_NAME = "install.bat"

    ''' <summary>
    ''' Holds the service name read by Uninstall, so that a later Install writes the same name back
    ''' into the script. Before any Uninstall, it is the prefix constant.
    ''' </summary>
    Private Shared OldServiceName As String = SERVICE_NAME_PREFIX

    Private Shared Function ReadInstallScript() As String()
        Return File.ReadAllLines(INSTALL_NAME, Encoding.UTF8)
    End Function

    Private Shared Sub WriteInstallScript(value As String())
        File.WriteAllLines(INSTALL_NAME, value, Encoding.UTF8)
    End Sub

    Private Shared Function FullName() As String
        Try
            Dim data() As String = ReadInstallScript()
            ' The script's ninth line (index 8) is expected to hold set svcName="..."; any read or
            ' index failure falls back to the prefix.
            Dim svcDef As String = data(8)
            Dim svcName As String = Replace(svcDef, "set svcName=", "")
            Return Replace(svcName, """", "")
        Catch
            Return SERVICE_NAME_PREFIX
        End Try

    End Function

    Private Shared Sub SetName()
        Try
            Dim data() As String = ReadInstallScript()
            data(8) = "set svcName=""" & OldServiceName & """"
            WriteInstallScript(data)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Call after Uninstall. The script's name and path lines are rewritten first, with errors
    ''' ignored, and then the script runs with /i.
    ''' </summary>
    Public Shared Sub Install()
        SetName()
        SetPath(C.AppPath)
        RunInstallScript("i")
    End Sub

    Public Shared Sub Uninstall()
        OldServiceName = FullName()
        RunInstallScript("u")
    End Sub

    ''' <summary>
    ''' Runs install.bat by its bare name with "/i" or "/u" and blocks until it exits.
    ''' </summary>
    Private Shared Sub RunInstallScript(action As String)
        Dim proc As New Process
        proc.StartInfo.FileName = INSTALL_NAME
        proc.StartInfo.Arguments = "/" & action
        proc.Start()
        proc.WaitForExit()
    End Sub

    Private Shared Sub SetPath(directory As String)
        Try
            Dim fullPath As String = BuildPath(directory)
            Dim data() As String = ReadInstallScript()
            data(9) = "set svcFullPath=""" & fullPath & """"
            WriteInstallScript(data)
        Catch

        End Try
    End Sub

    Private Shared Function BuildPath(directory As String) As String
        ' Collapses the doubled separator, e.g. "C:\App\" plus "\" plus the exe name gives
        ' "C:\App\GalmelioUpdater.Service.exe". A missing folder falls back to C.AppPath.
        If IO.Directory.Exists(directory) _
            Then Return Replace(directory & "\" & SERVICE_EXE, "\\", "\")

        Return Replace(C.AppPath & "\" & SERVICE_EXE, "\\", "\")
    End Function

End Class
