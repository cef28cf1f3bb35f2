' Declares a file step that Aplicar runs on an input file, with a suffix property, a read-only
' output file and a property of its own type, so one instance can refer to another.
Imports System.IO

Namespace Arquivo

  Public Interface ITransformacao
    Property ArquivoEntrada() As FileInfo
    Property SufixoArquivoSaida() As String
    ReadOnly Property ArquivoSaida() As FileInfo

    Sub Aplicar()
    Property Transformacao() As ITransformacao
  End Interface
End Namespace
