' Reads, checks and rewrites the licence record stored in row 2 of the Config table, and holds the
' licensed company's data that comes out of it. InputDadosLicenca reads the row and decrypts the
' serial number with the per-application code. The decrypted serial is then the key for the
' company name and taxpayer number, and a prefixed serial is the key for the Obs1 to Obs3 fields.
' ValidarDadosVersao parses those fixed-position plaintexts into the subscription, attempt, limit
' and HASP properties. RegistarNovasOpcoes rebuilds the plaintexts from the current properties,
' and RegistarNovaLicenca encrypts them and inserts the row. EfectuarRegistoLicenca and Verificar
' compare a typed code against one derived from the same data, and this code decides whether a new
' licence is saved.
Namespace Cyraren.RotinasBase
    Public MustInherit Class ClsSSLicenca

        ''' <summary>
        ''' Leaves AdoCn as Nothing, so a connection must be assigned through AdoCn before
        ''' InputDadosLicenca, RegistarNovaLicenca or ExcedeuLimite run a command.
        ''' </summary>
        Sub New(ByVal IdApp As IDAppCyraren)
            Inicializar_Classe(IdApp)
        End Sub
        ''' <summary>
        ''' Same defaults as the other constructor, plus the connection that every SQL command in
        ''' the class uses.
        ''' </summary>
        Sub New(ByVal IdApp As IDAppCyraren, ByVal Conn As SqlClient.SqlConnection)
            Inicializar_Classe(IdApp)
            mvarAdoCn = Conn
        End Sub

