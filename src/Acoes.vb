''' <summary>
''' Lists numbered operation codes, with Nenhuma = 0 as the default value of an unset variable.
''' </summary>
Public Enum Acoes

  Nenhuma = 0
  Obter = 1
  Incluir = 2
  Atualizar = 3
  Excluir = 4

End Enum
