Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports Soltenor.Common.Http
Imports Xunit

Public Class HttpTests

  ''' <summary>
  ''' Binding to port 0 lets the system choose a free port. The listener is stopped at once so the
  ''' port can be reused for the URL.
  ''' </summary>
  Private Shared Function PortaLivre() As Integer
    Dim l As New TcpListener(IPAddress.Loopback, 0)
    l.Start()
    Dim porta As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
    l.Stop()
    Return porta
  End Function

  ' A peer that answers each of n requests with its method and body.
  Private Shared Function Par(ByVal url As String, ByVal n As Integer) As HttpListener
    Dim listener As New HttpListener()
    listener.Prefixes.Add(url)
    listener.Start()
    ' The background task serves exactly n requests, then ends. Disposing the returned listener
    ' stops it.
    Task.Run(Sub()
               For i As Integer = 1 To n
                 Dim ctx As HttpListenerContext = listener.GetContext()
                 ' A GET has an empty body, so its reply is "GET " with a trailing space.
                 Dim corpo As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                 Dim resposta() As Byte = Text.Encoding.UTF8.GetBytes(ctx.Request.HttpMethod & " " & corpo)
                 ctx.Response.OutputStream.Write(resposta, 0, resposta.Length)
                 ' Closing the response sends it and ends that exchange, so the client's call
                 ' returns.
                 ctx.Response.Close()
               Next
             End Sub)
    Return listener
  End Function

  <Fact>
  Public Sub PostEnviaCamposEGetDevolveResposta()
    Dim url As String = String.Format("http://127.0.0.1:{0}/", PortaLivre())
    Using listener As HttpListener = Par(url, 2)
      Dim campos As New Dictionary(Of String, String) From {{"a", "1"}, {"b", "2"}}
      ' The fields arrive as a form body in the order they were added, "a=1&b=2".
      Assert.Equal("POST a=1&b=2", Post.SendAndLoad(url, campos))
      Assert.Equal("GET ", Post.SendAndLoad(url))
    End Using
  End Sub

  <Fact>
  Public Sub ConexaoRecusadaDevolveTextoDoErro()
    ' Nothing listens on the freed port, so the connection is refused.
    Dim url As String = String.Format("http://127.0.0.1:{0}/", PortaLivre())
    Dim esperado As String = Nothing
    Try
      ' The message is taken from a plain WebRequest, so the expected text is whatever this
      ' platform reports.
      WebRequest.Create(url).GetResponse()
    Catch ex As WebException
      esperado = ex.Message
    End Try
    Assert.NotNull(esperado)
    ' SendAndLoad returns the exception's message instead of throwing, in both the GET and the
    ' POST form.
    Assert.Equal(esperado, Post.SendAndLoad(url))
    Assert.Equal(esperado, Post.SendAndLoad(url, New Dictionary(Of String, String)))
  End Sub

End Class
