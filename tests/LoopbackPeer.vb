Imports System.IO
Imports System.Net
Imports System.Threading.Tasks

''' <summary>
''' A peer on loopback for the master's requests: each POSTed body is answered with the bytes that
''' the given function makes of it, with Content-Length, as srv.aspx?master_sync answers; other
''' paths are not found.
''' </summary>
Public Class LoopbackPeer
    Implements IDisposable

    Private ReadOnly listener As New HttpListener()
    Public ReadOnly Property URL As String

    Public Sub New(ByVal answer As Func(Of Byte(), Byte()))
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        URL = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/"
        probe.Stop()
        listener.Prefixes.Add(URL)
        listener.Start()
        Task.Run(Sub()
                     While listener.IsListening
                         Dim context As HttpListenerContext
                         Try
                             context = listener.GetContext()
                         Catch ex As Exception
                             Exit While
                         End Try
                         Dim body As New MemoryStream()
                         context.Request.InputStream.CopyTo(body)
                         Dim bytes As Byte() = answer(body.ToArray())
                         If context.Request.Url.PathAndQuery <> "/srv.aspx?master_sync" Then
                             context.Response.StatusCode = 404
                             bytes = New Byte() {}
                         End If
                         context.Response.ContentLength64 = bytes.Length
                         context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                         context.Response.Close()
                     End While
                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
