Imports System.IO
Imports System.Drawing
Imports System.Configuration
Imports Soltenor.Common.Arquivo.Imagem
Imports Soltenor.Common.Arquivo.Video
Imports Xunit

Public Class VideoTests

  ' A 62-second test pattern video made with ffmpeg's lavfi source.
  Private Shared Function Video() As FileInfo
    ' Each video goes into its own random folder, so the outputs of different tests never collide.
    Dim pasta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Directory.CreateDirectory(pasta)
    Dim caminho As String = Path.Combine(pasta, "clip.avi")
    ' The ffmpeg path comes from appSettings. WaitForExit ensures the file is complete before it
    ' is used.
    Using p As Process = Process.Start(ConfigurationManager.AppSettings("FFMpegPath"), _
        String.Format("-v error -f lavfi -i testsrc=duration=62:size=160x120:rate=5 ""{0}""", caminho))
      p.WaitForExit()
    End Using
    Return New FileInfo(caminho)
  End Function

  <Fact>
  Public Sub ConversaoGravaComSufixoENovaExtensaoEEncadeia()
    Dim conversao As New Conversao()
    conversao.SufixoArquivoSaida = "_c"
    conversao.Transformacao = New Thumbnail()
    conversao.ArquivoEntrada = Video()
    conversao.Aplicar()

    ' The output goes next to the input with the suffix added and the .flv extension.
    Assert.Equal(Path.Combine(conversao.ArquivoEntrada.DirectoryName, "clip_c.flv"), conversao.ArquivoSaida.FullName)
    ' Aplicar waits for FFmpeg, so the chained thumbnail has read the whole converted file.
    Assert.True(New FileInfo(conversao.Transformacao.ArquivoSaida.FullName).Length > 0)

    ' Converting again overwrites the earlier output.
    File.WriteAllText(conversao.ArquivoSaida.FullName, "x")
    ' The 1-byte "x" file is replaced by a real conversion, so its length must now exceed 1.
    conversao.Aplicar()
    Assert.True(New FileInfo(conversao.ArquivoSaida.FullName).Length > 1)
  End Sub

  <Fact>
  Public Sub ThumbnailGravaJpegAosSessentaSegundosEEncadeia()
    Dim thumb As New Thumbnail()
    ' 60 seconds falls inside the 62-second clip, so a frame exists at that time.
    thumb.Segundos = 60
    thumb.SufixoArquivoSaida = "_t"
    ' Height 60 and width 80, so the chained image is 80x60.
    thumb.Transformacao = New Redimensionamento(60, 80, "_r")
    thumb.ArquivoEntrada = Video()
    thumb.Aplicar()

    Assert.Equal("clip_t.jpg", thumb.ArquivoSaida.Name)
    Using img As New Bitmap(thumb.ArquivoSaida.FullName)
      Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
      ' The thumbnail keeps the video's own 160x120 frame size.
      Assert.Equal(New Size(160, 120), img.Size)
    End Using
    Using img As New Bitmap(thumb.Transformacao.ArquivoSaida.FullName)
      Assert.Equal(New Size(80, 60), img.Size)
    End Using
  End Sub

End Class
