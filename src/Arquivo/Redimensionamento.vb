' Scales an image file to exactly Largura by Altura pixels without keeping its aspect ratio, and
' saves it beside the input under a suffixed name in the input's format. Aplicar loads
' ArquivoEntrada, draws the whole image into a new bitmap of the target size and records the
' output file. It then passes that file as the input of the chained Transformacao, if one is set,
' and runs it. Until Aplicar has run, ArquivoSaida returns the input file.
Imports System.IO
Imports System.Drawing

Namespace Arquivo
    Namespace Imagem
        Public Class Redimensionamento
            Implements ITransformacao

            Public Sub New(ByVal Altura As Integer, ByVal Largura As Integer)
                ' An empty suffix leaves the path unchanged, so the resized image replaces the
                ' source file.
                Me.New(Altura, Largura, "")
            End Sub

            Public Sub New(ByVal Altura As Integer, ByVal Largura As Integer, ByVal SufixoArquivoSaida As String)
                Me.Altura = Altura
                Me.Largura = Largura
                Me.SufixoArquivoSaida = SufixoArquivoSaida
            End Sub

            ''' <summary>
            ''' Exact output height in pixels; images smaller than this are enlarged.
            ''' </summary>
            Private _Altura As Integer
            Public Property Altura() As Integer
                Get
                    Return _Altura
                End Get
                Set(ByVal value As Integer)
                    _Altura = value
                End Set
            End Property

            Private _Largura As Integer
            Public Property Largura() As Integer
                Get
                    Return _Largura
                End Get
                Set(ByVal value As Integer)
                    _Largura = value
                End Set
            End Property
            Private _ArquivoEntrada As FileInfo
            Public Property ArquivoEntrada() As FileInfo Implements ITransformacao.ArquivoEntrada
                Get
                    Return _ArquivoEntrada
                End Get
                Set(ByVal value As FileInfo)
                    _ArquivoEntrada = value
                End Set
            End Property

            Private _ArquivoSaida As FileInfo
            Public ReadOnly Property ArquivoSaida() As FileInfo Implements ITransformacao.ArquivoSaida
                Get
                    ' Falls back to the input, so reading the output before Aplicar gives the
                    ' original file.
                    Return If(_ArquivoSaida Is Nothing, _ArquivoEntrada, _ArquivoSaida)
                End Get
            End Property

            Private _Transformacao As ITransformacao
            Public Property Transformacao() As ITransformacao Implements ITransformacao.Transformacao
                Get
                    Return _Transformacao
                End Get
                Set(ByVal value As ITransformacao)
                    _Transformacao = value
                End Set
            End Property
            Private _SufixoArquivoSaida As String
            Public Property SufixoArquivoSaida() As String Implements ITransformacao.SufixoArquivoSaida
                Get
                    Return _SufixoArquivoSaida
                End Get
                Set(ByVal value As String)
                    _SufixoArquivoSaida = value
                End Set
            End Property

            Public Sub Aplicar() Implements ITransformacao.Aplicar

				Dim imgEntrada As Bitmap = Image.FromFile(ArquivoEntrada.FullName)

				' A Bitmap made from a size alone uses 32-bit ARGB, unlike the 24-bit bitmap Corte
				' creates.
				Dim bmpSaida As New Bitmap(Largura, Altura)
				Dim grpImg As Graphics = Graphics.FromImage(bmpSaida)
				' The whole source is stretched into the target rectangle, so a 400x200 image at
				' 100x100 is shrunk four times horizontally and twice vertically.
				grpImg.DrawImage(imgEntrada, 0, 0, Largura, Altura)

				' Disposing here releases the lock from Image.FromFile before the save, which
				' matters when the output path equals the input path.
				imgEntrada.Dispose()

                ' Sets the output so ArquivoSaida no longer falls back to the input.
                _ArquivoSaida = New FileInfo(Global.Soltenor.Common.Arquivo.Common.AplicarSufixo(ArquivoEntrada.FullName, SufixoArquivoSaida))

				' The encoder is chosen from the input extension, so the output keeps the input's
				' format, as in Corte.
				bmpSaida.Save(_ArquivoSaida.FullName, Imagem.Common.RetornaFormato(ArquivoEntrada.FullName))

				bmpSaida.Dispose()
				grpImg.Dispose()

                ' The chained step starts from the resized file, not from the original upload.
                If Not Transformacao Is Nothing Then
                    Transformacao.ArquivoEntrada = ArquivoSaida
                    Transformacao.Aplicar()
                End If
            End Sub

        End Class
    End Namespace
End Namespace
