Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Soltenor.Common.Arquivo
Imports Soltenor.Common.Arquivo.Imagem
Imports Xunit

Public Class ImagemTests

  ' Draws a 200x200 image with red, blue, green and yellow quadrants (clockwise from top left).
  Private Shared Function Quadrantes(ByVal nome As String, ByVal formato As ImageFormat) As FileInfo
    ' Each call gets its own random folder, so output files from different tests never collide.
    Dim pasta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Directory.CreateDirectory(pasta)
    Dim caminho As String = Path.Combine(pasta, nome)
    Using bmp As New Bitmap(200, 200), g As Graphics = Graphics.FromImage(bmp)
      g.FillRectangle(Brushes.Red, 0, 0, 100, 100)
      g.FillRectangle(Brushes.Blue, 100, 0, 100, 100)
      ' Lime is pure green (FF00FF00), the value the alignment test expects; Color.Green would be
      ' 008000.
      g.FillRectangle(Brushes.Lime, 0, 100, 100, 100)
      g.FillRectangle(Brushes.Yellow, 100, 100, 100, 100)
      bmp.Save(caminho, formato)
    End Using
    Return New FileInfo(caminho)
  End Function

  Private Shared Function Ler(ByVal caminho As String) As Bitmap
    Using fs As New FileStream(caminho, FileMode.Open, FileAccess.Read)
      Return New Bitmap(fs)
    End Using
  End Function

  <Fact>
  Public Sub CorteGravaAoLadoComSufixoEEncadeia()
    Dim entrada As FileInfo = Quadrantes("foto.jpg", ImageFormat.Jpeg)
    ' The asserts show the first argument is height and the second width. A height of 300 on a
    ' 200-high image comes out as 200; the width is 100.
    Dim corte As New Corte(300, 100, "_c")
    ' The chained step works on the crop's output, so its file carries both suffixes:
    ' foto_c_r.jpg.
    corte.Transformacao = New Redimensionamento(20, 40, "_r")
    corte.ArquivoEntrada = entrada
    corte.Aplicar()

    Assert.Equal(Path.Combine(entrada.DirectoryName, "foto_c.jpg"), corte.ArquivoSaida.FullName)
    Using img As Bitmap = Ler(corte.ArquivoSaida.FullName)
      Assert.Equal(100, img.Width)
      Assert.Equal(200, img.Height)
      ' The output keeps the input's JPEG format.
      Assert.Equal(ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
    End Using
    Using img As Bitmap = Ler(Path.Combine(entrada.DirectoryName, "foto_c_r.jpg"))
      Assert.Equal(40, img.Width)
      Assert.Equal(20, img.Height)
      Assert.Equal(ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
    End Using
  End Sub

  ''' <summary>
  ''' A 100x100 crop of the 200x200 image: top-right gives blue (FF0000FF), bottom-left gives lime
  ''' (FF00FF00). Centred, it covers 50 to 150, so pixel (10,10) is source (60,60), red, and (90,90)
  ''' is source (140,140), yellow.
  ''' </summary>
  <Theory>
  <InlineData(Corte.PosicaoVertical.Acima, Corte.PosicaoHorizontal.Direita, "FF0000FF")>
  <InlineData(Corte.PosicaoVertical.Abaixo, Corte.PosicaoHorizontal.Esquerda, "FF00FF00")>
  <InlineData(Corte.PosicaoVertical.Centralizada, Corte.PosicaoHorizontal.Centralizada, "FFFF0000")>
  Public Sub CorteAlinhamentoEscolheAParte(ByVal vertical As Corte.PosicaoVertical, ByVal horizontal As Corte.PosicaoHorizontal, ByVal cor As String)
    ' Built without a suffix; only the output's content is checked here, not its name.
    Dim corte As New Corte(100, 100)
    corte.AlinhamentoVertical = vertical
    corte.AlinhamentoHorizontal = horizontal
    corte.ArquivoEntrada = Quadrantes("foto.png", ImageFormat.Png)
    corte.Aplicar()

    Using img As Bitmap = Ler(corte.ArquivoSaida.FullName)
      Assert.Equal(New Size(100, 100), img.Size)
      Assert.Equal(ImageFormat.Png.Guid, img.RawFormat.Guid)
      ' Centred, the crop spans the four quadrants: red at its top left, yellow at its bottom right.
      Assert.Equal(cor, img.GetPixel(10, 10).ToArgb().ToString("X8"))
      If vertical = Corte.PosicaoVertical.Centralizada Then
        Assert.Equal(Color.Yellow.ToArgb(), img.GetPixel(90, 90).ToArgb())
      End If
    End Using
  End Sub

  <Fact>
  Public Sub RedimensionamentoEsticaEEncadeia()
    Dim entrada As FileInfo = Quadrantes("foto.png", ImageFormat.Png)
    ' Height 30 and width 80 stretch the 200x200 image to 80x30, so the aspect ratio is not kept.
    Dim passo As New Redimensionamento(30, 80, "_r")
    passo.Transformacao = New Corte(10, 10, "_c")
    passo.ArquivoEntrada = entrada
    passo.Aplicar()

    Using img As Bitmap = Ler(passo.ArquivoSaida.FullName)
      Assert.Equal(New Size(80, 30), img.Size)
    End Using
    ' The chained crop works on foto_r.png, so its file is foto_r_c.png.
    Using img As Bitmap = Ler(Path.Combine(entrada.DirectoryName, "foto_r_c.png"))
      Assert.Equal(New Size(10, 10), img.Size)
    End Using
  End Sub

  <Fact>
  Public Sub RetornaFormatoPelaExtensao()
    ' The extension is matched without regard to case, and "JPEG" is accepted as well as "JPG".
    Assert.Equal(ImageFormat.Jpeg, Imagem.Common.RetornaFormato("a.JPEG"))
    ' Assert.Throws checks the exact type, so a plain Exception is expected, not a subclass.
    Assert.Throws(Of Exception)(Function() Imagem.Common.RetornaFormato("a.tif"))
  End Sub

End Class
