Imports System.Security.Cryptography
Imports System.Text

Namespace Cyraren.RotinasBase

    ''' <summary>
    ''' Encrypts a text with a key and decrypts it back with the same key. The encrypted text is
    ''' Base64 of the text's bytes mixed with a keystream drawn from the key, followed by a 4-byte
    ''' check of key and text: a wrong key or a damaged text leaves Valido False. 80 characters of
    ''' text give 112 characters, printable, without quotes or spaces.
    ''' </summary>
    Public Class clsSSCriptar
        Private m_Texto As String = ""
        Private m_Valido As Boolean = False
        Private m_CodigoSeguranca As String = ""

        Public ReadOnly Property Texto() As String
            Get
                Return m_Texto
            End Get
        End Property
        Public ReadOnly Property Valido() As Boolean
            Get
                Return m_Valido
            End Get
        End Property
        ''' <summary>
        ''' Code derived from the last text and key given to DoEncrypta, shaped "000-000000".
        ''' </summary>
        Public ReadOnly Property CodigoSeguranca() As String
            Get
                Return m_CodigoSeguranca
            End Get
        End Property

        Public Sub DoEncrypta(ByVal sTexto As String, ByVal sChave As String)
            Dim Dados() As Byte = Encoding.UTF8.GetBytes("" & sTexto)
            Dim Controlo() As Byte = Resumo("C" & sChave & ChrW(0) & sTexto)
            Dim Saida(Dados.Length + 3) As Byte
            Mistura(Dados, sChave).CopyTo(Saida, 0)
            Array.Copy(Controlo, 0, Saida, Dados.Length, 4)
            m_Texto = Convert.ToBase64String(Saida)
            m_Valido = True
            Dim Codigo() As Byte = Resumo("S" & sChave & ChrW(0) & sTexto)
            m_CodigoSeguranca = (BitConverter.ToUInt32(Codigo, 0) Mod 1000UI).ToString("000") & "-" & _
                (BitConverter.ToUInt32(Codigo, 4) Mod 1000000UI).ToString("000000")
        End Sub

        Public Sub DoDescrypta(ByVal sTexto As String, ByVal sChave As String)
            Dim Entrada() As Byte
            m_Texto = ""
            m_Valido = False
            Try
                Entrada = Convert.FromBase64String(Trim("" & sTexto))
            Catch ex As FormatException
                Exit Sub
            End Try
            If Entrada.Length < 4 Then Exit Sub
            Dim Dados(Entrada.Length - 5) As Byte
            Array.Copy(Entrada, Dados, Dados.Length)
            Dim sClaro As String = Encoding.UTF8.GetString(Mistura(Dados, sChave))
            Dim Controlo() As Byte = Resumo("C" & sChave & ChrW(0) & sClaro)
            For i As Integer = 0 To 3
                If Controlo(i) <> Entrada(Dados.Length + i) Then Exit Sub
            Next
            m_Texto = sClaro
            m_Valido = True
        End Sub

        ''' <summary>
        ''' XOR with a keystream of SHA-256 blocks of the key and a block counter; applied twice it
        ''' gives the bytes back.
        ''' </summary>
        Private Shared Function Mistura(ByVal Dados() As Byte, ByVal sChave As String) As Byte()
            Dim Saida(Dados.Length - 1) As Byte
            Dim Bloco() As Byte = Nothing
            For i As Integer = 0 To Dados.Length - 1
                If i Mod 32 = 0 Then Bloco = Resumo("K" & sChave & ChrW(0) & (i \ 32).ToString)
                Saida(i) = Dados(i) Xor Bloco(i Mod 32)
            Next
            Return Saida
        End Function

        Private Shared Function Resumo(ByVal sTexto As String) As Byte()
            Using Sha As SHA256 = SHA256.Create()
                Return Sha.ComputeHash(Encoding.UTF8.GetBytes(sTexto))
            End Using
        End Function
    End Class

    ''' <summary>The users' passwords (ClsGereUsers) use the same encryption.</summary>
    Public Class ClsSSCriptarOld
        Inherits clsSSCriptar
    End Class

End Namespace

Namespace Cyraren.SSCriptar

    ''' <summary>The "[SS]" database password (GlobaisGerais.DescodificarSenha) uses the same encryption.</summary>
    Public Class Cls2001Criptar
        Inherits RotinasBase.clsSSCriptar
    End Class

    Public Class cls0000Criptar
        Inherits RotinasBase.clsSSCriptar
    End Class

End Namespace
