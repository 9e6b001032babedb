' Stand-in for Microsoft SQL Server's network side: it answers the part of the TDS protocol that
' System.Data.SqlClient on Mono uses (PRELOGIN without encryption, LOGIN7 checked against one
' user and password, SQL batches, RPC sp_executesql) and hands each statement to BaseDados.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace SqlServer

    Public Class ServidorTds
        Private m_Escuta As TcpListener
        Private m_Base As BaseDados
        Private m_Utilizador As String
        Private m_Senha As String
        Private m_Activo As Boolean

        Public Sub New(ByVal Endereco As String, ByVal Porta As Integer, ByVal Base As BaseDados, _
                       ByVal Utilizador As String, ByVal Senha As String)
            m_Escuta = New TcpListener(IPAddress.Parse(Endereco), Porta)
            m_Base = Base
            m_Utilizador = Utilizador
            m_Senha = Senha
        End Sub

        ''' <summary>The port listened on; with port 0 given, the one the system chose.</summary>
        Public ReadOnly Property Porta() As Integer
            Get
                Return CType(m_Escuta.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public Sub Iniciar()
            m_Escuta.Start()
            m_Activo = True
            Dim Tarefa As New Thread(AddressOf Aceitar)
            Tarefa.IsBackground = True
            Tarefa.Start()
        End Sub

        Public Sub Parar()
            m_Activo = False
            m_Escuta.Stop()
        End Sub

        ''' <summary>Each connection is served on its own thread.</summary>
        Private Sub Aceitar()
            While m_Activo
                Dim Cliente As TcpClient
                Try
                    Cliente = m_Escuta.AcceptTcpClient()
                Catch ex As Exception
                    Exit Sub
                End Try
                Dim Ligacao As New LigacaoTds(Cliente, m_Base, m_Utilizador, m_Senha)
                Dim Tarefa As New Thread(AddressOf Ligacao.Servir)
                Tarefa.IsBackground = True
                Tarefa.Start()
            End While
        End Sub
    End Class

    Friend Class LigacaoTds
        Private m_Cliente As TcpClient
        Private m_Fluxo As NetworkStream
        Private m_Base As BaseDados
        Private m_Utilizador As String
        Private m_Senha As String
        Private m_TamanhoPacote As Integer = 4096
        Private Shared ReadOnly Colacao() As Byte = {&H9, &H4, &HD0, &H0, &H34}

        Public Sub New(ByVal Cliente As TcpClient, ByVal Base As BaseDados, ByVal Utilizador As String, ByVal Senha As String)
            m_Cliente = Cliente
            m_Fluxo = Cliente.GetStream()
            m_Base = Base
            m_Utilizador = Utilizador
            m_Senha = Senha
        End Sub

        Public Sub Servir()
            Try
                Dim Tipo As Byte
                Do
                    Dim Dados() As Byte = LerMensagem(Tipo)
                    If Dados Is Nothing Then Exit Do
                    Select Case Tipo
                        Case &H12 : Enviar(&H4, PreLogin())
                        Case &H10 : If Not Login(Dados) Then Exit Do
                        Case &H1 : Lote(Dados)
                        Case &H3 : Rpc(Dados)
                        Case &H6
                            Dim Fim As New Escritor
                            Done(Fim, &HFD, &H20, 0, 0)
                            Enviar(&H4, Fim.Bytes)
                    End Select
                Loop
            Catch ex As IOException
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            Finally
                m_Cliente.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Reads the packets of one message (until the end-of-message status bit) and joins their
        ''' data; the status's reset bit of a pooled connection needs nothing here.
        ''' </summary>
        Private Function LerMensagem(ByRef Tipo As Byte) As Byte()
            Dim Mensagem As New MemoryStream
            Dim Cabecalho(7) As Byte
            Do
                If Not LerTudo(Cabecalho) Then Return Nothing
                Tipo = Cabecalho(0)
                Dim Corpo(CInt(Cabecalho(2)) * 256 + Cabecalho(3) - 9) As Byte
                If Not LerTudo(Corpo) Then Return Nothing
                Mensagem.Write(Corpo, 0, Corpo.Length)
                If (Cabecalho(1) And 1) = 1 Then Return Mensagem.ToArray()
            Loop
        End Function

        Private Function LerTudo(ByVal Buffer() As Byte) As Boolean
            Dim Lidos As Integer = 0
            While Lidos < Buffer.Length
                Dim n As Integer = m_Fluxo.Read(Buffer, Lidos, Buffer.Length - Lidos)
                If n <= 0 Then Return False
                Lidos += n
            End While
            Return True
        End Function

        Private Sub Enviar(ByVal Tipo As Byte, ByVal Dados() As Byte)
            Dim Maximo As Integer = m_TamanhoPacote - 8
            Dim Pos As Integer = 0
            Dim Numero As Byte = 1
            Do
                Dim n As Integer = Math.Min(Maximo, Dados.Length - Pos)
                Dim Ultimo As Boolean = Pos + n >= Dados.Length
                Dim Pacote(n + 7) As Byte
                Pacote(0) = Tipo
                Pacote(1) = If(Ultimo, CByte(1), CByte(0))
                Pacote(2) = CByte((n + 8) \ 256)
                Pacote(3) = CByte((n + 8) Mod 256)
                Pacote(6) = Numero
                Array.Copy(Dados, Pos, Pacote, 8, n)
                m_Fluxo.Write(Pacote, 0, Pacote.Length)
                Pos += n
                Numero = CByte((Numero + 1) Mod 256)
                If Ultimo Then Exit Do
            Loop
        End Sub

        ''' <summary>Version 10.0, and no encryption: no TLS follows.</summary>
        Private Function PreLogin() As Byte()
            Dim E As New Escritor
            E.Byte1(0) : E.U16BE(16) : E.U16BE(6)
            E.Byte1(1) : E.U16BE(22) : E.U16BE(1)
            E.Byte1(2) : E.U16BE(23) : E.U16BE(1)
            E.Byte1(&HFF)
            E.Bytes(New Byte() {10, 0, 0, 0, 0, 0})
            ' The encryption option is always sent as 2 (not supported), whatever the client's
            ' PRELOGIN asked, so no TLS handshake ever follows; SQL Server can instead answer that
            ' encryption is on or required.
            E.Byte1(2)
            E.Byte1(0)
            Return E.Bytes
        End Function

        Private Function Login(ByVal D() As Byte) As Boolean
            Dim TamanhoPedido As Integer = BitConverter.ToInt32(D, 8)
            Dim Utilizador As String = CampoLogin(D, 40, False)
            Dim Senha As String = CampoLogin(D, 44, True)
            Dim BaseNome As String = CampoLogin(D, 68, False)
            Dim E As New Escritor
            If Utilizador <> m_Utilizador Or Senha <> m_Senha Then
                Erro(E, 18456, 14, "Login failed for user '" & Utilizador & "'.")
                Done(E, &HFD, &H2, 0, 0)
                Enviar(&H4, E.Bytes)
                Return False
            End If
            ' Any database name is accepted here and an empty one becomes master, whereas SQL
            ' Server refuses a login to a database that does not exist (error 4060).
            If BaseNome.Length = 0 Then BaseNome = "master"
            ' ENVCHANGE: database, then the SQL collation that SqlClient's name lookups need
            Dim Nome() As Byte = Encoding.Unicode.GetBytes(BaseNome)
            E.Byte1(&HE3) : E.U16(3 + Nome.Length) : E.Byte1(1) : E.Byte1(CByte(BaseNome.Length)) : E.Bytes(Nome) : E.Byte1(0)
            E.Byte1(&HE3) : E.U16(8) : E.Byte1(7) : E.Byte1(5) : E.Bytes(Colacao) : E.Byte1(0)
            ' LOGINACK: TDS 7.4
            Dim Programa() As Byte = Encoding.Unicode.GetBytes("Microsoft SQL Server")
            E.Byte1(&HAD) : E.U16(10 + Programa.Length) : E.Byte1(1)
            E.Bytes(New Byte() {&H74, 0, 0, &H4})
            E.Byte1(CByte(Programa.Length \ 2)) : E.Bytes(Programa)
            E.Bytes(New Byte() {10, 0, 0, 0})
            Done(E, &HFD, 0, 0, 0)
            Enviar(&H4, E.Bytes)
            ' The client's requested packet size is adopted silently, with no packet-size
            ' ENVCHANGE sent back, which SQL Server sends when it agrees a size.
            If TamanhoPedido >= 512 And TamanhoPedido <= 32767 Then m_TamanhoPacote = TamanhoPedido
            Return True
        End Function

        ''' <summary>
        ''' A LOGIN7 text field from its offset and length pair; the password comes with each byte's
        ''' halves swapped and XORed with A5.
        ''' </summary>
        Private Shared Function CampoLogin(ByVal D() As Byte, ByVal Pos As Integer, ByVal Senha As Boolean) As String
            Dim Inicio As Integer = BitConverter.ToUInt16(D, Pos)
            Dim Tamanho As Integer = BitConverter.ToUInt16(D, Pos + 2) * 2
            Dim Texto(Tamanho - 1) As Byte
            Array.Copy(D, Inicio, Texto, 0, Tamanho)
            If Senha Then
                For i As Integer = 0 To Tamanho - 1
                    Dim b As Integer = Texto(i) Xor &HA5
                    Texto(i) = CByte(((b And &HF) << 4) Or (b >> 4))
                Next
            End If
            Return Encoding.Unicode.GetString(Texto)
        End Function

        Private Shared Function SaltarCabecalhos(ByVal D() As Byte) As Integer
            Return BitConverter.ToInt32(D, 0)
        End Function

        Private Sub Lote(ByVal D() As Byte)
            Dim Pos As Integer = SaltarCabecalhos(D)
            Dim Sql As String = Encoding.Unicode.GetString(D, Pos, D.Length - Pos)
            Dim E As New Escritor
            Responder(E, Sql, New Dictionary(Of String, Object), &HFD)
            Enviar(&H4, E.Bytes)
        End Sub

        ''' <summary>
        ''' sp_executesql: the statement, its declarations, then each named parameter.
        ''' </summary>
        Private Sub Rpc(ByVal D() As Byte)
            Dim Pos As Integer = SaltarCabecalhos(D)
            Dim TamanhoNome As Integer = BitConverter.ToUInt16(D, Pos)
            Pos += 2
            ' The procedure's name or number is skipped unread, so every RPC is run as
            ' sp_executesql; SQL Server runs the procedure actually named.
            If TamanhoNome = &HFFFF Then Pos += 2 Else Pos += TamanhoNome * 2
            Pos += 2
            Dim Sql As String = ""
            Dim Parametros As New Dictionary(Of String, Object)
            Dim n As Integer = 0
            While Pos < D.Length
                Dim Nome As String = Encoding.Unicode.GetString(D, Pos + 1, D(Pos) * 2)
                Pos += 1 + D(Pos) * 2 + 1
                Dim Valor As Object = LerValor(D, Pos)
                If n = 0 Then
                    Sql = CStr(Valor)
                ElseIf n > 1 Then
                    Parametros(Nome) = Valor
                End If
                n += 1
            End While
            Dim E As New Escritor
            Responder(E, Sql, Parametros, &HFF)
            E.Byte1(&H79) : E.U32(0)
            Done(E, &HFE, 0, 0, 0)
            Enviar(&H4, E.Bytes)
        End Sub

        ''' <summary>
        ''' Reads a parameter's TYPE_INFO and value: the integer, bit, float, money, decimal and
        ''' character types; NULL as DBNull.
        ''' </summary>
        Private Shared Function LerValor(ByVal D() As Byte, ByRef Pos As Integer) As Object
            Dim Tipo As Byte = D(Pos)
            Pos += 1
            Dim n As Integer
            Select Case Tipo
                Case &H30, &H32 : Pos += 1 : Return CLng(D(Pos - 1))
                Case &H34 : Pos += 2 : Return CLng(BitConverter.ToInt16(D, Pos - 2))
                Case &H38 : Pos += 4 : Return CLng(BitConverter.ToInt32(D, Pos - 4))
                Case &H7F : Pos += 8 : Return BitConverter.ToInt64(D, Pos - 8)
                Case &H3E : Pos += 8 : Return BitConverter.ToDouble(D, Pos - 8)
                Case &H26, &H68, &H6D, &H6E
                    n = D(Pos + 1)
                    Pos += 2 + n
                    If n = 0 Then Return DBNull.Value
                    Select Case Tipo
                        Case &H6D : If n = 4 Then Return CDbl(BitConverter.ToSingle(D, Pos - 4)) Else Return BitConverter.ToDouble(D, Pos - 8)
                        Case &H6E
                            If n = 4 Then Return BitConverter.ToInt32(D, Pos - 4) / 10000D
                            Return (CLng(BitConverter.ToInt32(D, Pos - 8)) << 32 Or BitConverter.ToUInt32(D, Pos - 4)) / 10000D
                        Case Else
                            Dim Inteiro As Long = 0
                            For i As Integer = n - 1 To 0 Step -1
                                Inteiro = (Inteiro << 8) Or D(Pos - n + i)
                            Next
                            If n < 8 AndAlso (D(Pos - 1) And &H80) <> 0 Then Inteiro -= 1L << (8 * n)
                            Return Inteiro
                    End Select
                Case &H6A, &H6C
                    Dim Escala As Integer = D(Pos + 2)
                    n = D(Pos + 3)
                    Pos += 4 + n
                    If n = 0 Then Return DBNull.Value
                    Dim Valor As Decimal = 0
                    For i As Integer = n - 1 To 1 Step -1
                        Valor = Valor * 256 + D(Pos - n + i)
                    Next
                    Valor = Valor / CDec(10 ^ Escala)
                    If D(Pos - n) = 0 Then Valor = -Valor
                    Return Valor
                Case &HE7, &HEF, &HA7, &HAF, &H63, &H23
                    Dim Unicode As Boolean = Tipo = &HE7 Or Tipo = &HEF Or Tipo = &H63
                    Dim Texto() As Byte
                    If Tipo = &H63 Or Tipo = &H23 Then
                        Pos += 4 + 5
                        n = BitConverter.ToInt32(D, Pos)
                        Pos += 4
                        If n < 0 Then Return DBNull.Value
                    ElseIf BitConverter.ToUInt16(D, Pos) = &HFFFF Then
                        Pos += 2 + 5
                        Return LerPlp(D, Pos, Unicode)
                    Else
                        Pos += 2 + 5
                        n = BitConverter.ToUInt16(D, Pos)
                        Pos += 2
                        If n = &HFFFF Then Return DBNull.Value
                    End If
                    ReDim Texto(n - 1)
                    Array.Copy(D, Pos, Texto, 0, n)
                    Pos += n
                    Return If(Unicode, Encoding.Unicode.GetString(Texto), Encoding.GetEncoding(28591).GetString(Texto))
            End Select
            ' Parameter types outside those handled above, such as date and time or binary, throw
            ' NotSupportedException here, while SQL Server accepts them.
            Throw New NotSupportedException("Tipo de parâmetro " & Tipo.ToString("X2"))
        End Function

        Private Shared Function LerPlp(ByVal D() As Byte, ByRef Pos As Integer, ByVal Unicode As Boolean) As Object
            Dim Total As Long = BitConverter.ToInt64(D, Pos)
            Pos += 8
            If Total = -1 Then Return DBNull.Value
            Dim Texto As New MemoryStream
            Do
                Dim n As Integer = BitConverter.ToInt32(D, Pos)
                Pos += 4
                If n = 0 Then Exit Do
                Texto.Write(D, Pos, n)
                Pos += n
            Loop
            Return If(Unicode, Encoding.Unicode.GetString(Texto.ToArray()), Encoding.GetEncoding(28591).GetString(Texto.ToArray()))
        End Function

        ''' <summary>
        ''' Runs the statement and writes its results: COLMETADATA and ROW tokens for a query, a
        ''' DONE with the row count for INSERT, UPDATE and DELETE, or ERROR and a DONE with the error
        ''' bit when it fails.
        ''' </summary>
        Private Sub Responder(ByVal E As Escritor, ByVal Sql As String, ByVal Parametros As Dictionary(Of String, Object), ByVal TokenFim As Byte)
            Dim Resultados As List(Of Resultado)
            Try
                Resultados = m_Base.Executar(Sql, Parametros)
            Catch ex As Exception
                ' Every failure is reported as error 50000, class 16, with the exception's text,
                ' unlike SQL Server, which gives each error its own number and severity.
                Erro(E, 50000, 16, ex.Message)
                Done(E, TokenFim, &H2, 0, 0)
                Exit Sub
            End Try
            If Resultados.Count = 0 Then Done(E, TokenFim, 0, 0, 0)
            For Each R As Resultado In Resultados
                If R.Colunas.Count > 0 Then
                    Metadados(E, R)
                    For Each Linha As Object() In R.Linhas
                        E.Byte1(&HD1)
                        For i As Integer = 0 To R.Colunas.Count - 1
                            Valor(E, R.Colunas(i), Linha(i))
                        Next
                    Next
                    Done(E, TokenFim, &H10, &HC1, R.Linhas.Count)
                Else
                    Done(E, TokenFim, &H10, R.Comando, R.Afectadas)
                End If
            Next
        End Sub

        Private Shared Sub Metadados(ByVal E As Escritor, ByVal R As Resultado)
            E.Byte1(&H81)
            E.U16(R.Colunas.Count)
            For Each C As Coluna In R.Colunas
                E.U32(0)
                ' Every column goes out with user type 0 and flags 1 (nullable), whatever the
                ' data; SQL Server reports each column's real nullability.
                E.U16(1)
                Select Case C.Tipo
                    Case TipoColuna.Inteiro : E.Byte1(&H26) : E.Byte1(CByte(C.Tamanho))
                    Case TipoColuna.Real : E.Byte1(&H6D) : E.Byte1(8)
                    Case TipoColuna.Numerico : E.Byte1(&H6A) : E.Byte1(17) : E.Byte1(CByte(C.Precisao)) : E.Byte1(CByte(C.Escala))
                    Case Else : E.Byte1(&HE7) : E.U16(8000) : E.Bytes(Colacao)
                End Select
                E.BVarChar(C.Nome)
            Next
        End Sub

        Private Shared Sub Valor(ByVal E As Escritor, ByVal C As Coluna, ByVal v As Object)
            Dim Nulo As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
            Select Case C.Tipo
                Case TipoColuna.Inteiro
                    If Nulo Then E.Byte1(0) : Exit Sub
                    E.Byte1(CByte(C.Tamanho))
                    Dim n As Long = Convert.ToInt64(v)
                    If C.Tamanho = 8 Then E.Bytes(BitConverter.GetBytes(n)) Else E.U32(CInt(n))
                Case TipoColuna.Real
                    If Nulo Then E.Byte1(0) : Exit Sub
                    E.Byte1(8) : E.Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
                Case TipoColuna.Numerico
                    If Nulo Then E.Byte1(0) : Exit Sub
                    Dim d As Decimal = Convert.ToDecimal(v)
                    Dim Partes() As Integer = Decimal.GetBits(Decimal.Truncate(Math.Abs(Math.Round(d, C.Escala)) * CDec(10 ^ C.Escala)))
                    E.Byte1(17) : E.Byte1(If(d < 0, CByte(0), CByte(1)))
                    E.U32(Partes(0)) : E.U32(Partes(1)) : E.U32(Partes(2)) : E.U32(0)
                Case Else
                    If Nulo Then E.U16(&HFFFF) : Exit Sub
                    Dim Texto() As Byte = Encoding.Unicode.GetBytes(BaseDados.Texto(v))
                    E.U16(Texto.Length) : E.Bytes(Texto)
            End Select
        End Sub

        Private Shared Sub Erro(ByVal E As Escritor, ByVal Numero As Integer, ByVal Classe As Byte, ByVal Mensagem As String)
            Dim Texto() As Byte = Encoding.Unicode.GetBytes(Mensagem)
            E.Byte1(&HAA) : E.U16(4 + 1 + 1 + 2 + Texto.Length + 1 + 1 + 4)
            E.U32(Numero) : E.Byte1(1) : E.Byte1(Classe)
            E.U16(Mensagem.Length) : E.Bytes(Texto)
            E.Byte1(0) : E.Byte1(0) : E.U32(1)
        End Sub

        Private Shared Sub Done(ByVal E As Escritor, ByVal Token As Byte, ByVal Estado As Integer, ByVal Comando As Integer, ByVal Linhas As Long)
            E.Byte1(Token) : E.U16(Estado) : E.U16(Comando) : E.Bytes(BitConverter.GetBytes(Linhas))
        End Sub
    End Class

    ''' <summary>Little-endian writer of TDS tokens.</summary>
    Friend Class Escritor
        Private m_Dados As New MemoryStream

        Public Sub Byte1(ByVal b As Integer)
            m_Dados.WriteByte(CByte(b And &HFF))
        End Sub
        Public Sub U16(ByVal n As Integer)
            Byte1(n) : Byte1(n >> 8)
        End Sub
        Public Sub U16BE(ByVal n As Integer)
            Byte1(n >> 8) : Byte1(n)
        End Sub
        Public Sub U32(ByVal n As Integer)
            Bytes(BitConverter.GetBytes(n))
        End Sub
        Public Sub Bytes(ByVal b() As Byte)
            m_Dados.Write(b, 0, b.Length)
        End Sub
        Public Function Bytes() As Byte()
            Return m_Dados.ToArray()
        End Function
        Public Sub BVarChar(ByVal s As String)
            Byte1(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
        End Sub
    End Class

End Namespace
