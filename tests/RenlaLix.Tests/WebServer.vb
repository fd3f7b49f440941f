''' <summary>
''' Serves files on 127.0.0.1 to the web tables of a test, and records each request's path and
''' Authorization header. A path that is not set answers 404.
''' </summary>
Friend Class WebServer
    Implements IDisposable

    Friend ReadOnly Files As New Concurrent.ConcurrentDictionary(Of String, String)
    Friend ReadOnly Requests As New Concurrent.ConcurrentQueue(Of KeyValuePair(Of String, String))
    Friend ReadOnly Port As Integer
    Private ReadOnly Listener As New HttpListener

    Friend Sub New()
        Port = Rtd.FreePort()
        Listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", Port))
        Listener.Start()
        Listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(ByVal result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = Listener.EndGetContext(result)
            Listener.BeginGetContext(AddressOf Answer, Nothing)
        Catch ex As Exception
            Return
        End Try
        Dim path = context.Request.Url.AbsolutePath.TrimStart("/"c)
        Requests.Enqueue(New KeyValuePair(Of String, String)(path, context.Request.Headers("Authorization")))
        Dim body As String = Nothing
        If Files.TryGetValue(path, body) Then
            Dim bytes = Text.Encoding.UTF8.GetBytes(body)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        Else
            context.Response.StatusCode = 404
        End If
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' Lays out the web table name as DataProviders\name.dll, the provider plug-in, with its
    ''' settings, "key=value" each, after DataSource, which points at this server unless they set it.
    ''' </summary>
    Friend Sub AddTable(ByVal name As String, ParamArray settings As String())
        Dim plugin = Path.Combine(Rtd.ProviderDirectory, name & ".dll")
        If Not File.Exists(plugin) Then File.Copy(Path.Combine(Rtd.BinDirectory, "WebDataProvider.dll"), plugin)
        File.WriteAllText(plugin & ".config", Rtd.Configuration({String.Format("DataSource=http://127.0.0.1:{0}/{{0}}.xml", Port)}.Concat(settings)))
    End Sub

    Friend Shared Function Quote(ByVal last As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "<quote><Last>{0}</Last></quote>", last)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class
