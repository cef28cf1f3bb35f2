' Validates user input: EmailValido checks an address against a regular expression, and ValidaCPF
' checks the punctuated form and both check digits of a CPF number. Both return False rather than
' throwing for a badly formed value, but Nothing as input is not handled.
Imports System.Text.RegularExpressions

Namespace Utils

Public Class Validacao

    Public Shared Function EmailValido(ByVal pEmail As String) As Boolean
        Dim PadraoRE As String = "^\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$"

        Dim NovoValidor As New Regex(PadraoRE)

        ' Regex.IsMatch throws ArgumentNullException when pEmail is Nothing.
        Return NovoValidor.IsMatch(pEmail)
    End Function

  Public Shared Function ValidaCPF(ByVal sourceCPF As String) As Boolean
    Dim i As Integer
    Dim j As Integer
    Dim resultado1 As Integer
    Dim resultado2 As Integer
    Dim acumulador1 As Integer = 0
    Dim acumulador2 As Integer = 0
    Dim digito As Char

    ' Only the punctuated 14-character form can pass, e.g. "123.456.789-09"; the bare 11 digits
    ' fail here.
    If sourceCPF.Length <> 14 Then
      Return False
    End If

    'tirando os caracteres especiais
    Dim CPF As String
    CPF = sourceCPF.Trim()
    CPF = CPF.Replace("-", "")
    CPF = CPF.Replace(".", "")
    'verificando o tamanho
    If CPF.Length <> 11 Then Return False
    'conferindo se é um sequencia de números
    If CPF.Equals("00000000000") Or CPF.Equals("11111111111") Or CPF.Equals("22222222222") Or _
    CPF.Equals("33333333333") Or CPF.Equals("44444444444") Or CPF.Equals("55555555555") Or _
    CPF.Equals("66666666666") Or CPF.Equals("77777777777") Or CPF.Equals("88888888888") Or _
    CPF.Equals("99999999999") Then
      Return False
    End If

    'conferindo se é um número
    For Each digito In CPF
      If Not Char.IsNumber(digito) Then Return False
    Next

    Dim arrCPF(10) As Integer
    'convertendo os números de string para inteiros
    For i = 0 To CPF.Length - 1
      arrCPF(i) = Integer.Parse(CPF.Chars(i).ToString())
    Next

    'verificação do criador
    For j = 0 To arrCPF.Length - 3
      ' Weights 10..2 and 11..3 over the first nine digits; for 123456789 this gives acumulador1 =
      ' 210 and acumulador2 = 255.
      acumulador1 += arrCPF(j) * (10 - j)
      acumulador2 += arrCPF(j) * (11 - j)
    Next

    'conferindo o primeiro digito do verificador
    resultado1 = acumulador1 Mod 11

    ' A remainder of 0 or 1 gives check digit 0, otherwise 11 minus it; 210 Mod 11 = 1, so the
    ' first digit must be 0.
    If resultado1 < 2 Then
      resultado1 = 0
    Else
      resultado1 = 11 - resultado1
    End If

    If arrCPF(9) <> resultado1 Then Return False

    'conferindo o segundo digito do verificador
    acumulador2 += resultado1 * 2
    ' The first check digit joins with weight 2; 255 + 0 * 2 = 255, 255 Mod 11 = 2, so the second
    ' digit must be 11 - 2 = 9.
    resultado2 = acumulador2 Mod 11

    If resultado2 < 2 Then
      resultado2 = 0
    Else
      resultado2 = 11 - resultado2
    End If

    If arrCPF(10) <> resultado2 Then Return False

    Return True
  End Function
End Class
End Namespace
