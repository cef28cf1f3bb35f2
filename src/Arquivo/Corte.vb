' Crops an image file to at most Altura by Largura pixels and saves it beside the input under a
' suffixed name, in the format matching the input's extension. AlinhamentoVertical and
' AlinhamentoHorizontal choose which band of rows and columns is kept; both default to centred.
' Aplicar loads ArquivoEntrada, copies the chosen window into a new bitmap and records the output
' file. If another ITransformacao is set in Transformacao, Aplicar then gives it that output as
' its input and runs it, so steps can be chained. ArquivoSaida returns the input file until
' Aplicar has run.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Arquivo
    Namespace Imagem
        Public Class Corte
            Implements ITransformacao

            ''' <summary>
            ''' Decides which rows are kept when the image is taller than Altura.
            ''' </summary>
            Public Enum PosicaoVertical
                Acima
                Centralizada
                Abaixo
            End Enum

            ''' <summary>
            ''' Decides which columns are kept when the image is wider than Largura.
            ''' </summary>
            Public Enum PosicaoHorizontal
                Esquerda
                Centralizada
                Direita
            End Enum

            Public Sub New(ByVal Altura As Integer, ByVal Largura As Integer)
                ' With an empty suffix AplicarSufixo returns the input path unchanged, so the crop
                ' is written over the source file.
                Me.New(Altura, Largura, "")
            End Sub

            Public Sub New(ByVal Altura As Integer, ByVal Largura As Integer, ByVal SufixoArquivoSaida As String)
                Me.Altura = Altura
                Me.Largura = Largura
                Me.SufixoArquivoSaida = SufixoArquivoSaida
            End Sub

            Private _AlinhamentoVertical As PosicaoVertical = PosicaoVertical.Centralizada
            Public Property AlinhamentoVertical() As PosicaoVertical
                Get
                    Return _AlinhamentoVertical
                End Get
                Set(ByVal value As PosicaoVertical)
                    _AlinhamentoVertical = value
                End Set
            End Property

            Private _AlinhamentoHorizontal As PosicaoHorizontal = PosicaoHorizontal.Centralizada
            Public Property AlinhamentoHorizontal() As PosicaoHorizontal
                Get
                    Return _AlinhamentoHorizontal
                End Get
                Set(ByVal value As PosicaoHorizontal)
                    _AlinhamentoHorizontal = value
                End Set
            End Property

            ''' <summary>
            ''' Largest output height in pixels; a smaller image keeps its own height.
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

            ''' <summary>
            ''' Largest output width in pixels; a smaller image keeps its own width.
            ''' </summary>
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
                    ' Before Aplicar sets an output, the input file is reported, so a chain
                    ' started from an unapplied step sees the original file.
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


				Dim imgEntrada As Image = Image.FromFile(ArquivoEntrada.FullName)

                ' The target size is clamped to the image so the crop never reaches past its
                ' edges; a 300x200 image with Altura 250 and Largura 250 gives a result 250 wide
                ' and 200 tall.
                Dim altMinimo As Integer = Altura

                If imgEntrada.Height < altMinimo Then
                    altMinimo = imgEntrada.Height
                End If

                Dim largMinimo As Integer = Largura

                If imgEntrada.Width < largMinimo Then
                    largMinimo = imgEntrada.Width
                End If

                Dim y, x As Integer
                If AlinhamentoVertical = PosicaoVertical.Acima Then
                    y = 0
                ElseIf AlinhamentoVertical = PosicaoVertical.Centralizada Then
                    ' "/" yields a Double that is rounded half-to-even on assignment; height 201
                    ' with altMinimo 100 gives 101/2 = 50.5, so y = 50.
                    y = (imgEntrada.Height - altMinimo) / 2
                Else
                    ' Offsets the window so the last altMinimo rows are kept.
                    y = imgEntrada.Height - altMinimo
                End If

                If AlinhamentoHorizontal = PosicaoHorizontal.Esquerda Then
                    x = 0
                ElseIf AlinhamentoHorizontal = PosicaoHorizontal.Centralizada Then
                    x = (imgEntrada.Width - largMinimo) / 2
                Else
                    x = imgEntrada.Width - largMinimo
                End If

                ' A 24-bit RGB bitmap has no alpha channel, so any transparency in the source is
                ' not kept.
                Dim bmpSaida As New Bitmap(largMinimo, altMinimo, PixelFormat.Format24bppRgb)
                Dim grpImg As Graphics = Graphics.FromImage(bmpSaida)
                ' Source and destination rectangles are the same size, so pixels are copied from
                ' (x, y) with no scaling.
                grpImg.DrawImage(imgEntrada, New Rectangle(0, 0, largMinimo, altMinimo), x, y, largMinimo, altMinimo, GraphicsUnit.Pixel)

                ' The format is read before anything is written, so an unrecognised extension
                ' throws here and no output file is created.
                Dim formato As ImageFormat = Imagem.Common.RetornaFormato(ArquivoEntrada.FullName)

                ' Releases the file lock taken by Image.FromFile, which must happen before the
                ' save below when an empty suffix makes the output path equal the input path.
                imgEntrada.Dispose()

                ' From here on ArquivoSaida returns this new file instead of the input.
                _ArquivoSaida = New FileInfo(Global.Soltenor.Common.Arquivo.Common.AplicarSufixo(ArquivoEntrada.FullName, SufixoArquivoSaida))

                bmpSaida.Save(ArquivoSaida.FullName, formato)

                bmpSaida.Dispose()

                grpImg.Dispose()

                ' The next step reads the file just saved, so each step in a chain works on the
                ' previous step's result.
                If Not Transformacao Is Nothing Then
                    Transformacao.ArquivoEntrada = ArquivoSaida
                    Transformacao.Aplicar()
                End If

            End Sub
        End Class
    End Namespace
End Namespace
