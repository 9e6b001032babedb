' Holds data shapes for order lines and product buttons, plus a licence-backed class that a
' handheld order terminal uses to read licence options and control device registration.
' LinhasConta stores one order line with its total and print status, and ListaProdutos works out a
' product's price from the table's and the post's price types. clsComandoPDA opens a SQL Server
' connection and hands it to its base class. It then turns the licence option string into feature
' flags and checks, registers and verifies devices against a PDA table on that connection.
' AberturaLicenca must run before the feature properties show anything but their defaults.
Option Strict On
Option Explicit On 

Imports PridaLor.Cyraren.RotinasBase

Namespace ComandosPDA

    ''' <summary>
    ''' One order line. Local1 and Local2 are the two print locations that decide whether the line
    ''' is sent for printing.
    ''' </summary>
    Public Structure LinhasConta
        Public IdLinha As Long
        Public Produto As String
        Public Designacao As String
        Public Observacoes As String
        Public Qt As Decimal
        Public Pvp As Decimal
        Public Local1 As Integer
        Public Local2 As Integer
        ''' <summary>
        ''' Gives -1 only when both locations are zero or negative, and 1 otherwise. For example,
        ''' Local1 = 0 and Local2 = 3 gives 1. This is stricter than ListaProdutos.Imprimir, which
        ''' counts any non-zero value, including negatives.
        ''' </summary>
        Public Function StatusImp() As Integer
            If Me.Local1 <= 0 And Me.Local2 <= 0 Then
                StatusImp = -1
            Else : StatusImp = 1
            End If
        End Function
        ''' <summary>
        ''' Math.Round with two digits uses banker's rounding (to even) by default. For example, Qt
        ''' 3 and Pvp 1.335 give 4.005, which rounds to 4.00, not 4.01.
        ''' </summary>
        Public Function Total() As Decimal
            Return Math.Round(Me.Qt * Me.Pvp, 2)
        End Function
        ''' <summary>
        ''' A line counts as valid only when its product code has at least one character, so Produto
        ''' must be assigned before this is called.
        ''' </summary>
        Public Function Valido() As Boolean
            Return Me.Produto.Length > 0
        End Function
    End Structure

    ''' <summary>
    ''' One product as placed on a touch-screen page, with its four sale prices, unit and average
    ''' costs, VAT rate and print locations. Preco is the product's own preferred price type.
    ''' </summary>
    Public Structure ListaProdutos
        Public Pagina As Integer
        Public Codigo As String
        Public NomeBotao As String
        Public Descricao As String
        Public Preco As TiposPrecosToqueSeguro
        Public Bloqueado() As Boolean
        Public Local_1 As Integer
        Public Local_2 As Integer
        Public Pvp1 As Decimal
        Public Pvp2 As Decimal
        Public Pvp3 As Decimal
        Public Pvp4 As Decimal
        Public PUC As Decimal
        Public PMC As Decimal
        Public TxIVA As Decimal
        Public ListaOpcoes As String

        ''' <summary>
        ''' Precedence is table first, then product, then post. A table set to PrecoPosto hands the
        ''' choice down to the product, and a product that is also PrecoPosto hands it to the post.
        ''' For example, PrMesa = PrecoPosto, Me.Preco = Pvp3 and PrPosto = Pvp1 returns Pvp3.
        ''' </summary>
        Public Function PrecoProduto(ByVal PrMesa As TiposPrecosToqueSeguro, ByVal PrPosto As TiposPrecosToqueSeguro) As Decimal
            Dim Preco As TiposPrecosToqueSeguro
            If PrMesa = TiposPrecosToqueSeguro.PrecoPosto Then
                If Me.Preco <> TiposPrecosToqueSeguro.PrecoPosto Then
                    Preco = Me.Preco
                Else : Preco = PrPosto
                End If
            Else : Preco = PrMesa
            End If
            ' Any type without its own case returns 0. This includes PrecoPosto itself, which
            ' reaches here when both the product and the post are set to it.
            Select Case Preco
                Case TiposPrecosToqueSeguro.Pvp1 : Return Me.Pvp1
                Case TiposPrecosToqueSeguro.Pvp2 : Return Me.Pvp2
                Case TiposPrecosToqueSeguro.Pvp3 : Return Me.Pvp3
                Case TiposPrecosToqueSeguro.Pvp4 : Return Me.Pvp4
                Case TiposPrecosToqueSeguro.PMC : Return Me.PMC
                Case TiposPrecosToqueSeguro.PUC : Return Me.PUC
                Case Else : Return 0
            End Select
        End Function

        ''' <summary>
        ''' CInt of a VB Boolean turns True into -1, so this gives -1 when either location is
        ''' non-zero and 0 when both are zero, never 1.
        ''' </summary>
        Public Function Imprimir() As Integer
            Return CInt(Me.Local_1 <> 0 Or Me.Local_2 <> 0)
        End Function

    End Structure

    ''' <summary>
    ''' Adds licence-derived feature flags and PDA device control to the base licence class. The
    ''' database calls go through the base AdoCn connection, so they rely on the connection set up
    ''' by the string constructor.
    ''' </summary>
    Public Class clsComandoPDA
        Inherits PridaLor.Cyraren.RotinasBase.ClsSSLicenca

        ''' <summary>
        ''' Each flag below is filled only by LoadDadosLicenca. Until then they keep the defaults
        ''' from Inicializa_Classe.
        ''' </summary>
        Private m_Rede As Boolean
        Private m_MotorBD As PridaLor.Cyraren.RotinasBase.ClsSSLicenca.MotorBDCyraren
        Private m_Encomendas As Boolean
        Private m_UnidadesLineares As Boolean
        Private m_Grelhas As Boolean
        Private m_Profissional As Boolean
        Private m_PostoVenda As Boolean
        Private m_ServerVendas As Boolean
        Private m_ToqueSeguro As Boolean
        Private m_Tesouraria As Boolean
        Private m_NumDocForn As Boolean
        Private m_Avancadas As Boolean
        Private m_Letras As Boolean
        Private m_Obras As Boolean
        Private m_Euros As Boolean
        Private m_CmdPDA As Boolean
        Private m_Producao As Boolean
        Private m_RecTempos As Boolean
        Private m_Assistencia As Boolean
        Private m_Conn As SqlClient.SqlConnection
        Private m_sConnection As String

        ''' <summary>
        ''' Creates the class for the ComandosTS application with no database connection, so the PDA
        ''' methods need AdoCn to be set some other way.
        ''' </summary>
        Public Sub New()
            MyBase.New(PridaLor.Cyraren.RotinasBase.ClsSSLicenca.IDAppCyraren.ComandosTS)
            Inicializa_Classe()
        End Sub

        ''' <summary>
        ''' Opens the connection straight away. Only a successful Open hands it to AdoCn. A failure
        ''' is not raised: it leaves a message in Mensagem and does not assign AdoCn.
        ''' </summary>
        Public Sub New(ByVal sConnIni As String)
            MyBase.New(PridaLor.Cyraren.RotinasBase.ClsSSLicenca.IDAppCyraren.ComandosTS)
            Inicializa_Classe()
            m_sConnection = sConnIni
            m_Conn = New SqlClient.SqlConnection(sConnIni)
            Try
                m_Conn.Open()
                Me.AdoCn = m_Conn
            Catch exSQLOpen As Exception
                Me.Mensagem = "Falha na abertura da ligação."
            End Try
        End Sub

        ''' <summary>
        ''' Resets every feature flag to False and the database engine to Access. Both constructors
        ''' call this, so the state is the same before any licence is loaded.
        ''' </summary>
        Private Sub Inicializa_Classe()
            m_Assistencia = False
            m_Avancadas = False
            m_CmdPDA = False
            m_Encomendas = False
            m_Euros = False
            m_Grelhas = False
            m_Letras = False
            m_MotorBD = PridaLor.Cyraren.RotinasBase.ClsSSLicenca.MotorBDCyraren.Access
            m_NumDocForn = False
            m_Obras = False
            m_PostoVenda = False
            m_Producao = False
            m_Profissional = False
            m_RecTempos = False
            m_Rede = False
            m_ServerVendas = False
            m_Tesouraria = False
            m_ToqueSeguro = False
            m_UnidadesLineares = False
        End Sub
        Public ReadOnly Property Rede() As Boolean
            Get
                Return m_Rede
            End Get
        End Property

        Public ReadOnly Property MotorBD() As PridaLor.Cyraren.RotinasBase.ClsSSLicenca.MotorBDCyraren
            Get
                Return m_MotorBD
            End Get
        End Property

        Public ReadOnly Property Encomendas() As Boolean
            Get
                Return m_Encomendas
            End Get
        End Property

        Public ReadOnly Property Profissional() As Boolean
            Get
                Return m_Profissional
            End Get
        End Property

        Public ReadOnly Property Letras() As Boolean
            Get
                Return m_Letras
            End Get
        End Property

        Public ReadOnly Property Obras() As Boolean
            Get
                Return m_Obras
            End Get
        End Property

        Public ReadOnly Property Tesouraria() As Boolean
            Get
                Return m_Tesouraria
            End Get
        End Property

        Public ReadOnly Property NumDocForn() As Boolean
            Get
                Return m_NumDocForn
            End Get
        End Property

        Public ReadOnly Property ToqueSeguro() As Boolean
            Get
                Return m_ToqueSeguro
            End Get
        End Property

        Public ReadOnly Property PostoVenda() As Boolean
            Get
                Return m_PostoVenda
            End Get
        End Property

        Public ReadOnly Property ServerVendas() As Boolean
            Get
                Return m_ServerVendas
            End Get
        End Property

        Public ReadOnly Property Euros() As Boolean
            Get
                Return m_Euros
            End Get
        End Property

        Public ReadOnly Property RecTempos() As Boolean
            Get
                Return m_RecTempos
            End Get
        End Property

        Public ReadOnly Property Producao() As Boolean
            Get
                Return m_Producao
            End Get
        End Property

        Public ReadOnly Property Assistencia() As Boolean
            Get
                Return m_Assistencia
            End Get
        End Property

        Public ReadOnly Property CmdPDA() As Boolean
            Get
                Return m_CmdPDA
            End Get
        End Property

        ''' <summary>
        ''' Gives True only when the base InputDadosLicenca and then LoadDadosLicenca both succeed.
        ''' Mensagem is set here only when the options fail to parse. An input failure keeps
        ''' whatever message the base class left.
        ''' </summary>
        Public Function AberturaLicenca() As Boolean
            AberturaLicenca = True
            If Me.InputDadosLicenca() = True Then
                If Me.LoadDadosLicenca() = False Then
                    Me.Mensagem = "FALHA AO LER OPÇÕES DA LICENÇA"
                    AberturaLicenca = False
                End If
            Else : AberturaLicenca = False
            End If
        End Function

        ''' <summary>
        ''' Reads one character per fixed 1-based position of the option string. Mid$ returns an
        ''' empty string for a position past the end, so a short string turns the later flags to
        ''' False and does not raise an error. Positions 10, 18 and 19 are not read.
        ''' </summary>
        Public Function LoadDadosLicenca() As Boolean
            Dim OpcsLicenca As String
            LoadDadosLicenca = True
            OpcsLicenca = Me.ListaOpcoes
            ' ============================================================================================
            ' Posicao 1 .:. Versao Rede/Monoposto  (R/M)
            ' ============================================================================================
            If Mid$(OpcsLicenca, 1, 1) = "R" Then   'Rede
                m_Rede = True
            Else : m_Rede = False
            End If
            ' ============================================================================================
            ' Posicao 2 .:. Motor da Base (A/E/S)
            ' ============================================================================================
            If Mid$(OpcsLicenca, 2, 1) = "A" Then       'Access
                ' If position 2 holds none of the three letters, m_MotorBD is left unchanged, and
                ' that is Access unless an earlier load set it otherwise.
                m_MotorBD = PridaLor.Cyraren.RotinasBase.ClsSSLicenca.MotorBDCyraren.Access
            ElseIf Mid$(OpcsLicenca, 2, 1) = "S" Then   'SQL
                m_MotorBD = PridaLor.Cyraren.RotinasBase.ClsSSLicenca.MotorBDCyraren.SQL
            ElseIf Mid$(OpcsLicenca, 2, 1) = "E" Then   'MSDE
                m_MotorBD = PridaLor.Cyraren.RotinasBase.ClsSSLicenca.MotorBDCyraren.MSDE
            End If
            ' ============================================================================================
            ' Posicao 3 .:. Euros (E)
            ' ============================================================================================
            If Mid$(OpcsLicenca, 3, 1) = "E" Then    'Euros
                m_Euros = True
            Else : m_Euros = False
            End If
            ' ============================================================================================
            ' Posicao 4 .:. Encomendas (E)
            ' ============================================================================================
            If Mid$(OpcsLicenca, 4, 1) = "E" Then   'Encomendas
                m_Encomendas = True
            Else : m_Encomendas = False
            End If
            ' ============================================================================================
            ' Posicao 5 .:. Tesouraria (T)
            ' ============================================================================================
            If Mid$(OpcsLicenca, 5, 1) = "T" Then   'Tesouraria
                m_Tesouraria = True
            Else : m_Tesouraria = False
            End If
            ' ============================================================================================
            ' Posicao 6 .:. Linhoes (L)
            ' ============================================================================================
            If Mid$(OpcsLicenca, 6, 1) = "L" Then   'Linhoes
                m_UnidadesLineares = True
            Else : m_UnidadesLineares = False
            End If
            ' ============================================================================================
            ' Posicao 7 .:. Profissional (S)
            ' ============================================================================================
            If Mid$(OpcsLicenca, 7, 1) = "S" Then   'Profissional
                m_Profissional = True
            ElseIf Mid$(OpcsLicenca, 7, 1) = "?" Then    'Rent. Mínimo
                ' The "?" marker fails the whole load for every application except Tesouraria.
                ' Parsing still continues so that all flags are assigned, and the cleanup at the
                ' end then clears the restricted ones.
                If Me.AppID <> PridaLor.Cyraren.RotinasBase.ClsSSLicenca.IDAppCyraren.Tesouraria Then LoadDadosLicenca = False
                m_Profissional = False
            Else : m_Profissional = False
            End If
            ' ============================================================================================
            ' Posicao 8 .:. Grelhas (S)
            ' ============================================================================================
            If Mid$(OpcsLicenca, 8, 1) = "S" Then   'Grelhas
                m_Grelhas = True
            Else : m_Grelhas = False
            End If
            ' ============================================================================================
            ' Posicao 9 .:. Passagem (P/S)
            ' ============================================================================================
            m_ToqueSeguro = False
            ' Both sale-transfer modes are cleared first, so any character other than P or S at
            ' position 9 leaves neither active. P and S are mutually exclusive. The reset of
            ' m_ToqueSeguro just before this is overwritten later by position 16.
            m_PostoVenda = False
            m_ServerVendas = False
            If Mid$(OpcsLicenca, 9, 1) = "P" Then       'Passagem. Posto Venda
                m_PostoVenda = True
                m_ServerVendas = False
            ElseIf Mid$(OpcsLicenca, 9, 1) = "S" Then   'Passagem. Server Vendas
                m_PostoVenda = False
                m_ServerVendas = True
            End If
            ' ============================================================================================
            ' Posição 11 .:. Producao e Transformação (P)
            ' ============================================================================================
            If Mid$(OpcsLicenca, 11, 1) = "P" Then       'Produção
                m_Producao = True
            Else : m_Producao = False
            End If
            ' ============================================================================================
            ' Posição 13 .:. Forn=F ;CF=C
            ' ============================================================================================
            If Mid$(OpcsLicenca, 13, 1) = "F" Then       'Numero de Documento Fornecedor
                m_NumDocForn = True
            Else : m_NumDocForn = False
            End If
            ' ============================================================================================
            ' Posição 12 .:. RN
            ' ============================================================================================
            If Mid$(OpcsLicenca, 12, 1) = "N" Then       'Tempos
                m_RecTempos = True
            Else : m_RecTempos = False
            End If
            ' ============================================================================================
            ' Posição 14 .:. Obras no PridaLor
            ' ============================================================================================
            If Mid$(OpcsLicenca, 14, 1) = "Z" Then       'Obras
                m_Obras = True
            Else : m_Obras = False
            End If
            ' ============================================================================================
            ' Posição 15 .:. Letras no PridaLor
            ' ============================================================================================
            If Mid$(OpcsLicenca, 15, 1) = "G" Then       'Letras
                m_Letras = True
            Else : m_Letras = False
            End If
            ' ============================================================================================
            ' Posição 16 .:. Toque Seguro Comandas
            ' ============================================================================================
            If Mid$(OpcsLicenca, 16, 1) = "A" Then       'Toque Seguro Comandas
                m_ToqueSeguro = True
            Else : m_ToqueSeguro = False
            End If
            ' ============================================================================================
            ' Posição 17 .:.  => Avançadas
            ' ============================================================================================
            If Mid$(OpcsLicenca, 17, 1) = "N" Then       'tem avançadas
                m_Avancadas = True
            Else : m_Avancadas = False
            End If
            ' ============================================================================================
            ' Posição 20 .:. => Assistencia
            ' ============================================================================================
            If Mid$(OpcsLicenca, 20, 1) = "r" Then     'Assistencia
                m_Assistencia = True
            Else : m_Assistencia = False
            End If
            ' ============================================================================================
            ' Posição 21 .:. => CmdPDA
            ' ============================================================================================
            If Mid$(OpcsLicenca, 21, 1) = "G" Then     'GV PDA
                m_CmdPDA = True
            Else : m_CmdPDA = False
            End If

            ' A failed load keeps the parsed values for most flags but forces these five modules
            ' off. As a result, a caller that ignores the return value still cannot use them.
            If LoadDadosLicenca = False Then
                m_Encomendas = False
                m_Tesouraria = False
                m_Avancadas = False
                m_Letras = False
                m_Assistencia = False
            End If
        End Function

        ''' <summary>
        ''' The table check only makes sure the PDA table exists and does not affect the result. A
        ''' no-op UPDATE throws a SqlException when the table is missing, and that leads to the
        ''' CREATE. Any other SQL error also triggers the CREATE, and a failing CREATE throws out of
        ''' this method.
        ''' </summary>
        Public Function ValidarPDA(ByVal Codigo As String, ByVal ID As Integer) As Boolean
            Dim oCriptar As PridaLor.Cyraren.RotinasBase.clsSSCriptar
            Dim AdoCmd As New SqlClient.SqlCommand
            ' verificar se existe a tabela
            With AdoCmd
                .Connection = Me.AdoCn
                .CommandType = CommandType.Text
                Try
                    .CommandText = "UPDATE PDA SET ID = ID"
                    .ExecuteNonQuery()
                Catch ex As SqlClient.SqlException
                    .CommandText = "CREATE TABLE PDA (ID INTEGER, CHAVE NVARCHAR(20) NULL ) "
                    .ExecuteNonQuery()
                End Try
            End With
            ' montar o código
            oCriptar = New PridaLor.Cyraren.RotinasBase.clsSSCriptar
            ' The plain text is the company number, then ID zero-padded to 6 digits, then the
            ' licence file ID zero-padded to 10 digits. For example, ID 42 contributes "000042",
            ' and its unpadded form "42" is the key. The device is accepted only if the code it
            ' sent matches the result exactly.
            oCriptar.DoEncrypta(Me.EmpresaNCtr & ID.ToString("000000") & Me.IDFichaHaspLida.ToString("0000000000"), ID.ToString)
            If Codigo = oCriptar.CodigoSeguranca Then
                ValidarPDA = True
            Else
                Me.Mensagem = "Comando não autorizado."
                ValidarPDA = False
            End If

        End Function

        ''' <summary>
        ''' Replaces the stored key for one device ID by deleting and then inserting, so repeated
        ''' registration leaves one row per ID. The insert is attempted only after the delete
        ''' succeeds. Errors are caught, not raised, and Mensagem is prefixed PDA(0) for the delete
        ''' step and PDA(1) for the insert step.
        ''' </summary>
        Public Function RegistarPDA(ByVal Chave As String, ByVal Id As Integer) As Boolean
            RegistarPDA = False
            Dim AdoCmd As New SqlClient.SqlCommand
            With AdoCmd
                .Connection = Me.AdoCn
                .CommandType = CommandType.Text
                Try
                    .CommandText = "DELETE FROM PDA WHERE ID = " & Id.ToString
                    .ExecuteNonQuery()
                    RegistarPDA = True
                Catch ex As SqlClient.SqlException
                    Me.Mensagem = "PDA(0):" & ex.Message
                    RegistarPDA = False
                End Try
            End With
            If RegistarPDA = False Then Exit Function
            ' Adiciona a chave
            With AdoCmd
                .Connection = Me.AdoCn
                .CommandType = CommandType.Text
                Try
                    ' The key column is NVARCHAR(20), so the text CVTextoSQL produces from Chave
                    ' has to fit that column for the insert to succeed.
                    .CommandText = "INSERT INTO PDA ( ID, CHAVE ) " _
                                    & " VALUES ( " & Id.ToString & ", " & CVTextoSQL(Chave) & ")"
                    .ExecuteNonQuery()
                    RegistarPDA = True
                Catch ex As SqlClient.SqlException
                    Me.Mensagem = "PDA(1):" & ex.Message
                    RegistarPDA = False
                End Try
            End With
            Return RegistarPDA

        End Function
        ''' <summary>
        ''' Checks whether this exact ID and key pair is registered by counting the rows hit by a
        ''' no-op UPDATE, which changes no data. For example, ID 5 with a key that was stored by
        ''' RegistarPDA matches 1 row and gives True.
        ''' </summary>
        Public Function ControlaPDA(ByVal Chave As String, ByVal Id As Integer) As Boolean
            Dim AdoCmd As New SqlClient.SqlCommand
            Dim nNrRows As Integer = 0
            ControlaPDA = False
            With AdoCmd
                .Connection = Me.AdoCn
                .CommandType = CommandType.Text
                Try
                    .CommandText = "UPDATE PDA SET ID = ID " _
                                   & " WHERE " _
                                   & " ID = " & Id.ToString & " AND CHAVE =  " & CVTextoSQL(Chave)
                    nNrRows = .ExecuteNonQuery()
                    ControlaPDA = True
                Catch ex As SqlClient.SqlException
                    ' A SQL error leaves nNrRows at 0 and sets no message, so the caller sees the
                    ' same False as for an unknown device.
                    ControlaPDA = False
                End Try
            End With
            ControlaPDA = ControlaPDA And nNrRows > 0
        End Function

    End Class

End Namespace
