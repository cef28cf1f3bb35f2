' Holds the user-facing record messages in two classes with matching field names: Fixas with
' hard-coded Portuguese texts and Config with values read from appSettings under keys equal to the
' field names. Callers choose one class or the other by which one they reference.
Namespace Mensagens

  ''' <summary>
  ''' Fields are Shared and not ReadOnly, so any assignment changes the text for every later reader
  ''' in the application domain.
  ''' </summary>
  Public Class Fixas
    Public Shared TituloLista As String = "Selecione um item na lista para gerenciar"
    Public Shared TituloDetalhes As String = "Detalhes do item"
    Public Shared RegistroNaoEncontrado As String = "Nenhum registro foi encontrado"
    Public Shared SucessoInclusao As String = "Registro incluido com sucesso"
    Public Shared SucessoAtualizacao As String = "Registro atualizado com sucesso"
    Public Shared SucessoExclusao As String = "Registro(s) excluido(s) com sucesso"
    Public Shared ErroExclusao As String = "Selecione os itens da lista a serem excluidos"
    Public Shared CamposObrigatorios As String = "Campos assinalados com (*) são obrigatorios"
    Public Shared ExcluirSelecionados As String = "Excluir selecionados"
    ''' <summary>
    ''' Holds JavaScript rather than display text: it evaluates to the user's answer in a
    ''' confirmation dialog.
    ''' </summary>
    Public Shared ConfirmarExclusao As String = "return confirm('Confirma a exclusão?');"

  End Class

  ''' <summary>
  ''' Each field is read once, when the class is first used, so later changes to appSettings are not
  ''' seen until the application restarts.
  ''' </summary>
  Public Class Config

    ''' <summary>
    ''' A key absent from appSettings yields Nothing, not an empty string.
    ''' </summary>
    Public Shared TituloLista As String = System.Configuration.ConfigurationManager.AppSettings("TituloLista")
    Public Shared TituloDetalhes As String = System.Configuration.ConfigurationManager.AppSettings("TituloDetalhes")
    Public Shared RegistroNaoEncontrado As String = System.Configuration.ConfigurationManager.AppSettings("RegistroNaoEncontrado")
    Public Shared SucessoInclusao As String = System.Configuration.ConfigurationManager.AppSettings("SucessoInclusao")
    Public Shared SucessoAtualizacao As String = System.Configuration.ConfigurationManager.AppSettings("SucessoAtualizacao")
    Public Shared SucessoExclusao As String = System.Configuration.ConfigurationManager.AppSettings("SucessoExclusao")
    Public Shared ErroExclusao As String = System.Configuration.ConfigurationManager.AppSettings("ErroExclusao")
    Public Shared CamposObrigatorios As String = System.Configuration.ConfigurationManager.AppSettings("CamposObrigatorios")
    Public Shared ExcluirSelecionados As String = System.Configuration.ConfigurationManager.AppSettings("ExcluirSelecionados")
    Public Shared ConfirmarExclusao As String = System.Configuration.ConfigurationManager.AppSettings("ConfirmarExclusao")

  End Class

End Namespace
