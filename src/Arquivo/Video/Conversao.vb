' Converts a video file to another format by running the FFmpeg executable named in the FFMpegPath
' app setting. Aplicar builds the output path from the input path, SufixoArquivoSaida and the
' NovoFormato extension, runs FFmpeg and waits for it, then passes the new file to the chained
' Transformacao, if any. Unlike the image steps, ArquivoSaida stays Nothing until Aplicar has run.
Imports System.IO
Imports System.Configuration
Imports System.Diagnostics

Namespace Arquivo.Video
    Public Class Conversao
        Implements ITransformacao

        ''' <summary>
        ''' Member names are used as file extensions through ToString, so renaming one changes the
        ''' extension of the output.
        ''' </summary>
        Public Enum FormatoVideo As Byte
            avi
            wmv
            flv
            mpg
        End Enum

        ''' <summary>
        ''' Without an explicit choice, output goes to .flv.
        ''' </summary>
        Private _NovoFormato As FormatoVideo = FormatoVideo.flv
        Public Property NovoFormato() As FormatoVideo
            Get
                Return _NovoFormato
            End Get
            Set(ByVal value As FormatoVideo)
                _NovoFormato = value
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

            ' The setting is checked before any path is built or process started, so a missing key
            ' fails with no side effects.
            If String.IsNullOrEmpty(ConfigurationManager.AppSettings("FFMpegPath")) Then
                Throw New ConfigurationErrorsException("Para utilizar Soltenor.Common.Arquivo.Video.Conversao você precisa ter o arquivo ffmpeg.exe e precisa criar uma chave chamada 'FFMpegPath' com o caminho deste arquivo dentro de <appSettings>!")
            End If

            ' ChangeExtension replaces the input's extension; "C:\v\clip.avi" with suffix "_c" and
            ' flv gives "C:\v\clip_c.flv".
            _ArquivoSaida = New FileInfo(Path.ChangeExtension(Common.AplicarSufixo(ArquivoEntrada.FullName, SufixoArquivoSaida), "." & Me.NovoFormato.ToString()))

            ' Both paths are quoted so that spaces in folder names survive as one argument. -y
            ' overwrites an earlier output, and the next step waits until FFmpeg has finished.
            Using ffmpeg As Process = Process.Start(ConfigurationManager.AppSettings("FFMpegPath"), String.Format(" -y -i ""{0}"" ""{1}""", ArquivoEntrada.FullName, _ArquivoSaida.FullName))
                ffmpeg.WaitForExit()
            End Using

            ' The chained step receives the converted video as its input.
            If Not Transformacao Is Nothing Then
                Transformacao.ArquivoEntrada = ArquivoSaida
                Transformacao.Aplicar()
            End If
        End Sub

    End Class
End Namespace
