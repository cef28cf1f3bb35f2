''' <summary>
''' Carries an operation's status code and message: Codigo 0 means a result was stored, 1 an error
''' recorded through InserirErro, 2 an empty or Nothing result; Retorno(Of T) adds the typed result
''' and sets the code when it is assigned.
''' </summary>
Public Class Retorno
  Private _Codigo As Byte
  Private _Mensagem As String

  #Region "Propriedades"
  Public Property Codigo() As Byte
    Get
      Return _Codigo
    End Get
    Set(ByVal value As Byte)
      _Codigo = value
    End Set
  End Property

  Public Property Mensagem() As String
    Get
      Return _Mensagem
    End Get
    Set(ByVal value As String)
      _Mensagem = value
    End Set
  End Property
#End Region

  Public Sub InserirErro(ByVal Erro As Exception)
    ' Walks the InnerException chain, but each pass overwrites Mensagem, so the innermost
    ' exception's message and stack trace are what remain.
    Do Until (Erro Is Nothing)
      Codigo = 1
      Mensagem = Erro.Message + ControlChars.NewLine + "Stack trace:" + ControlChars.NewLine + Erro.StackTrace + _
                 ControlChars.NewLine
      Erro = Erro.InnerException
    Loop
  End Sub
  Public Sub InserirErro(ByVal ErroAmigavel As String)
    Codigo = 1
    Mensagem = ErroAmigavel
  End Sub

End Class

Public Class Retorno(Of T)
  Inherits Retorno

  Private _Resultado As T

  Sub New()
  End Sub
  Sub New(ByVal Resultado As T)
    Me.Resultado = Resultado
  End Sub


  Public Property Resultado() As T
    Get
      Return _Resultado
    End Get
    Set(ByVal value As T)
      ' e.g. an empty List(Of Integer) gives Codigo 2 and leaves the previous _Resultado
      ' unchanged; a non-list value or a list with items gives Codigo 0 and is stored.
      If value Is Nothing OrElse (value.GetType().GetInterface("IList") IsNot Nothing AndAlso CType(value, IList).Count < 1) Then
        Codigo = 2
      Else
        Codigo = 0
        _Resultado = value
      End If

    End Set
  End Property

End Class
