' Builds a MailMessage from a template file with text substitution and sends it through
' SmtpClient. Each constructor turns its recipients into a list and calls Inicializacao, which
' sets sender, subject and recipients, reads the template and replaces each key of Variaveis with
' its value. SMTP may be set before Enviar to override the client's default host, and attachments
' are added to the same message before sending. Enviar writes trace warnings through
' HttpContext.Current, so it needs a current HTTP context. ObterCorpo repeats the substitution
' without building a message.
Imports System.IO
Imports System.Text
Imports System.Net.Mail
Imports System.Net
Imports System.Web

Namespace Mail

Public Class ServicoEmail

    Private _Email As MailMessage

    Public Property Email() As MailMessage
        Get
            Return Me._Email
        End Get
        Set(ByVal value As MailMessage)
            Me._Email = value
        End Set
    End Property

    ''' <summary>
    ''' Read by both Enviar overloads, where Nothing or an empty string leaves the SmtpClient's
    ''' default host in place.
    ''' </summary>
    Public WriteOnly Property SMTP() As String
        Set(ByVal value As String)
            _SMTP = value
        End Set
    End Property
    Private _SMTP As String

    ''' <summary>
    ''' With no recipient list the message is built with an empty To collection.
    ''' </summary>
    Public Sub New(ByVal EnderecoDe As String, ByVal NomeDe As String, ByVal Assunto As String, ByVal CaminhoTemplate As String, ByVal Variaveis As Dictionary(Of String, String))
        Dim EnderecosPara As New List(Of MailAddress)
        Inicializacao(EnderecoDe, NomeDe, Assunto, CaminhoTemplate, Variaveis, EnderecosPara)
    End Sub

    Public Sub New(ByVal EnderecoDe As String, ByVal NomeDe As String, ByVal Assunto As String, ByVal CaminhoTemplate As String, ByVal Variaveis As Dictionary(Of String, String), ByVal EnderecosPara As String)
        Dim EnderecosParaLista As New List(Of MailAddress)
        ' Splits on ';' without trimming, so an empty piece, as from a trailing ';', reaches
        ' MailAddress, which rejects empty strings.
        For Each End_Para As String In EnderecosPara.Split(";"c)
            Dim End_ParaObj As New MailAddress(End_Para)
            EnderecosParaLista.Add(End_ParaObj)
        Next

        Inicializacao(EnderecoDe, NomeDe, Assunto, CaminhoTemplate, Variaveis, EnderecosParaLista)
    End Sub

    Public Sub New(ByVal EnderecoDe As String, ByVal NomeDe As String, ByVal Assunto As String, ByVal CaminhoTemplate As String, ByVal Variaveis As Dictionary(Of String, String), ByVal EnderecosPara As List(Of MailAddress))
        Inicializacao(EnderecoDe, NomeDe, Assunto, CaminhoTemplate, Variaveis, EnderecosPara)
    End Sub

    Private Sub Inicializacao(ByVal EnderecoDe As String, ByVal NomeDe As String, ByVal Assunto As String, ByVal CaminhoTemplate As String, ByVal Variaveis As Dictionary(Of String, String), ByVal EnderecosPara As List(Of MailAddress))
        Email = New MailMessage
        Email.From = New MailAddress(EnderecoDe, NomeDe)
        ' The body is HTML only for a .htm or .html template, compared after ToLower; e.g.
        ' "Modelo.HTML" gives True, "modelo.txt" False.
        Email.IsBodyHtml = (Path.GetExtension(CaminhoTemplate).ToLower = ".htm") OrElse (Path.GetExtension(CaminhoTemplate).ToLower = ".html")
        Email.Subject = Assunto

        ' e.g. recipients [a, b, c]: a goes to To, b and c to Bcc, so b and c are hidden from the
        ' other recipients.
        If EnderecosPara.Count > 0 Then
            Dim IsFirst As Boolean = True
            For Each End_Para As MailAddress In EnderecosPara
                If IsFirst Then
                    Email.To.Add(End_Para)
                    IsFirst = False
                Else
                    Email.Bcc.Add(End_Para)
                End If
            Next
        End If

        'Local onde estará o template do email
        Dim sr As StreamReader = New StreamReader(CaminhoTemplate)
        ' The whole template is read into memory with StreamReader's default UTF-8 decoding and
        ' byte-order-mark detection.
        Dim sbCorpo As New StringBuilder(sr.ReadToEnd)

        sr.Close()

    'Caso o usuário não informe nenhuma váriavel, não são feitas todas as Replaces no Body
        If Not Variaveis Is Nothing Then
            For Each Variavel As String In Variaveis.Keys
                ' Replace is literal and runs once per key in dictionary order, so keys carry
                ' their own delimiters; e.g. {"#TOTAL#": "42"} turns "Total: #TOTAL#" into "Total:
                ' 42", and a value containing a later key is replaced again.
                sbCorpo = sbCorpo.Replace(Variavel, Variaveis(Variavel))
            Next
        End If

        Email.Body = sbCorpo.ToString()

    End Sub

    Public Sub Enviar()
    Dim Serv As New SmtpClient
        If Not String.IsNullOrEmpty(_SMTP) Then Serv.Host = _SMTP

    ' These diagnostics run before Send, so the host and addresses are recorded even if sending
    ' fails.
    HttpContext.Current.Trace.Warn("_SMTP:", _SMTP)
    HttpContext.Current.Trace.Warn("Serv.Host", Serv.Host)

    HttpContext.Current.Trace.Warn("Me.Email.From.ToString", Me.Email.From.ToString)
    HttpContext.Current.Trace.Warn("Me.Email.To.ToString", Me.Email.To.ToString)
    HttpContext.Current.Trace.Warn("Me.Email.Bcc.Count", CStr(Me.Email.Bcc.Count))

    Serv.Send(Email)
    End Sub

    ''' <summary>
    ''' Same as Enviar() but authenticates with the given user name and password instead of the
    ''' default credentials.
    ''' </summary>
    Public Sub Enviar(ByVal Usuario As String, ByVal Senha As String)
    Dim Cred As New NetworkCredential
    Cred.UserName = Usuario
    Cred.Password = Senha

    Dim Serv As New SmtpClient
    ' Set before Credentials because assigning UseDefaultCredentials resets Credentials; reversing
    ' the order would drop the user name and password.
    Serv.UseDefaultCredentials = False
    Serv.Credentials = Cred
    If Not String.IsNullOrEmpty(_SMTP) Then Serv.Host = _SMTP

        HttpContext.Current.Trace.Warn("_SMTP:", _SMTP)
        HttpContext.Current.Trace.Warn("Serv.Host", Serv.Host)

        HttpContext.Current.Trace.Warn("Me.Email.From.ToString", Me.Email.From.ToString)
        HttpContext.Current.Trace.Warn("Me.Email.To.ToString", Me.Email.To.ToString)
        HttpContext.Current.Trace.Warn("Me.Email.Bcc.Count", CStr(Me.Email.Bcc.Count))

        Serv.Send(Email)
    End Sub


  Public Sub AdicionarAnexo(ByVal CaminhoArquivo As String)
    ' Attachments go on the current Email, so this must run after construction and before Enviar.
    Dim Anexo As New Attachment(CaminhoArquivo)
    Email.Attachments.Add(Anexo)
  End Sub

    ''' <summary>
    ''' Same read-and-replace as Inicializacao, returning only the body text; Nothing for Variaveis
    ''' returns the template unchanged.
    ''' </summary>
    Public Shared Function ObterCorpo(ByVal CaminhoTemplate As String, ByVal Variaveis As Dictionary(Of String, String)) As String
        'Local onde estará o template do email
        Dim sr As StreamReader = New StreamReader(CaminhoTemplate)
        Dim sbCorpo As New StringBuilder(sr.ReadToEnd)

        sr.Close()

       'Caso o usuário não informe nenhuma váriavel, não são feitas todas as Replaces no Body
        If Not Variaveis Is Nothing Then
            For Each Variavel As String In Variaveis.Keys
                sbCorpo = sbCorpo.Replace(Variavel, Variaveis(Variavel))
            Next
        End If

        Return sbCorpo.ToString()
    End Function

End Class
End Namespace
