Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' A plain web server for the tests: serves the files below a folder at the given prefix.
''' </summary>
Friend Class WebServer
    Implements IDisposable
    Private ReadOnly listener As New HttpListener()

    Public Sub New(root As String, prefix As String)
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim serve As New Thread(
            Sub()
                While listener.IsListening
                    Try
                        Dim context As HttpListenerContext = listener.GetContext()
                        Dim file As String = Path.Combine(root, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart("/"c))
                        If IO.File.Exists(file) Then
                            Dim data As Byte() = IO.File.ReadAllBytes(file)
                            context.Response.OutputStream.Write(data, 0, data.Length)
                        Else
                            context.Response.StatusCode = 404
                        End If
                        context.Response.Close()
                    Catch
                    End Try
                End While
            End Sub)
        serve.IsBackground = True
        serve.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
