Imports Soltenor.Common.Mensagens
Imports Xunit

Public Class MensagensTests

  <Fact>
  Public Sub ConfigLeAppSettings()
    ' The Config values come from this project's appSettings. TituloDetalhes is expected to be
    ' Nothing, the result of an unset key.
    Assert.Equal("Lista de clientes", Config.TituloLista)
    Assert.Equal("return confirm('Excluir?');", Config.ConfirmarExclusao)
    Assert.Null(Config.TituloDetalhes)
    Assert.Equal("Nenhum registro foi encontrado", Fixas.RegistroNaoEncontrado)
  End Sub

End Class