#Region " DSL - Inicializar Aplicação"
        ''' <summary>
        ''' Fills every licence and company field with placeholder values, so the properties return
        ''' these defaults until InputDadosLicenca overwrites them. It then picks the four-character
        ''' application code from IdApp.
        ''' </summary>
        Private Sub Inicializar_Classe(ByVal IdApp As IDAppCyraren)
            'Inicializar Dados da Empresa
            mvarValida = False
            mvarMensagem = "Licença não foi aberta."
            mvarEmpresaCapitalSocial = ""
            mvarEmpresaConservatoria = ""
            mvarEmpresaCPostal = "0000-000 Localidade"
            mvarEmpresaMorada = "Rua Exemplo, 1"
            mvarEmpresaNCtr = ""
            mvarEmpresaNome = "Cyraren - Sistemas de Informação, Lda"
            mvarEmpresaObs = ""
            mvarEmpresaTelefones = ""
            mvarAppCod = "xxxx"
            mvarAppConfig = "Config"
            mvarOperacional = False
            mvarAppEmpresa = "Cyraren - Sistemas de Informação, Lda"
            mvarAppLicenca = "Entrada e Validação da Aplicação"
            mvarAppNome = "CyraRen"
            mvarGabinete = False
            mvarAppLigacao = False
            mvarEmpresaID = -1
            mvarEmpresaCod = ""

            ' NumeroErro starts at -1 before any read; InputDadosLicenca resets it to 0 and then
            ' raises it on each failed step.
            mvarNumeroErro = -1
            mvarAppSubscricao = False
            mvarAppTentativas = 0
            mvarAppFechada = False
            mvarAppStatus = False
            ' mvarAppCod is the key for the NumSerieApp field in both InputDadosLicenca and
            ' RegistarNovaLicenca. Applications mapped to the same code therefore share that key.
            ' Assistencia has the same value as GestaoComercial, so it takes the GestaoComercial
            ' branch.
            Select Case IdApp
                Case IDAppCyraren.Contabilidade
                    mvarAppCod = "TNOC"
                Case IDAppCyraren.GestaoComercial
                    mvarAppCod = "TCAF"
                Case IDAppCyraren.GestaoProducao
                    mvarAppCod = "TCAF"
                Case IDAppCyraren.PostoToutch
                    mvarAppCod = "TCAF"
                Case IDAppCyraren.PostoVenda
                    mvarAppCod = "TCAF"
                Case IDAppCyraren.RecolhaTempos
                    mvarAppCod = "TCAF"
                Case IDAppCyraren.ComandosTS
                    mvarAppCod = "TCAF"
                Case IDAppCyraren.Tesouraria
                    mvarAppCod = "OSET"
                Case IDAppCyraren.Salarios
                    mvarAppCod = "ALSA"
                Case IDAppCyraren.Condominios
                    mvarAppCod = "DNOC"
                Case IDAppCyraren.Imobilizado
                    mvarAppCod = "BOMI"
                Case IDAppCyraren.CNA
                    mvarAppCod = "BOMI"

                ' GestorSQL (11) and Cfg (16) have no case of their own and end up here with the
                ' generic code.
                Case Else
                    mvarAppCod = "XXXX"
            End Select
        End Sub

        Private m_UserCodigo As String
        Property UserCodigo() As String
            Get
                Return m_UserCodigo
            End Get
            Set(ByVal Value As String)
                m_UserCodigo = Value
            End Set
        End Property
        Private m_UserNome As String
        Property UserNome() As String
            Get

                Return m_UserNome
            End Get
            Set(ByVal Value As String)
                m_UserNome = Value
            End Set
        End Property

#End Region

#Region " Subscrição - Atributos de Apoio"
        Private mvarIDFichaHaspLida As Int32
        Property IDFichaHaspLida() As Int32
            Get
                Return mvarIDFichaHaspLida
            End Get
            Set(ByVal Value As Int32)
                mvarIDFichaHaspLida = Value
            End Set
        End Property
        Private mvarListaOpcoes As String
        Property ListaOpcoes() As String
            Get
                Return mvarListaOpcoes
            End Get
            Set(ByVal Value As String)
                mvarListaOpcoes = Value
            End Set
        End Property
        Private mvarChaveActivacao As String
        Property ChaveActivacao() As String
            Get
                Return mvarChaveActivacao
            End Get
            Set(ByVal Value As String)
                mvarChaveActivacao = Value
            End Set
        End Property
        Private mvarHaspID As Integer
        Property HASPID() As Integer
            Get
                Return mvarHaspID
            End Get
            Set(ByVal Value As Integer)
                mvarHaspID = Value
            End Set
        End Property
        ' Nr de ERRO...
        Private mvarNumeroErro As Int16
        Property NumeroErro() As Int16
            Get
                Return mvarNumeroErro
            End Get
            Set(ByVal Value As Int16)
                mvarNumeroErro = Value
            End Set
        End Property
#Region "Atributos da Empresa Licenciada"
        Private mvarAppEmpNIFGerente As String
        Property AppEmpNIFGerente() As String
            Get
                Return mvarAppEmpNIFGerente
            End Get
            Set(ByVal Value As String)
                mvarAppEmpNIFGerente = Value
            End Set
        End Property
        Private mvarAppEmpObs As String
        Property AppEmpObs() As String
            Get
                Return mvarAppEmpObs
            End Get
            Set(ByVal Value As String)
                mvarAppEmpObs = Value
            End Set
        End Property
        Private mvarAppEmpCapitalSocial As String
        Property AppEmpCapitalSocial() As String
            Get
                Return mvarAppEmpCapitalSocial
            End Get
            Set(ByVal Value As String)
                mvarAppEmpCapitalSocial = Value
            End Set
        End Property
        Private mvarAppEmpConservatoria As String
        Property AppEmpConservatoria() As String
            Get
                Return mvarAppEmpConservatoria
            End Get
            Set(ByVal Value As String)
                mvarAppEmpConservatoria = Value
            End Set
        End Property
        Private mvarEmpresaLocalidade As String
        Property EmpresaLocalidade() As String
            Get
                Return mvarEmpresaLocalidade
            End Get
            Set(ByVal Value As String)
                mvarEmpresaLocalidade = Value
            End Set
        End Property
        Private mvarAppEmpTelefone As String
        Property AppEmpTelefone() As String
            Get
                Return mvarAppEmpTelefone
            End Get
            Set(ByVal Value As String)
                mvarAppEmpTelefone = Value
            End Set
        End Property
        Private mvarEmpresaNSS As String
        Property EmpresaNSS() As String
            Get
                Return mvarEmpresaNSS
            End Get
            Set(ByVal Value As String)
                mvarEmpresaNSS = Value
            End Set
        End Property
        Private mvarEmpresaActividade As String
        Property EmpresaActividade() As String
            Get
                Return mvarEmpresaActividade
            End Get
            Set(ByVal Value As String)
                mvarEmpresaActividade = Value
            End Set
        End Property
        Private mvarEmpresaCAE As String
        Property EmpresaCAE() As String
            Get
                Return mvarEmpresaCAE
            End Get
            Set(ByVal Value As String)
                mvarEmpresaCAE = Value
            End Set
        End Property
        Private mvarAppEmpCAE As String
        Property AppEmpCAE() As String
            Get
                Return mvarAppEmpCAE
            End Get
            Set(ByVal Value As String)
                mvarAppEmpCAE = Value
            End Set
        End Property

        ' NSS - Nr de Validação do Sistema de seguros
        Private mvarAppEmpNSS As String
        Property AppEmpNSS() As String
            Get
                Return mvarAppEmpNSS
            End Get
            Set(ByVal Value As String)
                mvarAppEmpNSS = Value
            End Set
        End Property
        Private mvarAppEmpLocal As String
        Property AppEmpLocal() As String        ' Em Alteração 2A
            Get
                Return mvarAppEmpLocal
            End Get
            Set(ByVal Value As String)
                mvarAppEmpLocal = Value
            End Set
        End Property
        Private mvarAppEmpActividade As String
        Property AppEmpActividade() As String     ' Em alteração 2A
            Get
                Return mvarAppEmpActividade
            End Get
            Set(ByVal Value As String)
                mvarAppEmpActividade = Value
            End Set
        End Property
#End Region
#End Region

#Region " Gestão da Subscrição"
        ''Atributos da licença
        Private mvarAppDataLimite As Date
        Property AppDataLimite() As Date
            Get
                Return mvarAppDataLimite
            End Get
            Set(ByVal Value As Date)
                mvarAppDataLimite = Value
            End Set
        End Property
        Private mvarAppTemLimite As Boolean
        Property AppTemLimite() As Boolean
            Get
                Return mvarAppTemLimite
            End Get
            Set(ByVal Value As Boolean)
                mvarAppTemLimite = Value
            End Set
        End Property
        Private mvarAppDataSubscricao As Date
        Property AppDataSubscricao() As Date
            Get
                Return mvarAppDataSubscricao
            End Get
            Set(ByVal Value As Date)
                mvarAppDataSubscricao = Value
            End Set
        End Property
        Private mvarAppSubscricao As Boolean
        Property AppSubscricao() As Boolean
            Get
                Return mvarAppSubscricao
            End Get
            Set(ByVal Value As Boolean)
                mvarAppSubscricao = Value
            End Set
        End Property
        Private mvarAppFechada As Boolean
        Property AppFechada() As Boolean
            Get
                Return mvarAppFechada
            End Get
            Set(ByVal Value As Boolean)
                mvarAppFechada = Value
            End Set
        End Property
        Private mvarAppStatus As Boolean
        Property AppStatus() As Boolean
            Get
                Return mvarAppStatus
            End Get
            Set(ByVal Value As Boolean)
                mvarAppStatus = Value
            End Set
        End Property
        ' Em alteração 2A ********************************************
        Private mvarAppTentativas As Int16
        Property AppTentativas() As Int16
            Get
                Return mvarAppTentativas
            End Get
            Set(ByVal Value As Int16)
                mvarAppTentativas = Value
            End Set
        End Property
        ' VERSÃO DA BASE DE DADOS...
        Private mvarAppVersaoDados As String
        Property AppVersaoDados() As String
            Get
                Return mvarAppVersaoDados
            End Get
            Set(ByVal Value As String)
                mvarAppVersaoDados = Value
            End Set
        End Property
        ' INICIO
        Private mvarAppMensagem As String
        Property AppMensagem() As String
            Get
                Return mvarAppMensagem
            End Get
            Set(ByVal Value As String)
                mvarAppMensagem = Value
            End Set
        End Property
        ' Empresa Licenciada
        Private mvarEmpresaCod As String
        Property EmpresaCod() As String
            Get
                Return mvarEmpresaCod
            End Get
            Set(ByVal Value As String)
                mvarEmpresaCod = Value
            End Set
        End Property
        Private mvarEmpresaID As Int32
        Property EmpresaID() As Int32
            Get
                Return mvarEmpresaID
            End Get
            Set(ByVal Value As Int32)
                mvarEmpresaID = Value
            End Set
        End Property
        Private mvarAppLigacao As Boolean
        Property AppLigacao() As Boolean
            Get
                Return mvarAppLigacao
            End Get
            Set(ByVal Value As Boolean)
                mvarAppLigacao = Value
            End Set
        End Property
#End Region

        ' FIM NOVO
        ' Zona de código HASP .....
#Region " Aplicação Software a Licenciar"
        ' Aplicação
        Private mvarAppTitulo As String
        Property AppTitulo() As String
            Get
                Return mvarAppTitulo
            End Get
            Set(ByVal Value As String)
                mvarAppTitulo = Value
            End Set
        End Property
        ' Nome da Empresa Licenciada  ou quando for Gabinete
        Private mvarAppEmpresa As String
        Property AppEmpresa() As String
            Get
                Return mvarAppEmpresa
            End Get
            Set(ByVal Value As String)
                mvarAppEmpresa = Value
            End Set
        End Property
        ' Alteração 6-2003-09 ............
        ' Dados de Endereço e Identificação da Empresa Licenciada ...
        Private mvarAppEmpMorada As String
        Property AppEmpMorada() As String
            Get
                Return mvarAppEmpMorada
            End Get
            Set(ByVal Value As String)
                mvarAppEmpMorada = Value
            End Set
        End Property
        Private mvarAppEmpCPostal As String
        Property AppEmpCPostal() As String
            Get
                Return mvarAppEmpCPostal
            End Get
            Set(ByVal Value As String)
                mvarAppEmpCPostal = Value
            End Set
        End Property
        Private mvarAppEmpNCtr As String
        Property AppEmpNCtr() As String
            Get
                Return mvarAppEmpNCtr
            End Get
            Set(ByVal Value As String)
                mvarAppEmpNCtr = Value
            End Set
        End Property


        ' Texto de Apresentação da Licença de Uso
        Private mvarAppLicenca As String  ' Em alteração 2A ********
        Property AppLicenca() As String
            Get
                Return mvarAppLicenca
            End Get
            Set(ByVal Value As String)
                mvarAppLicenca = Value
            End Set
        End Property
        ' Nome da aplicação em Uso....
        Private mvarAppNome As String
        Property AppNome() As String
            Get

                Return mvarAppNome
            End Get
            Set(ByVal Value As String)
                mvarAppNome = Value
            End Set
        End Property

        Private mvarOperacional As Boolean
        ''' <summary>
        ''' Turning the flag off copies the base company fields back into the AppEmp* fields and
        ''' clears EmpresaCod. AppEmpTelefone and AppEmpObs are not reset here. Turning it on only
        ''' stores the value.
        ''' </summary>
        Property Operacional() As Boolean
            Get

                Return mvarOperacional
            End Get
            Set(ByVal Value As Boolean)
                mvarOperacional = Value
                If Value = False Then
                    'valores default dos atributos
                    AppEmpresa = EmpresaNome
                    AppEmpMorada = EmpresaMorada
                    AppEmpLocal = EmpresaLocalidade
                    AppEmpCPostal = EmpresaCPostal
                    AppEmpNCtr = EmpresaNCtr
                    EmpresaCod = ""
                    AppEmpActividade = EmpresaActividade
                    AppEmpCAE = EmpresaCAE
                    AppEmpNSS = EmpresaNSS
                    AppEmpConservatoria = EmpresaConservatoria
                    AppEmpCapitalSocial = EmpresaCapitalSocial
                End If
            End Set
        End Property

        ''' <summary>
        ''' Assistencia repeats the value 2, so a variable holding GestaoComercial and one holding
        ''' Assistencia compare equal and can't be told apart.
        ''' </summary>
        Enum IDAppCyraren
            Contabilidade = 1
            GestaoComercial = 2
            Tesouraria = 3
            Salarios = 4
            Condominios = 5
        
            Assistencia = 2

            GestorSQL = 11
            Imobilizado = 12
            PostoToutch = 14
            PostoVenda = 15
            Cfg = 16
            ComandosTS = 20
            GestaoProducao = 24
            RecolhaTempos = 25
            CNA = 26
        End Enum
        ''' <summary>
        ''' Verificar only tests for SQL: it contributes "1" to the key, and Access, MSDE and SQLCe
        ''' all contribute "0".
        ''' </summary>
        Enum MotorBDCyraren
            Access = 0
            MSDE = 1
            SQL = 2
            SQLCe = 3
        End Enum
        ''' <summary>
        ''' AppID is read by Verificar, which adds it to the key, and by the per-application Select
        ''' in ValidarDadosVersao.
        ''' </summary>
        Private mvarAppID As IDAppCyraren
        ReadOnly Property AppID() As IDAppCyraren
            Get
                Return mvarAppID
            End Get
        End Property
