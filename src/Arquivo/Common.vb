' Builds a derived file path by putting a suffix just before the extension, e.g. "C:\a\foto.jpg"
' with "_p" gives "C:\a\foto_p.jpg".
Imports System.IO

Namespace Arquivo
	Public Class Common

		Private Sub New()
		End Sub

		Public Shared Function AplicarSufixo(ByVal PathArquivo As String, ByVal Sufixo As String) As String
			Return PathArquivo.Substring(0, PathArquivo.LastIndexOf(".")) & Sufixo & Path.GetExtension(PathArquivo)
		End Function

	End Class
End Namespace
