Imports System.IO
Imports System.Web
Imports Soltenor.Common
Imports Soltenor.Common.Arquivo
Imports Soltenor.Common.Arquivo.Imagem
Imports Soltenor.Common.Mail

''' <summary>
''' The example site's one handler. The query parameter "acao" picks upload, download or email;
''' files are kept in App_Data/Arquivos.
''' </summary>
Public Class Handler
  Implements IHttpHandler

  ''' <summary>
  ''' Returning True lets ASP.NET reuse one instance for many requests; ProcessRequest keeps
  ''' everything in locals, so no state carries over from one request to the next.
  ''' </summary>
  Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
    Get
      Return True
    End Get
  End Property

  Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
    Dim req As HttpRequest = context.Request
    ' All three actions read or write inside this one physical folder, which SiteTests reaches on
    ' disk as PastaExemplo/App_Data/Arquivos.
    Dim pasta As String = context.Server.MapPath("~/App_Data/Arquivos")

    ' The indexer searches the query string, form, cookies and server variables. A missing "acao"
    ' gives Nothing and lands in Case Else.
    Select Case req("acao")
      Case "upload"
        ' ?acao=upload[&sobrescrever=1][&nome=...], with the file as the first form file.
        Dim servico As New ServicoUpload(req.Files(0))
        ' Path.GetFileName drops any folders the client puts before the name. An explicit "nome"
        ' is passed on as given, and Salvar must reject one that leads out of the folder.
        Dim nome As String = If(String.IsNullOrEmpty(req("nome")), Path.GetFileName(req.Files(0).FileName), req("nome"))
        ' ToLower makes the check case-insensitive, so "FOTO.JPG" gets the transformations. A name
        ' with no extension gives "" and skips them.
        If Array.IndexOf({".jpg", ".jpeg", ".gif", ".bmp", ".png"}, Path.GetExtension(nome).ToLower()) >= 0 Then
          ' Each transformation writes a file next to the saved one with its suffix added. For
          ' x.jpg, SiteTests expects x_corte.jpg at 100x100 and x_mini.jpg at 50x50.
          servico.Transformacao.Add(New Corte(100, 100, "_corte"))
          servico.Transformacao.Add(New Redimensionamento(50, 50, "_mini"))
        End If
        Try
          ' Only "sobrescrever=1" replaces an existing file; otherwise SiteTests expects a
          ' numbered name such as x(1).jpg. The reply body is the name actually stored.
          context.Response.Write(servico.Salvar(pasta, req("sobrescrever") = "1", nome).Name)
        Catch ex As ArgumentException
          ' SiteTests relies on this: a name such as "..\fora.jpg" must come back as 400, with the
          ' exception text as the body.
          context.Response.StatusCode = 400
          context.Response.Write(ex.Message)
        End Try

      ' GetFileName keeps only the last segment of "nome", so the file is always looked up
      ' directly inside the folder. DownloadTests expect an attachment Content-Disposition and the
      ' exact Content-Length.
      Case "download"
        ' ?acao=download&nome=...
        Download.ExecutarDownload(Path.Combine(pasta, Path.GetFileName(req("nome"))))

      Case "email"
        ' ?acao=email&para=a@x;b@y&destinatario=...[&anexo=...][&usuario=...&senha=...]
        Dim variaveis As New Dictionary(Of String, String) From {{"[NOME]", req("destinatario")}}
        ' "para" may hold several addresses separated by ';'. EmailTests expect only the first in
        ' the To header, all of them in the server's X-RcptTo, and no Bcc header. "[NOME]" in
        ' Modelo.htm is replaced with "destinatario".
        Dim servico As New ServicoEmail("site@exemplo.com.br", "Site de exemplo", "Mensagem do site", _
                                        context.Server.MapPath("~/Modelo.htm"), variaveis, req("para"))
        ' The attachment name is resolved the same way as a download: only its last segment,
        ' inside the folder.
        If Not String.IsNullOrEmpty(req("anexo")) Then servico.AdicionarAnexo(Path.Combine(pasta, Path.GetFileName(req("anexo"))))
        ' Without "usuario" the overload without credentials is used; "senha" is read only when
        ' "usuario" is present.
        If String.IsNullOrEmpty(req("usuario")) Then
          servico.Enviar()
        Else
          servico.Enviar(req("usuario"), req("senha"))
        End If
        ' This is written only if Enviar returned without throwing; EmailTests wait for exactly
        ' this text.
        context.Response.Write("enviado")

      Case Else
        ' An unknown or missing action gets a 404 with an empty body.
        context.Response.StatusCode = 404
    End Select
  End Sub

End Class