#End Region
#Region " Empresa Licenciada ...."
        Private mvarEmpresaObs As String
        Property EmpresaObs() As String
            Get
                Return mvarEmpresaObs
            End Get
            Set(ByVal Value As String)
                mvarEmpresaObs = Value
            End Set
        End Property
        Private mvarEmpresaCapitalSocial As String
        Property EmpresaCapitalSocial() As String
            Get
                Return mvarEmpresaCapitalSocial
            End Get
            Set(ByVal Value As String)
                mvarEmpresaCapitalSocial = Value
            End Set
        End Property
        Private mvarEmpresaTelefones As String
        Property EmpresaTelefones() As String
            Get
                Return mvarEmpresaTelefones
            End Get
            Set(ByVal Value As String)
                mvarEmpresaTelefones = Value
            End Set
        End Property
        Private mvarEmpresaConservatoria As String
        Property EmpresaConservatoria() As String
            Get
                Return mvarEmpresaConservatoria
            End Get
            Set(ByVal Value As String)
                mvarEmpresaConservatoria = Value
            End Set
        End Property
        Private mvarEmpresaNCtr As String
        Property EmpresaNCtr() As String
            Get
                Return mvarEmpresaNCtr
            End Get
            Set(ByVal Value As String)
                mvarEmpresaNCtr = Value
                ' Setting the base taxpayer number also sets the licensed copy, so AppEmpNCtr
                ' follows it without a call to Operacional.
                mvarAppEmpNCtr = Value
            End Set
        End Property
        Private mvarEmpresaCPostal As String
        Property EmpresaCPostal() As String
            Get
                Return mvarEmpresaCPostal
            End Get
            Set(ByVal Value As String)
                mvarEmpresaCPostal = Value
            End Set
        End Property
        Private mvarEmpresaMorada As String
        Property EmpresaMorada() As String
            Get
                Return mvarEmpresaMorada
            End Get
            Set(ByVal Value As String)
                mvarEmpresaMorada = Value
            End Set
        End Property
        Private mvarAppNumSerie As String
        Property AppNumSerie() As String
            Get
                Return mvarAppNumSerie
            End Get
            Set(ByVal Value As String)
                mvarAppNumSerie = Value
            End Set
        End Property
        Private mvarEmpresaNome As String
        Property EmpresaNome() As String
            Get
                Return mvarEmpresaNome
            End Get
            Set(ByVal Value As String)
                mvarEmpresaNome = Value
            End Set
        End Property
#End Region

#Region "PROPS INTERNO "
        ' Zona de código @ SQL Server
        ' Criar aqui as props de acesso à BD do cliente...
        ' Objectramente: permitir definir o Ado Connection usado...
        Private mvarAppConfig As String  ' ponho no construtor
        ''' <summary>
        ''' Chosen in Inicializar_Classe from IdApp. It is the key for the encrypted serial number
        ''' field.
        ''' </summary>
        Private mvarAppCod As String ' Codigo da aplicação para efeitos desta Class
        Private mvarAppIDHasp As Int16
        Private mvarGabinete As Boolean
        ' Funcoes Especializadas no Ramo ...
        Property Mensagem() As String
            Get
                Return mvarMensagem
            End Get
            Set(ByVal Value As String)
                mvarMensagem = Value
            End Set
        End Property
        Property Valida() As Boolean
            Get
                Return mvarValida
            End Get
            Set(ByVal Value As Boolean)
                mvarValida = Value
            End Set
        End Property
        ''' <summary>
        ''' Shared by all database methods; none of them opens or closes it, so the caller owns its
        ''' state.
        ''' </summary>
        Property AdoCn() As SqlClient.SqlConnection
            Get
                Return mvarAdoCn
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                mvarAdoCn = Value
            End Set
        End Property
        Private mvarAdoCn As SqlClient.SqlConnection
        Private mvarValida As Boolean
        Private mvarMensagem As String
