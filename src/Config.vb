''' <summary>
''' Supplies the updater's fixed names, its folders and its download roots. AppPath comes from the
''' entry assembly's location, and TmpPath and StatePath are built from it when the module starts.
''' URLs reads root_urls.dat beside the executable, keeps only absolute URIs, falls back to a
''' default, and caches the list in RootUrls.
''' </summary>
Module Config


    Public Const APPLICATION_NAME = "GalmelioUpdater"
    Public Const WEB_MyVersionFile As String = "version.xml"
    Public Const ConfFileName = "configs.xml"

    Public Const ZipFileName = "GalmelioActualizador.zip"

    Public Function URLs() As List(Of String)
        If RootUrls.Count > 0 Then Return RootUrls

        Dim fConfig As String = IO.Path.Combine(AppPath, "root_urls.dat")
        If IO.File.Exists(fConfig) Then
            RootUrls = IO.File.ReadAllLines(fConfig).Where(Function(url) Uri.IsWellFormedUriString(url, UriKind.Absolute)).ToList()
        End If

        ' Defaults
        If RootUrls.Count = 0 Then _
            RootUrls.AddRange(New String() {"https://updater.example/"})

        Return RootUrls
    End Function
    Private RootUrls As New List(Of String)

    Public ReadOnly Property AppPath As String
        Get
            Dim assemblyPath As String = Reflection.Assembly.GetEntryAssembly.Location
            Dim parts = Split(assemblyPath, IO.Path.DirectorySeparatorChar)
            Dim appName As String = parts(parts.Count - 1)
            ' Removing the file name keeps the trailing separator, e.g. "C:\App\Up.exe" gives
            ' "C:\App\", so callers append names directly.
            Return Replace(assemblyPath, appName, "")
        End Get
    End Property

    Public ReadOnly TmpPath As String = AppPath & "Tmp\"
    Public ReadOnly StatePath As String = AppPath & "appstate"

End Module
