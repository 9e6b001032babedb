Option Strict Off
Option Explicit On
Imports PridaLor.Cyraren.SSCriptar
Imports System.Data.SqlClient

Namespace Cyraren.RotinasBase
''' <summary>
''' Shared helpers for building SQL literal text, converting dates and times, rounding tax amounts,
''' padding fixed-width text and decoding "[SS]"-prefixed strings.
''' </summary>
Module GlobaisGerais

  ''' <summary>
  ''' Uses the 24-hour "HH" pattern and wraps the result in single quotes for direct use in SQL
  ''' text, so 14:05 gives '14:05'.
  ''' </summary>
  Public Function CVHoraTextoSQL(ByVal dt As Date) As String
    Dim HSql As String
    HSql = "'" & dt.ToString("HH:mm") & "'"
    CVHoraTextoSQL = HSql
  End Function

  Public Function CVHoraTexto(ByVal dt As Date) As String
    CVHoraTexto = dt.ToString("HH:mm")
  End Function

  Public Function CVTextoData(ByVal sData As String) As Date
    ' A blank input falls back to today's date.
    If Len(Trim(sData)) = 0 Then sData = Today.ToString("yyyy-MM-dd")
    ' A hyphen at position 5 marks year-first text; any other text is read as day, month and year
    ' taken by position, so "19/11/2002" gives year 2002, month 11, day 19.
    If Mid$(sData, 5, 1) = "-" Then
      ' 2002-11-19
      CVTextoData = DateSerial(CInt(Val(Left$(sData, 4))), CInt(Val(Mid$(sData, 6, 2))), CInt(Val(Right$(sData, 2))))
    Else
      CVTextoData = DateSerial(CInt(Val(Right$(sData, 4))), CInt(Val(Mid$(sData, 4, 2))), CInt(Val(Left$(sData, 2))))
    End If
  End Function

  Public Function InverteData(ByVal dt As String) As String
    ' Swaps between year-first and day-first order and always joins with hyphens: "2002-11-19"
    ' gives "19-11-2002", and "19/11/2002" gives "2002-11-19".
    If Mid$(dt, 5, 1) = "-" Then
      InverteData = Right$(dt, 2) & "-" & Mid$(dt, 6, 2) & "-" & Left$(dt, 4)
    Else
      InverteData = Right$(dt, 4) & "-" & Mid$(dt, 4, 2) & "-" & Left$(dt, 2)
    End If
  End Function

  Public Function CVDataTextoSQL(ByVal dt As Date) As String
    Dim HSql As String
    HSql = "'" & dt.ToString("yyyy-MM-dd") & "'"
    CVDataTextoSQL = HSql
  End Function

  Public Function ValSQL(ByVal sNumero As String) As Decimal
    ' Val only accepts a dot as the decimal separator and stops at the first character it cannot
    ' read, so commas become dots first: "1,5" gives 1.5.
    sNumero = sNumero.Replace(",", ".")
    Return CDec(Val(sNumero))
  End Function

  Public Function ValMoeda(ByVal sNumero As String, ByVal nDec As Short) As Decimal
    sNumero = sNumero.Replace(",", ".")
    ' Math.Round on a Double uses round-half-to-even by default, so "2,5" with nDec 0 gives 2.
    Return CDec(Math.Round(Val(sNumero), nDec))
  End Function
  Public Function ConverteNumeroSQL(ByVal Num As String) As String
    Num = Num.Replace(",", ".")
    ConverteNumeroSQL = Num
  End Function

  Public Function CVTextoSQL(ByVal sCampo As String) As String
    ' An embedded single quote would end the SQL literal early, so it becomes an acute accent:
    ' "O'Neil" gives 'O´Neil'.
    sCampo = sCampo.Replace("'", "´")
    Return "'" & sCampo & "'"
  End Function


  Public Function CVTextoLeftSQL(ByVal Campo As String, ByVal iLen As Short) As String
    Campo = Left(Campo, iLen)
    Campo = Campo.Replace("'", "´")
    Return "'" & Campo & "'"
  End Function

  Public Function CVReverteSQL(ByRef Campo As String) As String
    ' Undoes the quote swap, and because Campo is ByRef the caller's variable is changed as well.
    Campo = Campo.Replace("´", "'")
    Return "" & Campo & ""
  End Function


  Public Function CalculoIva(ByVal IsentoIva As Boolean, _
                             ByVal Incidencia As Decimal, _
                             ByVal nTxIva As Decimal, _
                             ByVal nCasasDec As Integer) As Decimal
    Dim nValorTotal As Decimal
    Dim FatorNum As Decimal
    Dim Parte2 As Decimal

    If Not IsentoIva Then
      nValorTotal = Incidencia * nTxIva
      ' nTxIva is a fraction, not a percentage. Scaling, truncating and adding 1 when the
      ' remainder is at least 0.5 rounds half up: 12.5 * 0.23 = 2.875 becomes 287.5, then 288,
      ' then 2.88.
      FatorNum = nValorTotal * (10 ^ nCasasDec)
      Parte2 = Int(FatorNum)
      If (FatorNum - Parte2) >= 0.5 Then Parte2 += 1
      nValorTotal = Parte2 / (10 ^ nCasasDec)
    Else
      nValorTotal = decimal.Zero
    End If

    CalculoIva = nValorTotal
  End Function
