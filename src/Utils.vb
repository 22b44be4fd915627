Imports System.IO
Imports System.Net
Imports System.Xml

Module Utils

    Public Function DownloadFile(file As String, path As String) As Boolean

        EnsurePath(path)
        DeleteFile(path)

        For Each root In C.URLs
            Dim url As String = String.Format("{0}{1}/{2}", root, C.APPLICATION_NAME.ToLower, file)
            Try
                Dim bufferSize = 32768
                ' In VB the bound gives bufferSize + 1 bytes, but only bufferSize bytes are ever
                ' read into it.
                Dim buffer = New Byte(bufferSize) {}
                Dim totalBytesReaded = 0
                Dim bytesReaded = 0

                Using fs = New FileStream(path, FileMode.Create, FileAccess.Write)

                    Dim httpRequest = WebRequest.Create(url)
                    httpRequest.UseDefaultCredentials = True
                    httpRequest.Proxy = WebRequest.GetSystemWebProxy()

                    Dim response = httpRequest.GetResponse()

                    Using stream = response.GetResponseStream()
                        ' Copies until Read returns 0. The final zero-length write is harmless,
                        ' and totalBytesReaded is what detects an empty body.
                        Do
                            bytesReaded = stream.Read(buffer, 0, bufferSize)
                            fs.Write(buffer, 0, bytesReaded)
                            totalBytesReaded += bytesReaded
                        Loop While bytesReaded <> 0

                    End Using

                End Using

                If totalBytesReaded = 0 Then _
                    Continue For

                Return True

            Catch ex As Exception
                ' Only the latest failure is kept, and a later success does not clear it.
                _DownloadFileLastError = ex.ToString
            End Try
        Next

        Return False

    End Function

    Public ReadOnly Property DownloadFileLastError As String
        Get
            Return _DownloadFileLastError
        End Get
    End Property
    Private _DownloadFileLastError As String

    Private Sub EnsurePath(fullPath As String)
        Dim directoryPath = Path.GetDirectoryName(fullPath)
        If Directory.Exists(directoryPath) Then _
            Return

        Directory.CreateDirectory(directoryPath)
    End Sub

    Public Sub DeleteFile(path As String)
        Try
            File.Delete(path)
        Catch

        End Try
    End Sub

#Region "XML"

    Public Function GetSchoolData() As XmlElement
        Dim xmlData As New XmlDocument
        xmlData.Load(C.AppPath & C.ConfFileName)
        ' Loads configs.xml from the application folder. A missing root element throws here; a
        ' missing Escola element returns Nothing, which then fails inside Notificar's Try.
        Return xmlData("root")("Escola")
    End Function

    Friend Sub Notificar(body As String, sucesso As Boolean)
        ' The log name carries a timestamp to the second and is written beside the executing
        ' assembly. On any failure, the exception text goes to the same name with "_" appended.
        Dim schoolLog = "auto_update_log_" & Now.ToString("yyyyMMddHHmmss")

        Dim currentFolder As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Dim pathToSchoolLog = Path.Combine(currentFolder, schoolLog)
        Try
            Dim schoolData As XmlElement = GetSchoolData()

            ' A failed update is reported under a fixed all-zero NIF, while the local log still
            ' shows the school's own NIF.
            Dim nif = If(sucesso, schoolData("NIF").InnerText, "000000000")

            File.WriteAllText(pathToSchoolLog, schoolData("Nome").InnerText & " (" & schoolData("NIF").InnerText & ") " & vbCrLf & vbCrLf & body)

            Dim notification As New ClientesMessageDTO With {
                .NIF = nif,
                .Message = "Galmelio Atualizador" & vbCrLf & vbCrLf & body
            }
            notification.Notificar()
        Catch ex As Exception
            File.WriteAllText(pathToSchoolLog & "_", ex.ToString())
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Serialised as the JSON body of a POST to the notification endpoint, carrying NIF and
    ''' Message, with the key sent in a header. The response is not checked.
    ''' </summary>
    Friend Class ClientesMessageDTO

        Public Property NIF As String
        Public Property Message As String

        Private Const header = "apikey"
        Private Const apikey = "YOUR_API_KEY"
        Private Const rootUrl = "https://support.example"
        Private Const actionUrl = "api/notificacao/"

        Friend Sub Notificar()
            Dim client = New RestSharp.RestClient(rootUrl)

            Dim request = New RestSharp.RestRequest(actionUrl, RestSharp.Method.POST) _
                .AddHeader(header, apikey) _
                .AddJsonBody(Me)


            client.Execute(request)
        End Sub
    End Class

End Module
