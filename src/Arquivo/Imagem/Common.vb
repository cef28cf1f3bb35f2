' Maps a path's extension, ignoring case, to the GDI+ format used to save it. Only .jpg, .jpeg,
' .gif, .bmp and .png are recognised; any other extension, or none, throws an exception that names
' the extension.
Imports System.Drawing.Imaging

Namespace Arquivo.Imagem
	Public Class Common

		Private Sub New()
		End Sub

		Public Shared Function RetornaFormato(ByVal PathArquivo As String) As ImageFormat
			If System.IO.Path.GetExtension(PathArquivo).ToLower() = ".jpg" OrElse System.IO.Path.GetExtension(PathArquivo).ToLower() = ".jpeg" Then
				Return ImageFormat.Jpeg
			ElseIf System.IO.Path.GetExtension(PathArquivo).ToLower() = ".gif" Then
				Return ImageFormat.Gif
			ElseIf System.IO.Path.GetExtension(PathArquivo).ToLower() = ".bmp" Then
				Return ImageFormat.Bmp
			ElseIf System.IO.Path.GetExtension(PathArquivo).ToLower() = ".png" Then
				Return ImageFormat.Png
			End If

			Throw New Exception(String.Format("Formato não reconhecido! Extensão: ({0})", System.IO.Path.GetExtension(PathArquivo)))
		End Function

	End Class
End Namespace