#Region " Função para calcular IVA Inclusivo"
  ' Alterado em 21/09/2010 - Função para calcular IVA Inclusivo 
  Public Function CalculoIvaInc(ByVal IsentoIva As Boolean, _
                                ByVal Incidencia As Decimal, _
                                ByVal nTxIva As Double, _
                                ByVal nCasasDec As Integer) As Decimal
    Dim nValorTotal As Decimal
    Dim FatorNum As Decimal
    Dim Parte1 As Decimal
    Dim Parte2 As Decimal
    If Not IsentoIva Then
      ' Splits the tax out of a gross amount: 123 with a rate of 0.23 gives a net of 100 and tax
      ' of 23, which is then rounded as in CalculoIva.
      Parte1 = Incidencia / (1 + nTxIva)
      nValorTotal = Incidencia - Parte1
      FatorNum = nValorTotal * (10 ^ nCasasDec)
      Parte2 = Int(FatorNum)
      If (FatorNum - Parte2) >= 0.5 Then Parte2 += 1
      nValorTotal = Parte2 / (10 ^ nCasasDec)
    Else
      nValorTotal = decimal.Zero
    End If
    CalculoIvaInc = nValorTotal
  End Function
#End Region

  Public Function LeftPad(ByVal ImpCampo As String, ByVal Espacos As Integer) As String
    ' Left-aligns the trimmed text and cuts it to the width: "ab" with width 5 gives "ab   ".
    LeftPad = Left(Trim(ImpCampo) & Space(Espacos), Espacos)
  End Function
  Public Function RightPad(ByVal ImpCampo As String, ByVal Espacos As Integer) As String
    ' Right-aligns the text; text that is too long keeps its rightmost characters.
    RightPad = Right(Space(Espacos) & Trim(ImpCampo), Espacos)
  End Function
  Public Function CenterPad(ByVal ImpCampo As String, ByVal Espacos As Integer) As String
    Dim Espacos1, Espacos2 As Integer
    Espacos1 = Len(Trim(ImpCampo))
    ' An odd leftover space goes to the right: "ab" with width 5 gives " ab  ".
    Espacos2 = (Espacos - Espacos1) \ 2
    If Espacos1 > Espacos Then
      CenterPad = Mid$(Trim(ImpCampo), 1, Espacos)
    Else
      CenterPad = Mid$(Space(Espacos2) & Trim(ImpCampo) & Space(Espacos), 1, Espacos)
    End If
  End Function

  Public Function DescodificarSenha(ByVal Senha As String) As String
    Dim ClaroCriptar As String
    Dim Descripta1 As New Cls2001Criptar
    Dim Descripta0 As New cls0000Criptar
    Dim Criptografa As Boolean
    Dim i, k As Short
    ClaroCriptar = Senha
    ' Only input beginning with "[SS]" is decoded; anything else is returned unchanged.
    If Len(Senha) > 4 Then
      If Mid$(Senha, 1, 4) = "[SS]" Then
        Dim Cod As String
        Senha = Mid$(Senha, 5)
        Criptografa = True
        ' Tries the 2001 decoder first and falls back to the 0000 decoder; if both fail, the
        ' result is an empty string.
        Descripta1.DoDescrypta(Senha, "sa")
        If Descripta1.Valido = False Then
          Descripta0.DoDescrypta(Senha, "sa")
          If Descripta0.Valido Then
            Senha = Descripta0.Texto
          Else
            Criptografa = False
          End If
        Else
          Senha = Descripta1.Texto
        End If
        If Criptografa Then
          ' The first two characters set a shift (mod 7), and the first two and last two
          ' characters are dropped. With "12ABCxx", the shift is 5 and "ABC" becomes "FGH".
          k = Val(Left(Senha, 2)) Mod 7
          Cod = Mid(Senha, 3, Len(Senha) - 4)
          Senha = ""
          For i = 1 To Len(Cod)
            Senha = Senha & Chr(Asc(Mid(Cod, i, 1)) + k)
          Next i
        Else
          Senha = ""
        End If
        ClaroCriptar = Senha
      End If
    End If
    DescodificarSenha = ClaroCriptar
  End Function
End Module
End Namespace
