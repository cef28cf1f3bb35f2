Imports System.IO
Imports System.Web

Public Class Download

  'Funcão de Download
  Public Shared Sub ExecutarDownload(ByVal FullPath As String)
    ' Errors are collected here and thrown again, so a missing file or a failed transfer reaches
    ' the caller.
    Dim Erros As New ArrayList
        Try
            'Cria um objeto Arquivo
            Dim Fi As New FileInfo(FullPath)
            Dim Name As String = Fi.Name
            Dim Ext As String = Fi.Extension

            'Cria um acesso a arquivo 
            Using Arq As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.Read)

                'Limpa todos os dados no Response
                'Instrui o Header response ao browser e solicita Download do arquivo
                HttpContext.Current.Response.ClearHeaders()
                HttpContext.Current.Response.ClearContent()
                HttpContext.Current.Response.Clear()
                HttpContext.Current.Response.ContentType = "application/download"
                ' The attachment disposition makes the browser save the file instead of displaying it.
                HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename=""" & Name & """")
                ' This is the file size in bytes, so the browser knows where the body ends.
                HttpContext.Current.Response.AddHeader("Content-Length", Fi.Length.ToString())

                'Cria um buffer de bytes
                Dim buffer(Fi.Length - 1) As Byte
                ' The buffer holds the whole file, so each Read asks for everything at once. An empty
                ' file gives an empty buffer and skips the loop.
                Dim currentRead As Integer = 0
                'Tamanho total do arquivo
                Dim total As Long = Arq.Length

                'Instrui um loop para transferir os dados por meio de blocos.
                While total > 0
                    'Verifica se o Cliente ainda está conectado
                    If HttpContext.Current.Response.IsClientConnected Then
                        'Se o cliente estiver conectado, lê os dados em blocos para o Buffer
                        currentRead = Arq.Read(buffer, 0, CInt(Fi.Length))
                        'Escreve os dados no stream de saída
                        HttpContext.Current.Response.OutputStream.Write(buffer, 0, currentRead)
                        'faz com que o Servidor transmita ao cliente os dados do Buffer
                        HttpContext.Current.Response.Flush()
                        'Subtrai a quantidade de bytes lidos do total de bytes do arquivo
                        total = (total - currentRead)
                    Else
                        'Se não houver conexão o total será -1 e o loop será finalizado
                        total = -1
                    End If
                End While

                'Limpa todos os dados no response e finaliza a conexão
                ' Headers can be cleared only while none has been flushed, that is when nothing was read.
                If currentRead = 0 Then HttpContext.Current.Response.ClearHeaders()
                ' Clearing after the flushes only discards what is still buffered. Bytes already
                ' flushed have reached the client.
                HttpContext.Current.Response.ClearContent()
                HttpContext.Current.Response.Clear()
            End Using
        Catch ex As Exception
            Erros.Add(ex.Message)
            Throw
        End Try
  End Sub

End Class
