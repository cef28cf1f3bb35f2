' Grabs one frame of a video as a JPEG by running the FFmpeg executable named in the FFMpegPath
' app setting, at the offset given by Segundos. Aplicar splits Segundos into hours, minutes and
' seconds for FFmpeg's -ss argument and writes the image beside the video under a suffixed name
' with a .jpg extension. After FFmpeg exits, the JPEG is passed to the chained Transformacao, if
' one is set. ArquivoSaida stays Nothing until Aplicar has run.
Imports System.IO
Imports System.Configuration
Imports System.Diagnostics

Namespace Arquivo.Video
    Public Class Thumbnail
        Implements ITransformacao

        ''' <summary>
        ''' Offset from the start of the video; the default 0 takes the first frame.
        ''' </summary>
        Private _Segundos As Integer
        Public Property Segundos() As Integer
            Get
                Return _Segundos
            End Get
            Set(ByVal value As Integer)
                _Segundos = value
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
                Return _ArquivoSaida
            End Get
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

        Private _Transformacao As ITransformacao
        Public Property Transformacao() As ITransformacao Implements ITransformacao.Transformacao
            Get
                Return _Transformacao
            End Get
            Set(ByVal value As ITransformacao)
                _Transformacao = value
            End Set
        End Property

        Public Sub Aplicar() Implements ITransformacao.Aplicar

            ' Checked first, so a missing setting throws before any output path is built.
            If String.IsNullOrEmpty(ConfigurationManager.AppSettings("FFMpegPath")) Then
                Throw New ConfigurationErrorsException("Para utilizar Soltenor.Common.Arquivo.Video.Thumbnail você precisa ter o arquivo ffmpeg.exe e precisa criar uma chave chamada 'FFMpegPath' com o caminho deste arquivo dentro de <appSettings>!")
            End If

            Dim horas, minutos, segs As Integer
            segs = Segundos
            ' DivRem returns the quotient and leaves the remainder in its last argument; 3725
            ' seconds gives 62 minutes and 5 seconds, then 1 hour and 2 minutes, so the offset is
            ' 01:02:05. Values under 60 leave hours and minutes at 0.
            If segs >= 60 Then
                minutos = Math.DivRem(segs, 60, segs)

                If minutos >= 60 Then
                    horas = Math.DivRem(minutos, 60, minutos)
                End If
            End If

            ' The suffixed video path gets a .jpg extension, and the "00" formats below pad each
            ' part of the offset to two digits, e.g. 00:02:05.
            _ArquivoSaida = New FileInfo(Path.ChangeExtension(Common.AplicarSufixo(ArquivoEntrada.FullName, SufixoArquivoSaida), ".jpg"))

            ' -y overwrites an existing thumbnail, -vframes 1 takes a single frame, and -an drops
            ' audio. The next step waits until FFmpeg has written the JPEG.
            Using ffmpeg As Process = Process.Start(ConfigurationManager.AppSettings("FFMpegPath"), _
            String.Format(" -y -i ""{0}"" -vframes 1 -ss {2:00}:{3:00}:{4:00} -an -vcodec mjpeg -f rawvideo ""{1}""", _
            ArquivoEntrada.FullName, _
            ArquivoSaida.FullName, _
            horas, _
            minutos, _
            segs))
                ffmpeg.WaitForExit()
            End Using

            ' The chained step receives the JPEG, not the video.
            If Not Transformacao Is Nothing Then
                Transformacao.ArquivoEntrada = ArquivoSaida
                Transformacao.Aplicar()
            End If
        End Sub

    End Class
End Namespace
