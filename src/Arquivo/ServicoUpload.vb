' Saves an uploaded HTTP file into a directory, creating the directory if needed, and then runs
' every transformation in Transformacao on the saved file. A name clash is settled either by
' deleting the existing file or by numbering the new name, and every candidate path is checked to
' stay inside the target directory.
Imports System.IO
Imports System.Web

Namespace Arquivo

	Public Class ServicoUpload

		Public Property Arquivo() As HttpPostedFile

		Public ReadOnly Property Transformacao() As New List(Of ITransformacao)

		Public Sub New(ByVal Arquivo As HttpPostedFile)
			Me.Arquivo = Arquivo
		End Sub

		Public Function Salvar(ByVal CaminhoDiretorio As String, ByVal Sobrescrever As Boolean) As FileInfo
			' GetFileName keeps only the last segment of the name the client sent, dropping any
			' folder part.
			Return Salvar(CaminhoDiretorio, Sobrescrever, Path.GetFileName(Me.Arquivo.FileName))
		End Function

		Public Function Salvar(ByVal CaminhoDiretorio As String, ByVal Sobrescrever As Boolean, ByVal NomeArquivo As String) As FileInfo
			Dim diretorio As New DirectoryInfo(CaminhoDiretorio)
			If Not diretorio.Exists Then diretorio.Create()

			Dim nome As String = NomeArquivo

			Dim arquivoFinal As FileInfo = ArquivoNoDiretorio(diretorio, nome)

			' When Sobrescrever is false, or no file exists yet, the loop below finds a free name
			' instead.
			If arquivoFinal.Exists AndAlso Sobrescrever Then
				arquivoFinal.Delete()
			Else
				Dim contador As Integer = 0
				Do While arquivoFinal.Exists
					contador += 1
					' Numbers are always built from the original name; with foto.jpg and
					' foto(1).jpg present, the result is foto(2).jpg.
					nome = String.Format("{0}({1}){2}", NomeArquivo.Substring(0, NomeArquivo.LastIndexOf(".")), contador, Path.GetExtension(NomeArquivo))
					arquivoFinal = ArquivoNoDiretorio(diretorio, nome)
				Loop
			End If

			Me.Arquivo.SaveAs(arquivoFinal.FullName)

			Dim t As ITransformacao
			' Each transformation gets the saved upload as its own input, so list entries do not
			' feed one another; only a step's own Transformacao chain does that.
			For Each t In Transformacao
				t.ArquivoEntrada = arquivoFinal
				t.Aplicar()
			Next

			Return arquivoFinal
		End Function

		Private Shared Function ArquivoNoDiretorio(ByVal diretorio As DirectoryInfo, ByVal nome As String) As FileInfo
			Dim arquivo As New FileInfo(diretorio.FullName & "\" & nome)
			' The trailing separator keeps a sibling folder such as "uploads2" from passing the
			' check for "uploads", and a name containing ".." that resolves outside the folder
			' fails it.
			Dim baseDir As String = diretorio.FullName.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
			If Not arquivo.FullName.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
				Throw New ArgumentException("O arquivo deve ficar dentro do diretório de destino.", "NomeArquivo")
			End If
			Return arquivo
		End Function

	End Class
End Namespace
