Imports System.IO
Imports System.Net

''' <summary>
''' A plain web server for the tests: serves the files below a folder at the given prefix.
''' </summary>
Friend Class WebServer
    Implements IDisposable
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly root As String

    ''' <summary>
    ''' The listener must start before BeginGetContext is called. HttpListener requires the prefix
    ''' to end with "/".
    ''' </summary>
    Public Sub New(root As String, prefix As String)
        Me.root = root
        listener.Prefixes.Add(prefix)
        listener.Start()
        listener.BeginGetContext(AddressOf Serve, Nothing)
    End Sub

    ''' <summary>
    ''' The next BeginGetContext is armed right after EndGetContext, so later requests are accepted.
    ''' Without it, only the first request would ever be answered.
    ''' </summary>
    Private Sub Serve(result As IAsyncResult)
        Try
            Dim context As HttpListenerContext = listener.EndGetContext(result)
            listener.BeginGetContext(AddressOf Serve, Nothing)
            ' The unescaped URL path, with its leading slash removed, is resolved under root.
            Dim file As String = Path.Combine(root, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart("/"c))
            If IO.File.Exists(file) Then
                Dim data As Byte() = IO.File.ReadAllBytes(file)
                context.Response.OutputStream.Write(data, 0, data.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