#End Region


        ''' <summary>
        ''' Writes a freshly encrypted block into Obs2 of Config and returns True even when the
        ''' update fails. A failed update only sets Valida to False and copies the SQL error text
        ''' into Mensagem.
        ''' </summary>
        Private Function ExcedeuLimite() As Boolean
            Dim cmd As SqlClient.SqlCommand
            Const Limite = "1900-01-01"
            Dim sCh1 As String
            Dim ok As Boolean
            Dim EX As SqlClient.SqlException


            Dim s As String
            Dim sTmp As String
            ' The second literal has 20 characters, so Mid from position 26 returns an empty
            ' string. The plaintext is the first 14 literal characters, "060000", company-name
            ' characters 15 to 24 and the Limite text.
            sTmp = Mid("PAGA A HORAS E PODES USAR", 1, 14) & "060000" & Mid(EmpresaNome, 15, 10) & Limite & Mid("QUE GRANDE CALOTEIRO", 26, 22)
            Dim EncDec As New clsSSCriptar
            ' The key is "DAT" followed by the current ListaOpcoes value.
            s = "DAT" & ListaOpcoes
            EncDec.DoEncrypta(sTmp, s)
            sTmp = EncDec.Texto
            ' The UPDATE has no WHERE clause, so it sets Obs2 on every Config row. CVTextoSQL
            ' formats the value for the statement text.
            sCh1 = "UPDATE Config SET Obs2 = " & CVTextoSQL(sTmp)

            Try
                ' Errors from the command are caught here, so the method never throws a
                ' SqlException to ValidarDadosVersao.
                cmd = New SqlClient.SqlCommand(sCh1, AdoCn)
                cmd.ExecuteNonQuery()
            Catch EX
                Valida = False
                Mensagem = EX.Message
            End Try

            ok = True
            Return ok
        End Function
#Region "CheckIn e Check out com BD por OBS ... mas com a permissão do build ....."

        'Em Alteração 2A *****************

        Overridable Function ConfiguraLicenca() As Boolean
            Dim Maior As Long = CLng("")
            Dim Menor As Long = CLng("")
            Dim Revisao As Long = CLng("")
            ' Builds the display name as " v" plus two-digit major, two-digit minor and four-digit
            ' revision numbers: 1, 2 and 35 give " v01.02.0035". AppTitulo keeps the name without
            ' the "CyraRen - " prefix that is added next.
            mvarAppNome = mvarAppNome & " v" & Maior.ToString("00") & "." & Menor.ToString("00") & "." & Revisao.ToString("0000")
            mvarAppTitulo = mvarAppNome
            mvarAppNome = "CyraRen - " & mvarAppNome
            Return False
        End Function
#End Region
#Region " Validação da Licença "

        ''' <summary>
        ''' Reads Config row 2 and decrypts it step by step. Each failed step sets Valida to False
        ''' and a step-specific NumeroErro, and later failures overwrite earlier codes. If both the
        ''' serial (2) and the name (3) fail, NumeroErro ends as 3 unless ValidarDadosVersao sets
        ''' another. Returns Valida, which is False when the row is missing (NumeroErro 1).
        ''' </summary>
        Function InputDadosLicenca() As Boolean
            Dim cmd As SqlClient.SqlCommand
            Dim ok As Boolean

            Dim ADEC As New clsSSCriptar
            Dim Obs2, Obs3 As String

            ' Any run-time error, including a failed column lookup or a negative Mid length, jumps
            ' to the label below. There NumeroErro becomes 200 and the current Valida is returned.
            On Error GoTo Need_To_Upgrade
            Valida = False
            NumeroErro = 0

            ' Only the row with Id 2 holds the licence; RegistarNovaLicenca inserts with ID 2 for
            ' the same reason.
            Dim sch As String = "SELECT * FROM Config WHERE Id = 2 "
            cmd = New SqlClient.SqlCommand(sch, AdoCn)
            Dim rs As SqlClient.SqlDataReader
            Dim Tmp_Pos As Int16
            rs = cmd.ExecuteReader
            ' Each column is prefixed with "" before Trim, so a DBNull value becomes an empty
            ' string rather than an error.
            If rs.Read Then
                With rs
                    mvarEmpresaNome = Trim("" & .GetValue(.GetOrdinal("NomeEmpresa")))
                    mvarEmpresaMorada = Trim("" & .GetValue(.GetOrdinal("MoradaEmpresa")))
                    mvarEmpresaCPostal = Trim("" & .GetValue(.GetOrdinal("CodPostalEmpresa")))
                    mvarEmpresaNCtr = Trim("" & .GetValue(.GetOrdinal("NumCtrEmpresa")))
                    mvarEmpresaCapitalSocial = Trim("" & .GetValue(.GetOrdinal("CapitalSocial")))
                    mvarEmpresaConservatoria = Trim("" & .GetValue(.GetOrdinal("Conservatoria")))
                    mvarEmpresaTelefones = Trim("" & .GetValue(.GetOrdinal("Telefones")))
                    mvarEmpresaObs = Trim("" & .GetValue(.GetOrdinal("Observacoes")))
                    EmpresaLocalidade = Trim("" & .GetValue(.GetOrdinal("Localidade")))
                    EmpresaActividade = Trim("" & .GetValue(.GetOrdinal("Actividade")))
                    EmpresaCAE = Trim("" & .GetValue(.GetOrdinal("CAE")))
                    EmpresaNSS = Trim("" & .GetValue(.GetOrdinal("NSS")))
                    Valida = True
                    ' Valida is set to True before the first decryption and is only cleared by
                    ' later failures, so it means that every step passed.
                    mvarAppNumSerie = Trim("" & .GetValue(.GetOrdinal("NumSerieApp")))
                    ' The application code from the constructor decrypts the serial. The
                    ' 80-character plaintext has the installation number, then the options at
                    ' positions 26 to 55, then the taxpayer block.
                    ADEC.DoDescrypta(AppNumSerie, mvarAppCod)
                    If Not ADEC.Valido Or Len(ADEC.Texto) = 0 Then
                        NumeroErro = 2
                        Valida = False
                    End If

                    ' *************************************************************************
                    ' Tirar do Campo Número de Série o Primeiro Numero de Instalação a ZERO...
                    ' *************************************************************************
                    AppNumSerie = ADEC.Texto
                    ' The full decrypted serial is kept here because AppNumSerie is cut down to
                    ' the part before "SS]" further on.
                    mTmpAppOpcoesSerie = AppNumSerie

                    ' The name and taxpayer fields are decrypted with the full serial plaintext as
                    ' the key, the same key RegistarNovaLicenca uses to encrypt them.
                    ADEC.DoDescrypta(EmpresaNome, AppNumSerie)
                    If Not ADEC.Valido Or Len(ADEC.Texto) = 0 Then
                        Valida = False
                        NumeroErro = 3
                    End If
                    EmpresaNome = ADEC.Texto


                    ADEC.DoDescrypta(EmpresaNCtr, AppNumSerie)
                    If Not ADEC.Valido Or Len(ADEC.Texto) = 0 Then
                        Valida = False
                        NumeroErro = 4
                    End If
                    EmpresaNCtr = ADEC.Texto
                    mTmpAppOpcoesCtr = EmpresaNCtr


                    ' ******************************************************
                    ' Decriptação Opções....
                    'Autos : Criterio do Preço da Compra ..
                    ' obrigatório : 4 números + 1 Letra .....
                    ' ******************************************************

                    Obs2 = mTmpAppOpcoesSerie
                    ' InStr finds the first "SS]", and the serial becomes everything before it. If
                    ' the marker is absent, Tmp_Pos is 0, Mid gets length -1 and raises an error,
                    ' which goes to the error label.
                    Tmp_Pos = InStr(1, Obs2, "SS]")
                    AppNumSerie = Mid(Obs2, 1, Tmp_Pos - 1)

                    Obs2 = mTmpAppOpcoesCtr
                    Tmp_Pos = InStr(1, Obs2, "SS]")
                    EmpresaNCtr = Mid(Obs2, 1, Tmp_Pos - 1)

                    ' The serial and taxpayer plaintexts both carry the 30-character option list
                    ' at positions 26 to 55. Only when the two copies agree do they become
                    ' ListaOpcoes; otherwise NumeroErro is 5.
                    If Mid(mTmpAppOpcoesCtr, 26, 30) = Mid(mTmpAppOpcoesSerie, 26, 30) Then
                        ListaOpcoes = Mid(mTmpAppOpcoesCtr, 26, 30)
                    Else
                        NumeroErro = 5
                        Valida = False
                    End If

                    ' VERSÃO .....
                    '* ----------------------- 
                    '* Subscrição e Validação
                    '* ----------------------- 
                    ' Em Alteração 2A para guardar na Obs1 e descriptar a VER ... 
                    AppVersaoDados = Trim("" & .GetValue(.GetOrdinal("Obs1")))
                    ' From here on the keys use the cut-down serial with the prefixes "VER", "DAT"
                    ' and "OPT", matching RegistarNovaLicenca. This step needs no empty-text
                    ' check, only Valido.
                    ADEC.DoDescrypta(AppVersaoDados, "VER" & AppNumSerie)
                    If ADEC.Valido Then
                        mTmpSubscricao = ADEC.Texto
                    Else
                        NumeroErro = 6
                        Valida = False
                    End If

                    ' Limite .....
                    Obs2 = Trim("" & .GetValue(.GetOrdinal("Obs2")))

                    ' Obs2 holds the usage-limit block: a flag at position 1, options at 11 to 40
                    ' and the date at 41 to 50.
                    ADEC.DoDescrypta(Obs2, "DAT" & AppNumSerie)
                    If ADEC.Valido Then
                        mTmpDataLimite = ADEC.Texto
                    Else
                        NumeroErro = 7
                        Valida = False
                    End If

                    ' FICHA HASP
                    Obs3 = Trim("" & .GetValue(.GetOrdinal("Obs3")))
                    ' Obs3 holds the HASP block: options at 1 to 30 and the 10-digit HASP id at 41
                    ' to 50. NumeroErro 8 here is the same code used for an expired limit.
                    ADEC.DoDescrypta(Obs3, "OPT" & AppNumSerie)
                    If ADEC.Valido Then
                        mTmpFichaHasp = ADEC.Texto
                    Else
                        Valida = False
                        NumeroErro = 8
                    End If

                    ' Validação dos dados ...
                    If ValidarDadosVersao() = False Then
                        ' ValidarDadosVersao runs even after earlier failures, so its error codes
                        ' can replace those set above.
                        Mensagem = "ERRO GRAVE NO ACESSO À BASE DE DADOS "
                        Valida = False
                    End If

                    ' COLOCAR fora do ecran as opções privadas que não quero estrangeiros...
                    AppEmpNCtr = EmpresaNCtr
                    ' The licensed-company fields are refreshed from the decrypted base fields so
                    ' that AppEmp* shows what was just read. AppEmpTelefone is assigned twice with
                    ' the same value.
                    AppEmpresa = EmpresaNome
                    AppEmpCPostal = EmpresaCPostal
                    AppEmpMorada = EmpresaMorada
                    AppEmpTelefone = EmpresaTelefones
                    AppEmpCapitalSocial = EmpresaCapitalSocial
                    AppEmpConservatoria = EmpresaConservatoria
                    AppEmpTelefone = EmpresaTelefones
                    AppEmpObs = EmpresaObs
                    ' Em alteração 2A
                    ' ********************************************************
                    AppEmpActividade = EmpresaActividade
                    AppEmpNSS = EmpresaNSS
                    AppEmpLocal = EmpresaLocalidade
                    AppEmpCAE = EmpresaCAE
                End With
            Else
                ' A missing row leaves Valida False from the start of the method and sets only
                ' error 1.
                NumeroErro = 1
            End If
            rs.Close()
            Return Valida

' Returns whatever Valida held when the error occurred, so a failure after a step that set it to
' True still returns True, with NumeroErro 200.
Need_To_Upgrade:
            rs.Close()
            ok = Valida
            NumeroErro = 200
            Mensagem = "(NET.01)FALHA AO LER DADOS DA LICENÇA"
            Return ok

        End Function

        ''' <summary>
        ''' Parses the plaintexts that InputDadosLicenca stored in the mTmp fields; it must run
        ''' after them. It sets the version, subscription, attempt, closed-state, limit and HASP-id
        ''' properties. It returns False on the hard-coded serial cutoff (NumeroErro 500) or when
        ''' the option lists disagree (NumeroErro 100).
        ''' </summary>
        Private Function ValidarDadosVersao() As Boolean
            ' subtrair atributos de mTmpSubscricao
            Dim sSub As String
            Dim sDate As String

            ' The subscription block is laid out as RegistarNovasOpcoes writes it: name characters
            ' at 1 to 4, a marker at 5 to 7, the attempt digit at 8, the data version at 15 to 20
            ' and the date at 31 to 40.
            sSub = Mid(mTmpSubscricao, 15, 6)
            AppVersaoDados = sSub

            ' Data de Subscrição . 30 - 10 lugares

            sDate = Mid(mTmpSubscricao, 31, 10)
            ' This fixed default stays unless the subscription marker below is present, and only
            ' then is the stored date parsed.
            AppDataSubscricao = DateSerial(1900, 1, 1)

            ' Fechar Temporariamente .....
            ' * ---------------------------
            ' * Visibilidade do Admin .....
            ' * ---------------------------
            AppFechada = False
            AppStatus = False

            ' Em alteração 2A
            ' Teste do tracto reservado e do controlo de ficheiros .....
            If Mid(mTmpSubscricao, 1, 14) = Mid(EmpresaNome, 1, 14) Then

                ' When the first 14 characters match the company name, the block carries no
                ' subscription marker and no attempt limit: subscription is off and attempts are
                ' zero.
                AppSubscricao = False
                ' Controlo Prefixado ....!!!
                AppTentativas = 0
            Else
                ' Em Alteração 2A  ********
                ' Controlo Prefixado....!!!

                ' 6-2003-09 ............
                ' Em este caso em que o computador está no Gabinete com Cyraren 21 ....
                If Mid(mTmpSubscricao, 5, 3) = "%&$" Then
                    ' The literal marker "%&$" at positions 5 to 7 is what RegistarNovasOpcoes
                    ' writes when AppSubscricao is True.
                    AppSubscricao = True
                    AppDataSubscricao = CVTextoData(sDate)
                Else
                    AppSubscricao = False
                End If

                ' Only the digits 0, 1 and 2 are accepted as an attempt count. Any other character
                ' at position 8, including a space, closes the application with 3 attempts and
                ' NumeroErro 1008.
                If Mid(mTmpSubscricao, 8, 1) = "0" Or _
                    Mid(mTmpSubscricao, 8, 1) = "1" Or _
                    Mid(mTmpSubscricao, 8, 1) = "2" Then
                    AppTentativas = Val(Mid(mTmpSubscricao, 8, 1))
                Else
                    AppTentativas = 3
                    AppFechada = True
                    AppMensagem = "MY"
                    NumeroErro = 1008
                End If
            End If
            ' AppStatus copies AppFechada here, before the limit check, which may set both to
            ' True.
            AppStatus = AppFechada

            Dim ok As Boolean


            ' Val stops at the first character it cannot read as a number. For the text
            ' "0000000077" it gives 77, and for non-numeric text it gives 0.
            IDFichaHaspLida = Val(Mid(mTmpFichaHasp, 41, 10))
            ' Fim Alteração 2A ...! EMPRESA NÃO TEM ID DE FICHA ...!

            ' Em Alteração 2A - Data de Limite ...
            ' *************************************************
            ' *************************************************
            ' *************************************************
            ' Limite de Uso ...
            AppTemLimite = Val(Mid(mTmpDataLimite, 1, 1)) = 1
            ' The flag is 1 when the first character of the limit block is "1". With no limit, the
            ' date is forced far into the future, so the expiry test below can't fire.
            sDate = Mid(mTmpDataLimite, 41, 10)
            If Not AppTemLimite Then
                AppDataLimite = DateSerial(3000, 12, 31)    ' 31 de Dezembro de 3000...!
            Else
                AppDataLimite = CVTextoData(sDate)
            End If

            ' Expiry applies only when a limit is set, the date is before today and the cut-down
            ' serial doesn't end in "7777". It closes the application with NumeroErro 8 but
            ' doesn't change the value this function returns.
            If AppDataLimite < Today And Not Right(AppNumSerie, 4) = "7777" Then
                If AppTemLimite = True Then
                    NumeroErro = 8
                    AppFechada = True
                    AppStatus = True
                    ok = True
                End If
            End If

            ' The result is reset to True at this point, so only the per-application check and the
            ' option comparison below can make it False.
            ok = True  ' Assume que é válida.....
            ' * ---------------------------------------------------------
            ' * Para as aplicações que têm uma validação autónoma
            ' * feita pelo HASP Certificado, Previligiado, Protegido ...
            ' * ---------------------------------------------------------
            ' Tentativa ....

            Select Case AppID
                ' Only GestaoComercial has a rule here; the other listed cases and every unlisted
                ' application do nothing.
                Case IDAppCyraren.Contabilidade
                Case IDAppCyraren.GestaoComercial
                    Dim Aux As String
                    ' One specific serial, compared in upper case with spaces trimmed, is refused
                    ' after a fixed date. ExcedeuLimite then rewrites Obs2 and the result becomes
                    ' False, with NumeroErro 500 set below.
                    Aux = UCase(Trim(AppNumSerie))
                    If Aux = "0901.FACT2000.7010" Then
                        If Today > DateSerial(2004, 8, 29) Then

                            NumeroErro = 8
                            ExcedeuLimite()
                            ok = False
                        End If
                    End If

                Case IDAppCyraren.Salarios
                Case IDAppCyraren.Condominios

            End Select

            ' Mensagem is set here, but InputDadosLicenca replaces it with its own text whenever
            ' this function returns False.
            If Not ok Then
                Mensagem = "FALHA GRAVE NO ACESSO À BASE DE DADOS"
                NumeroErro = 500
            Else
                ' ************************************************************
                ' Comparar os atributos actualizados com a base de dados.....
                ' ************************************************************
                If ListaOpcoes <> Mid(mTmpFichaHasp, 1, 30) Or ListaOpcoes <> Mid(mTmpDataLimite, 11, 30) Then
                    ' ListaOpcoes, taken from the serial and taxpayer plaintexts, must equal the
                    ' options in both the HASP block (1 to 30) and the limit block (11 to 40). Any
                    ' difference gives NumeroErro 100.
                    ok = False
                    NumeroErro = 100       ' Na Ficha Master consta outras opções da versão da Aplicação...
                End If
            End If
            Return ok

        End Function
#End Region

        ' Registar alterações à ficha HASP de uma versão.....
        ' *****************************************************
        ' sRegistoOpcoes = NS0101.03..... dos elementos em serviço
        Public Function RegistarNovasOpcoes(ByVal sRegistoOpcoes As String) As Boolean
            ' Preparar uma nova ficha Master para gravar....
            ' *********************************************************************************
            ' ENCRIPTAR COM Chaves diferentes para a mesma licença....
            ' *********************************************************************************
            ' Os factores de encriptação são:
            '    1 - Nome da empresa + versão reduzida.
            '    2 - Nome da empresa + limite ....
            '    3 - Nome da empresa + fichas associadas ....

            ' Opções de Identificação de Instalação e Encriptação de Dados
            Dim DadosEmpresa As String
            ' Campos visíveis na BD ....
            DadosEmpresa = Left(EmpresaNome, 60) & Space(150)

            ' Campos de BD .... Dever-se-ão alterar 
            Dim CampoVersao As String = Left(AppVersaoDados & Space(6), 6)

            ' Each block starts with up to 20 characters of the serial or taxpayer number, then
            ' "SS]", then the name padding, cut to 25 characters. A 4-character serial gives 4 + 3
            ' + 18 name characters. InputDadosLicenca splits at the first "SS]".
            Dim NumInstalacao As String
            Dim sTmp, sTmp2 As String

            ' Decriptar Número de Serie que deverá estar sensibilizado ....
            NumInstalacao = Mid(Left(Trim(AppNumSerie), 20) & "SS]" & DadosEmpresa, 1, 25)
            sTmp2 = Mid(Left(Trim(EmpresaNCtr), 20) & "SS]" & DadosEmpresa, 1, 25)

            'Opções......... = NOßNOßNOß ......
            sRegistoOpcoes = Left(sRegistoOpcoes & New String("S"c, 30), 30)
            ' Colocar as opções reportadas no formável zero ......
            mTmpAppOpcoesSerie = NumInstalacao & sRegistoOpcoes & sTmp2
            ' The options are padded with "S" to exactly 30 characters and placed at positions 26
            ' to 55 of both 80-character blocks. This is where InputDadosLicenca compares them.
            mTmpAppOpcoesCtr = sTmp2 & sRegistoOpcoes & NumInstalacao


            ' The marker or name characters 5 to 7 plus the attempt count fill positions 5 to 8 of
            ' the subscription block. Then come name characters 9 to 14, the 6-character data
            ' version at 15 to 20, name characters 15 to 24 and the subscription date at 31 to 40,
            ' all cut to 80 characters.
            If AppSubscricao Then
                sTmp = "%&$" & AppTentativas
            Else
                sTmp = Mid(EmpresaNome, 5, 3) & CStr(AppTentativas)
            End If
            ' Campo Versão ......................................
            mTmpSubscricao = _
                Left(Mid(DadosEmpresa, 1, 4) & sTmp & _
                Mid(DadosEmpresa, 9, 6) & CampoVersao & Mid(DadosEmpresa, 15, 10) & AppDataSubscricao.ToString("yyyy-MM-dd") & DadosEmpresa, 80)

            ' The flag is "1" when a limit is set or the limit year is before 2100. A limit date
            ' in year 3000 with AppTemLimite False gives "0" and a fixed far-future date. The
            ' options fill positions 11 to 40 and the date fills 41 to 50.
            If AppTemLimite Or Year(AppDataLimite) < 2100 Then
                mTmpDataLimite = "1" & Mid(DadosEmpresa, 2, 9) & sRegistoOpcoes & AppDataLimite.ToString("yyyy-MM-dd")
            Else
                mTmpDataLimite = "0" & Mid(DadosEmpresa, 2, 9) & sRegistoOpcoes & "3000-12-01"
            End If
            ' Name characters from position 15 onward pad the block, and Left cuts it to 80
            ' characters.
            mTmpDataLimite = Left(mTmpDataLimite & Mid(DadosEmpresa, 15), 80)

            ' The HASP id is written with 10 zero-padded digits at positions 41 to 50. HASPID 77
            ' gives "0000000077", the part ValidarDadosVersao reads with Val.
            mTmpFichaHasp = Left(sRegistoOpcoes & Mid(DadosEmpresa, 2, 10) & HASPID.ToString("0000000000") & Mid(DadosEmpresa, 5), 80)
            Return True
        End Function
        ''' <summary>
        ''' Rebuilds the plaintext blocks from the current properties, encrypts each with the same
        ''' keys InputDadosLicenca decrypts with, and inserts row 2. Returns True only when exactly
        ''' one row is affected. On any run-time error it sets NumeroErro to 1000 and returns False.
        ''' </summary>
        Public Function RegistarNovaLicenca(ByVal sRegistoOpcoes As String) As Boolean
            ' colocar os dados da validação na BD....
            Dim EncDec As New clsSSCriptar
            Dim Res As Int32
            Dim cmd As SqlClient.SqlCommand
            Dim sch As String

            On Error GoTo NEED_TO_UPGRADE
            sch = "DELETE FROM Config WHERE ID = 2"
            cmd = New SqlClient.SqlCommand(sch, AdoCn)
            ' 2000-02-19 : Condição que impede o refresh de dados desde que não haja alteração do programador..
            Dim sKey As String
            Dim sAppOpcoesSerie As String
            Dim sAppOpcoesCtr As String
            Dim sSQL As String
            Dim sSubscricao As String
            Dim sDataLimite As String
            Dim sFichaHasp As String
            Dim EmpresaContrib As String

            ' RegistarNovasOpcoes must run first; it fills the mTmp fields that are encrypted
            ' below. AppNumSerie must already be the cut-down serial left by InputDadosLicenca.
            RegistarNovasOpcoes(sRegistoOpcoes)

            ' The serial block is encrypted with the application code. Its plaintext is then the
            ' key for the taxpayer block and the company name, matching the decryption order in
            ' InputDadosLicenca.
            sKey = mvarAppCod
            ' Número de Série
            EncDec.DoEncrypta(mTmpAppOpcoesSerie, sKey)
            sAppOpcoesSerie = EncDec.Texto

            sKey = mTmpAppOpcoesSerie
            ' Número Contribuinte
            EncDec.DoEncrypta(mTmpAppOpcoesCtr, sKey)
            sAppOpcoesCtr = EncDec.Texto

            ' Designação da Empresa
            sKey = mTmpAppOpcoesSerie
            EncDec.DoEncrypta(EmpresaNome, sKey)
            EmpresaContrib = EncDec.Texto

            ' The three remaining blocks use the cut-down serial with the prefixes "VER", "DAT"
            ' and "OPT".
            sKey = "VER" & AppNumSerie
            EncDec.DoEncrypta(mTmpSubscricao, sKey)
            sSubscricao = EncDec.Texto

            sKey = "DAT" & AppNumSerie
            EncDec.DoEncrypta(mTmpDataLimite, sKey)
            sDataLimite = EncDec.Texto

            sKey = "OPT" & AppNumSerie
            EncDec.DoEncrypta(mTmpFichaHasp, sKey)
            sFichaHasp = EncDec.Texto

            ' Update.....
            ' --------------- Dados Identificação da Empresa -------------------------------------------------------------
            sSQL = "INSERT INTO Config ( ID, NomeEmpresa, MoradaEmpresa, CodPostalEmpresa, NumCtrEmpresa, " & _
                " NumSerieApp, Conservatoria, CapitalSocial, Telefones, Observacoes, " & _
                "  Localidade, Actividade, CAE, NSS, Obs1, Obs2, Obs3 ) " & _
                " VALUES ( 2, " & _
                CVTextoLeftSQL(EmpresaContrib, 150) & ", " & _
                CVTextoLeftSQL(Me.EmpresaMorada, 150) & ", " & _
                CVTextoLeftSQL(Me.EmpresaCPostal, 150) & ", " & _
                CVTextoLeftSQL(sAppOpcoesCtr, 150) & ", " & _
                CVTextoLeftSQL(sAppOpcoesSerie, 150) & ", " & _
                CVTextoLeftSQL(Me.EmpresaConservatoria, 150) & ", " & _
                CVTextoLeftSQL(Me.EmpresaCapitalSocial, 150) & ", " & _
                CVTextoLeftSQL(Me.EmpresaTelefones, 150) & ", " & _
                CVTextoLeftSQL(Me.EmpresaObs, 150) & ", " & _
                CVTextoLeftSQL(Me.EmpresaLocalidade, 150) & ", " & _
                CVTextoLeftSQL(Me.EmpresaActividade, 150) & ", " & _
                CVTextoLeftSQL(Me.EmpresaCAE, 150) & ", " & _
                CVTextoLeftSQL(Me.EmpresaNSS, 150) & ", " & _
                CVTextoLeftSQL(sSubscricao, 150) & ", " & _
                CVTextoLeftSQL(sFichaHasp, 150) & ", " & _
                CVTextoLeftSQL(sDataLimite, 150) & " ) "

            With cmd
                .CommandType = CommandType.Text
                .CommandText = sSQL
                .Connection = AdoCn
            End With
            ' ExecuteNonQuery returns the affected row count, so anything other than a single
            ' inserted row gives False.
            Res = cmd.ExecuteNonQuery
            If Res <> 1 Then
                Return False
            End If
            Return True

