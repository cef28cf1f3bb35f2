Imports System.IO
Imports System.Net
Imports Soltenor.Common.Mail
Imports Xunit

''' <summary>
''' E-mail sent by the example site reaches the SMTP server that example/run starts, which keeps
''' each message in App_Data/Correio/new.
''' </summary>
Public Class EmailTests

  ' Sends through the site and returns the message's headers and body as the server stored them.
  Private Shared Function Mensagem(ByVal parametros As String, ByVal marcador As String) As String()
    ' DownloadString throws a WebException on any error status, so reaching the assert means the
    ' handler answered.
    Using wc As New WebClient()
      Assert.Equal("enviado", wc.DownloadString(SiteTests.Site & "?acao=email&destinatario=" & marcador & parametros))
    End Using
    ' Every stored message is scanned; the marker, a fresh GUID, picks this test's message out of
    ' those left by other tests.
    For Each arquivo As String In Directory.GetFiles(Path.Combine(SiteTests.PastaExemplo, "App_Data", "Correio", "new"))
      Dim texto As String = File.ReadAllText(arquivo)
      ' Splitting at the first blank line, with at most two parts, separates headers from body;
      ' both CRLF and LF line ends are accepted.
      If texto.Contains(marcador) Then Return texto.Split({vbCrLf & vbCrLf, vbLf & vbLf}, 2, StringSplitOptions.None)
    Next
    Throw New Xunit.Sdk.XunitException("Nenhuma mensagem com " & marcador)
  End Function

  <Fact>
  Public Sub EnviarChegaAoServidorComAnexo()
    Dim img As String = SiteTests.Imagem()
    ' The image is uploaded first so the attachment exists in Arquivos; "anexo" is the name the
    ' site stored it under.
    Dim anexo As String = SiteTests.Enviar(img)
    Dim marcador As String = Guid.NewGuid().ToString("N")
    Dim partes() As String = Mensagem("&para=ana@exemplo.com;bia@exemplo.com;caio@exemplo.com&anexo=" & anexo, marcador)
    Dim cabecalhos() As String = partes(0).Split({vbCrLf, vbLf}, StringSplitOptions.None)

    Assert.Contains("To: ana@exemplo.com", cabecalhos)
    Assert.Contains("X-RcptTo: ana@exemplo.com, bia@exemplo.com, caio@exemplo.com", cabecalhos)
    Assert.DoesNotContain(cabecalhos, Function(c) c.StartsWith("Bcc", StringComparison.OrdinalIgnoreCase))
    Assert.Contains("text/html", partes(1))
    Assert.Contains("Prezado(a) " & marcador & ",", partes(1))
    Assert.Contains("filename=" & anexo, partes(1))
    ' Line breaks are removed before comparing, since MIME wraps base64 text over many lines.
    Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(img)), partes(1).Replace(vbCrLf, "").Replace(vbLf, ""))
  End Sub

  <Fact>
  Public Sub EnviarComCredenciais()
    Dim marcador As String = Guid.NewGuid().ToString("N")
    ' Passing "usuario" makes the handler use the Enviar overload that takes credentials.
    Dim partes() As String = Mensagem("&para=ana@exemplo.com&usuario=ana&senha=segredo", marcador)
    Assert.Contains("Prezado(a) " & marcador & ",", partes(1))
  End Sub

  <Fact>
  Public Sub ObterCorpoPreencheOModelo()
    Dim variaveis As New Dictionary(Of String, String) From {{"[NOME]", "Ana"}}
    ' The same template file the site uses is filled directly, without going through the site.
    Dim corpo As String = ServicoEmail.ObterCorpo(Path.Combine(SiteTests.PastaExemplo, "Modelo.htm"), variaveis)
    Assert.Contains("Prezado(a) Ana,", corpo)
    Assert.DoesNotContain("[NOME]", corpo)
  End Sub

End Class
