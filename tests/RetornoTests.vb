Imports Xunit

Public Class RetornoTests

  <Fact>
  Public Sub ResultadoDefineCodigo()
    ' A non-null result gives Codigo 0.
    Dim r As New Retorno(Of String)("ok")
    Assert.Equal(0, r.Codigo)
    Assert.Equal("ok", r.Resultado)

    ' Setting Nothing changes Codigo to 2 but keeps the earlier Resultado.
    r.Resultado = Nothing
    Assert.Equal(2, r.Codigo)
    Assert.Equal("ok", r.Resultado)

    ' An empty list also counts as no result, so Codigo is 2.
    Dim lista As New Retorno(Of List(Of Integer))(New List(Of Integer))
    Assert.Equal(2, lista.Codigo)
  End Sub

  <Fact>
  Public Sub InserirErroDefineCodigoUm()
    Dim r As New Retorno(Of String)("ok")
    ' Codigo becomes 1, and the message starts with the innermost exception's text, not the outer
    ' one's.
    r.InserirErro(New Exception("externa", New InvalidOperationException("interna")))
    Assert.Equal(1, r.Codigo)
    Assert.StartsWith("interna", r.Mensagem)

    Dim amigavel As New Retorno
    ' The string overload keeps the text exactly as given.
    amigavel.InserirErro("Tente de novo")
    Assert.Equal(1, amigavel.Codigo)
    Assert.Equal("Tente de novo", amigavel.Mensagem)
  End Sub

End Class
