Imports System.IO
Imports System.Net
Imports System.Drawing
Imports System.Configuration
Imports Xunit

''' <summary>
''' Upload and download through the example site, which tests/run starts.
''' </summary>
Public Class SiteTests
  ''' <summary>
  ''' The site must already be running at this URL; these tests only send requests to it.
  ''' </summary>
  Friend Shared ReadOnly Site As String = ConfigurationManager.AppSettings("SiteUrl")
  ''' <summary>
  ''' The relative setting is resolved against the test binaries' folder and made absolute.
  ''' </summary>
  Friend Shared ReadOnly PastaExemplo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("PastaExemplo")))
  ''' <summary>
  ''' This is the same folder the handler maps as ~/App_Data/Arquivos.
  ''' </summary>
  Friend Shared ReadOnly Arquivos As String = Path.Combine(PastaExemplo, "App_Data", "Arquivos")

  ' A 200x150 JPEG with a name of its own, so that tests running together don't share files.
  Friend Shared Function Imagem() As String
    ' A GUID file name keeps each call's image and its stored copies apart from every other
    ' test's.
    Dim caminho As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".jpg")
    Using bmp As New Bitmap(200, 150), g As Graphics = Graphics.FromImage(bmp)
      g.Clear(Color.Orange)
      bmp.Save(caminho, Imaging.ImageFormat.Jpeg)
    End Using
    Return caminho
  End Function

  Friend Shared Function Enviar(ByVal arquivo As String, Optional ByVal parametros As String = "") As String
    Using wc As New WebClient()
      ' The file is posted as multipart form data; the reply is the stored name. A 400 reply
      ' surfaces as a WebException.
      Return System.Text.Encoding.UTF8.GetString(wc.UploadFile(Site & "?acao=upload" & parametros, arquivo))
    End Using
  End Function

  <Fact>
  Public Sub UploadNumeraSobrescreveETransforma()
    Dim img As String = Imagem()
    Dim nome As String = Path.GetFileNameWithoutExtension(img)
    Assert.Equal(nome & ".jpg", Enviar(img))
    ' A second upload under the same name gets "(1)" instead of replacing the first.
    Assert.Equal(nome & "(1).jpg", Enviar(img))
    Assert.Equal(nome & ".jpg", Enviar(img, "&sobrescrever=1"))
    Assert.False(File.Exists(Path.Combine(Arquivos, nome & "(2).jpg")))

    ' The transformations run on the numbered copy, so their suffixes follow "(1)".
    Using corte As New Bitmap(Path.Combine(Arquivos, nome & "(1)_corte.jpg")), mini As New Bitmap(Path.Combine(Arquivos, nome & "(1)_mini.jpg"))
      Assert.Equal(New Size(100, 100), corte.Size)
      Assert.Equal(New Size(50, 50), mini.Size)
    End Using
  End Sub

  <Fact>
  Public Sub UploadComNomeProprioEForaDaPasta()
    Dim img As String = Imagem()
    Dim proprio As String = Guid.NewGuid().ToString("N") & ".png"
    ' The given name is used as is, even though the content is JPEG and the extension is .png.
    Assert.Equal(proprio, Enviar(img, "&nome=" & proprio))
    Assert.True(File.Exists(Path.Combine(Arquivos, proprio)))

    ' %5C is a backslash, so the name is "..\fora.jpg". It must be refused with 400 and nothing
    ' written one level up.
    Dim ex As WebException = Assert.Throws(Of WebException)(Function() Enviar(img, "&nome=..%5Cfora.jpg"))
    Assert.Equal(HttpStatusCode.BadRequest, CType(ex.Response, HttpWebResponse).StatusCode)
    Assert.False(File.Exists(Path.Combine(PastaExemplo, "App_Data", "fora.jpg")))
  End Sub

  <Fact>
  Public Sub DownloadDevolveOArquivo()
    Dim img As String = Imagem()
    Dim nome As String = Enviar(img)
    Using wc As New WebClient()
      ' The downloaded bytes must equal the original file, byte for byte.
      Assert.Equal(File.ReadAllBytes(img), wc.DownloadData(Site & "?acao=download&nome=" & nome))
      Assert.Equal("attachment; filename=""" & nome & """", wc.ResponseHeaders("Content-Disposition"))
      Assert.Equal(New FileInfo(img).Length.ToString(), wc.ResponseHeaders("Content-Length"))
    End Using
    ' The download has closed the file: no process holds it open.
    Dim ls As New ProcessStartInfo("bash", "-c ""ls -l /proc/*/fd 2>/dev/null""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
    Using p As Process = Process.Start(ls)
      Assert.DoesNotContain(Path.Combine(Arquivos, nome), p.StandardOutput.ReadToEnd())
    End Using
  End Sub

End Class
