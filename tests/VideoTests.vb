Imports System.IO
Imports System.Drawing
Imports System.Configuration
Imports System.Threading
Imports Soltenor.Common.Arquivo.Video
Imports Xunit

Public Class VideoTests

  ' A 62-second test pattern video made with ffmpeg's lavfi source.
  Private Shared Function Video() As FileInfo
    Dim pasta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Directory.CreateDirectory(pasta)
    Dim caminho As String = Path.Combine(pasta, "clip.avi")
    Using p As Process = Process.Start(ConfigurationManager.AppSettings("FFMpegPath"), _
        String.Format("-v error -f lavfi -i testsrc=duration=62:size=160x120:rate=5 ""{0}""", caminho))
      p.WaitForExit()
    End Using
    Return New FileInfo(caminho)
  End Function

  ' Process.Start does not wait for FFmpeg, so the file is polled until its size settles.
  Private Shared Function Esperar(ByVal arquivo As FileInfo) As Long
    Dim tamanho As Long = -1
    For i As Integer = 1 To 120
      Thread.Sleep(500)
      arquivo.Refresh()
      If arquivo.Exists AndAlso arquivo.Length > 0 AndAlso arquivo.Length = tamanho Then Return tamanho
      tamanho = If(arquivo.Exists, arquivo.Length, -1)
    Next
    Return 0
  End Function

  <Fact>
  Public Sub ConversaoGravaComSufixoENovaExtensao()
    Dim conversao As New Conversao()
    conversao.SufixoArquivoSaida = "_c"
    conversao.ArquivoEntrada = Video()
    conversao.Aplicar()

    Assert.Equal(Path.Combine(conversao.ArquivoEntrada.DirectoryName, "clip_c.flv"), conversao.ArquivoSaida.FullName)
    Assert.True(Esperar(conversao.ArquivoSaida) > 0)
  End Sub

  <Fact>
  Public Sub ThumbnailGravaJpegAosSessentaSegundos()
    Dim thumb As New Thumbnail()
    thumb.Segundos = 60
    thumb.SufixoArquivoSaida = "_t"
    thumb.ArquivoEntrada = Video()
    thumb.Aplicar()

    Assert.Equal("clip_t.jpg", thumb.ArquivoSaida.Name)
    Assert.True(Esperar(thumb.ArquivoSaida) > 0)
    Using img As New Bitmap(thumb.ArquivoSaida.FullName)
      Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
      Assert.Equal(New Size(160, 120), img.Size)
    End Using
  End Sub

End Class
