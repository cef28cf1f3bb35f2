Imports Soltenor.Common.Utils
Imports Xunit

Public Class ValidacaoTests

  ''' <summary>
  ''' "123.456.789-09" has correct check digits and "-08" does not. The digits-only form is expected
  ''' to be refused, so the dots and dash are required. "111.111.111-11" passes the mod-11 check
  ''' digits yet must still be refused.
  ''' </summary>
  <Theory>
  <InlineData("123.456.789-09", True)>
  <InlineData("123.456.789-08", False)>
  <InlineData("12345678909", False)>
  <InlineData("111.111.111-11", False)>
  Public Sub ValidaCPF(ByVal cpf As String, ByVal valido As Boolean)
    Assert.Equal(valido, Validacao.ValidaCPF(cpf))
  End Sub

  <Fact>
  Public Sub EmailValido()
    Assert.True(Validacao.EmailValido("joao.silva@exemplo.com.br"))
    Assert.False(Validacao.EmailValido("joao.exemplo.com"))
    ' A space in the local part makes the address invalid.
    Assert.False(Validacao.EmailValido("joao silva@exemplo.com"))
  End Sub

End Class
