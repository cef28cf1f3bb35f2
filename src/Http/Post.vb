' Sends HTTP requests through WebRequest and returns the response body as a string: one overload
' posts form-encoded key/value pairs, the other issues a GET. Both catch any exception and return
' its message instead, so an error comes back as ordinary returned text rather than as a thrown
' exception.
Imports System.Text
Imports System.Net
Imports System.IO

Namespace Http

Public Class Post

  Public Shared Function SendAndLoad(ByVal Url As String, ByVal Parametros As Dictionary(Of String, String)) As String
    Dim Resultado As String = ""
    Dim Stream As Stream = Nothing
    Dim WebResponse As WebResponse = Nothing
    Dim StreamReader As StreamReader = Nothing

    Try
      Dim WebRequest As WebRequest = WebRequest.Create(Url)
      WebRequest.Method = "POST"
      WebRequest.ContentType = "application/x-www-form-urlencoded"

      Dim Request As New StringBuilder()
      Dim Corpo As String

      If Parametros.Count > 0 Then

        For Each Chave As String In Parametros.Keys
          ' Keys and values are written as given, without URL encoding; e.g. {a:1, b:2} in
          ' enumeration order builds "a=1&b=2&".
          Request.AppendFormat("{0}={1}&", Chave, Parametros(Chave))
        Next

        ' Removes the trailing '&'; this branch runs only when at least one pair was appended, so
        ' the builder is never empty here.
        Request.Remove(Request.Length - 1, 1)

      Else
        ' With no parameters the body stays empty, and ContentLength is set again below from the
        ' zero-length buffer.
        WebRequest.ContentLength = 0
      End If

      Corpo = Request.ToString()

      Dim buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(Corpo)

      ' Uses the byte count, not the character count, so multi-byte text is measured correctly;
      ' e.g. "a=é" is 3 characters but 4 UTF-8 bytes.
      WebRequest.ContentLength = buffer.Length

      Stream = WebRequest.GetRequestStream()
      Stream.Write(buffer, 0, buffer.Length)
      Stream.Close()

      WebResponse = WebRequest.GetResponse()
      Dim ResponseStream As Stream = WebResponse.GetResponseStream()

      Dim Encoding As System.Text.Encoding = System.Text.Encoding.UTF8
      StreamReader = New StreamReader(ResponseStream, Encoding)
      Resultado = StreamReader.ReadToEnd()

    Catch ex As Exception
      Resultado = ex.Message
    Finally
      ' Each object is closed only if it was created, so an exception early in the Try leaves the
      ' later variables Nothing and they are skipped.
      If Stream IsNot Nothing Then Stream.Close()
      If WebResponse IsNot Nothing Then WebResponse.Close()
      If StreamReader IsNot Nothing Then StreamReader.Close()
    End Try

    Return Resultado
  End Function

  Public Shared Function SendAndLoad(ByVal Url As String) As String
    Dim Resultado As String = ""
    Dim Stream As Stream = Nothing
    Dim WebResponse As WebResponse = Nothing
    Dim StreamReader As StreamReader = Nothing

    Try
      Dim WebRequest As WebRequest = WebRequest.Create(Url)
      WebRequest.Method = "GET"
      WebRequest.ContentType = "application/x-www-form-urlencoded"

      WebResponse = WebRequest.GetResponse()
      Dim ResponseStream As Stream = WebResponse.GetResponseStream()
      ' The GET response is decoded as ISO-8859-1, while the POST overload decodes its response as
      ' UTF-8.
      Dim Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
      StreamReader = New StreamReader(ResponseStream, Encoding)
      Resultado = StreamReader.ReadToEnd()
    Catch ex As Exception
      Resultado = ex.Message
    Finally
      If Stream IsNot Nothing Then Stream.Close()
      If WebResponse IsNot Nothing Then WebResponse.Close()
      If StreamReader IsNot Nothing Then StreamReader.Close()
    End Try

    Return Resultado
  End Function

End Class
End Namespace