NEED_TO_UPGRADE:
            NumeroErro = 1000
            Return False

        End Function
        ''' <summary>
        ''' Compares the caller's code with the one Verificar derives. On a match, type 0 sets a
        ''' usage limit, type 1 removes the limit, type 2 sets the subscription date and turns
        ''' subscription on, and attempts reset to 0. A mismatch adds one to AppTentativas and
        ''' nothing is saved.
        ''' </summary>
        Public Function EfectuarRegistoLicenca(ByRef iTipo As Int16, ByRef DataSubs As Date, ByRef sCodigo As String) As Boolean
            'Pode alterar ou os ASTERISCOS de quantas horas se prolongar
            '   ou, como justificação técnica, agora permite
            '           a 3A ***** que se prolongue por dias, por semanas, etc .....
            '   ou, se a data Era LIMITE, permite que se torne POR SUBSCRIÇÃO
            ' Verifica se a resposta...../ código de subscrição é válido
            Dim sCod As String
            Dim Res As Boolean
            Dim sAdicional As String = ""
            ' sAdicional is an empty local passed by reference.
            sCod = Verificar(iTipo, 0, DataSubs.ToString("yyyy-MM-dd"), sAdicional)
            ' Codes are compared as exact strings, so case and spacing must match what
            ' CodigoSeguranca produced.
            If sCod = sCodigo Then
                ' An iTipo outside 0 to 2 changes no licence field, but a matching code still
                ' resets attempts and saves the record.
                Select Case iTipo
                    Case 0
                        AppTemLimite = True

                    Case 1

                        AppTemLimite = False
                        AppDataLimite = DateSerial(3000, 12, 31)
                    Case 2 'subscrição

                        AppDataSubscricao = DataSubs
                        AppSubscricao = True

                End Select
                AppTentativas = 0
                Res = True
            Else
                AppTentativas = AppTentativas + 1
                Res = False
            End If
            ' Guardar na BD a nova ficha......
            If Res Then
                ' The current ListaOpcoes is passed back, so re-registering keeps the same option
                ' list in every block.
                RegistarNovaLicenca(ListaOpcoes)
            End If
            EfectuarRegistoLicenca = Res

        End Function
        ''' <summary>
        ''' Plaintext blocks shared across methods. InputDadosLicenca fills them by decryption and
        ''' ValidarDadosVersao reads them. RegistarNovasOpcoes rebuilds them and RegistarNovaLicenca
        ''' encrypts them. Each is laid out by fixed character positions.
        ''' </summary>
        Private mTmpSubscricao As String
        Private mTmpDataLimite As String
        Private mTmpFichaHasp As String
        Private mTmpAppOpcoesSerie As String
        Private mTmpAppOpcoesCtr As String

        ' * ******************************************************************
        ' * ******************************************************************
        ' * ******************************************************************
        ' Tem de saber mas quais os aspectos criticos para ser valida....
        ' ******************************************************************
        ' ******************************************************************
        ' ******************************************************************
        Public Function Verificar(ByVal Motor As MotorBDCyraren, _
                                  ByRef iTipo As Int16, _
                           Optional ByRef ihasp As Int32 = 0, _
                           Optional ByRef sData As String = "") As String
            ' Builds a key from the database engine, the application id, the serial, a 10-digit
            ' HASP id and a suffix chosen by iTipo. It encrypts the key with the serial as the
            ' password and returns the resulting CodigoSeguranca.
            Dim EncDec As New clsSSCriptar
            Dim chave As String
            Dim codigo As String
            Dim MyDate As Date
            Dim MyHasp As Int32
            Dim MotorBD As String
            Dim sAppID As String

            ' An empty sData falls back to AppDataSubscricao, and an ihasp of 0 falls back to the
            ' HASPID property.
            If Len(sData) = 0 Then
                MyDate = AppDataSubscricao
            Else
                MyDate = CVTextoData(sData)
            End If

            If ihasp = 0 Then
                MyHasp = HASPID
            Else
                MyHasp = ihasp
            End If

            ' Only the SQL engine adds "1"; every other engine value adds "0".
            If Motor = MotorBDCyraren.SQL Then
                MotorBD = "1"
            Else
                MotorBD = "0"
            End If
            sAppID = Format(AppID, "00")
            ' The HASP id is zero-padded to 10 digits, so 1234 becomes "0000001234".
            chave = MotorBD & sAppID & AppNumSerie & MyHasp.ToString("0000000000")

            ' For a company name "ABCDEF", type 0 appends "BCD" (characters 2 to 4) and type 1
            ' appends "ABCDE". Type 2 appends the date as yyyy-MM-dd, and any other type appends
            ' nothing.
            Select Case iTipo
                Case 0
                    chave = chave & Mid(UCase(EmpresaNome), 2, 3)

                Case 1
                    chave = chave & Mid(UCase(EmpresaNome), 1, 5)
                Case 2
                    chave = chave & MyDate.ToString("yyyy-MM-dd")
            End Select

            ' The serial is both part of the key and the encryption password, so a different
            ' serial changes the code.
            EncDec.DoEncrypta(chave, AppNumSerie)
            codigo = EncDec.CodigoSeguranca

            Return codigo
        End Function
        ''' <summary>
        ''' Returns the CodigoSeguranca for the first five characters of the company name followed
        ''' by the 10-digit HASP id, encrypted with the fixed password "TS".
        ''' </summary>
        Public Function Seguranca() As String
            Dim EncDec As New clsSSCriptar
            Dim chave As String
            Dim codigo As String

            ' HASPID 42 contributes "0000000042". Mid returns fewer than five characters when the
            ' name is shorter.
            chave = Mid(EmpresaNome, 1, 5) & HASPID.ToString("0000000000")

            EncDec.DoEncrypta(chave, "TS")
            codigo = EncDec.CodigoSeguranca

            Return codigo
        End Function

    End Class
End Namespace
