Imports PridaLor.ComandosPDA

''' <summary>
''' Main window. On load it reads InstSS.txt and the station files from the program's folder,
''' opens the licence, checks the device and loads users, tables and products; from it the user
''' logs in, configures, imports or leaves.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Install folder that every loader below reads its files from; the parameterless constructor
    ''' sets it to the program's startup folder.
    ''' </summary>
    Private m_PathInstall As String
    Private AppCfg As ClsGetConnection
    Private Cfg As ClsCfg
    Private AppInfo As clsDadosApp
    Private AppComando As clsComandoPDA
    Private AppUsers As ClsGereUsers
    Private AppMesas As ClsMesas
    Private AppProdutos As ClsProdutos
    Private Conta As ClsConta

    Public Sub New()
        Me.New(Application.StartupPath)
    End Sub

    Public Sub New(ByVal sPath As String)
        MyBase.New()
        InitializeComponent()
        m_PathInstall = sPath
    End Sub

    Public ReadOnly Property PathInstall() As String
        Get
            Return m_PathInstall
        End Get
    End Property

    ''' <summary>
    ''' Showing and refreshing first paints the window before Carregar does its loading work.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Show()
        Me.Refresh()
        Carregar()
    End Sub

    ''' <summary>
    ''' Every step that fails adds its message to Estado and loading goes on, so one label reports
    ''' all problems at once. Configurar and Importar call this again, and each call replaces all
    ''' the App objects and Conta.
    ''' </summary>
    Private Sub Carregar()
        Dim Estado As String = ""
        Dim Licenca As Boolean = False
        Dim Posto As Boolean = False

        AppCfg = New ClsGetConnection(PathInstall)
        AppCfg.GetConnection("InstSS.txt")
        If AppCfg.Message.Length > 0 Then Estado = AppCfg.Message & vbCrLf

        ' Postos: with more than one line in CFG.TXT the user chooses the station.
        Cfg = New ClsCfg(PathInstall)
        ' If the load fails, NumeroLinhas is 0, so the station list only opens when the file has
        ' at least two lines.
        If Cfg.CarregaConfiguracoes() And Cfg.NumeroLinhas > 1 Then
            Dim Lista As New frmListaCfg(Cfg)
            Lista.ShowDialog()
            Lista.Dispose()
        End If

        AppInfo = New clsDadosApp(PathInstall, Application.ProductVersion)
        ' A successful CarregaConfiguracoes resets the three file names to their defaults, so this
        ' uses CFGPOSTO.txt unless the list dialog changed FileConfigurar.
        If Not AppInfo.CarregaConfiguracao(Cfg.FileConfigurar) Then Estado &= AppInfo.Message & vbCrLf
        With AppInfo
            .ConnectionString = AppCfg.ConnectionString
            .ID = AppCfg.ID
            .Codigo = AppCfg.CodigoAcesso
            .MesaLin = AppCfg.BtLinMesa
            .MesaCol = AppCfg.BtColMesa
            .ProdutoLin = AppCfg.BtLinProd
            .ProdutoCol = AppCfg.BtColProd
            .LetraSizeMesa = AppCfg.LetraSizeMesa
            .LetraSizeProd = AppCfg.LetraSizeProd
            .BtConta = AppCfg.BtConta
            .BtTicket = AppCfg.BtTicket
            .ImpServer = AppCfg.ImpGlobal
            .CodServer = AppCfg.CodServer
            .TipoImportacao = AppCfg.TipoImportacao
        End With

        ' Licença e posto: both must pass for the terminal to take orders.
        AppComando = New clsComandoPDA(AppInfo.ConnectionString)
        ' With no connection, the licence and device checks are skipped and Licenca and Posto stay
        ' False, so the terminal is not operational.
        If AppComando.AdoCn Is Nothing Then
            Estado &= AppComando.Mensagem & vbCrLf
        Else
            Licenca = AppComando.AberturaLicenca()
            If Not Licenca Then Estado &= AppComando.Mensagem & vbCrLf
            ' A device already known passes at once. Otherwise it must be both validated and
            ' registered, and any failure leaves Posto False.
            If AppComando.ControlaPDA(AppInfo.Codigo, AppInfo.ID) Then
                Posto = True
            ElseIf AppComando.ValidarPDA(AppInfo.Codigo, AppInfo.ID) Then
                Posto = AppComando.RegistarPDA(AppInfo.Codigo, AppInfo.ID)
            End If
            If Not Posto Then Estado &= AppComando.Mensagem & vbCrLf
        End If

        AppUsers = New ClsGereUsers(AppInfo.ConnectionString)
        If Not AppUsers.Status Then Estado &= AppUsers.Message & vbCrLf
        AppMesas = New ClsMesas(AppInfo.ConnectionString, PathInstall)
        ' The number of table buttons is rows times columns, for example 4 by 5 gives 20.
        If Not AppMesas.CarregaInformacaoMesas(AppInfo.MesaLin * AppInfo.MesaCol, Cfg.FileMesas) Then Estado &= "MESAS: " & AppMesas.Message & vbCrLf
        ' Orders are allowed only when both the licence and the device check passed.
        AppMesas.Operacional = Licenca And Posto
        AppProdutos = New ClsProdutos(AppInfo.ConnectionString, PathInstall)
        If Not AppProdutos.CarregaInformacao(AppInfo, Cfg.FileProdutos) Then Estado &= "PRODUTOS: " & AppProdutos.Message & vbCrLf
        ' The account starts with an empty user code and the PDA ID read from InstSS.txt.
        Conta = New ClsConta(AppInfo.ConnectionString, "", AppInfo.ID)

        If AppMesas.Operacional Then
            Estado &= "OPERACIONAL" & vbCrLf
        Else
            Estado &= "NÃO OPERACIONAL" & vbCrLf
        End If
        LblEstado.Text = Estado & "POSTO: " & Cfg.TextoConfiguracao(Cfg.LinhaSel + 1) & vbCrLf & _
            "UTILIZADORES: " & (AppUsers.Count + 1).ToString & "  MESAS: " & AppMesas.MesasNumero.ToString & _
            "  PRODUTOS: " & AppProdutos.ProdutosNumero.ToString
    End Sub

    Private Sub BtEntrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtEntrar.Click
        Dim Users As frmUsers
        Dim Base As frmBase
        ' The login repeats until the user dialog is cancelled or frmBase ends with Saida.
        Do
            Users = New frmUsers
            Users.MyUsers = AppUsers
            Users.ShowDialog()
            Users.Dispose()
            If Not Users.Ok Then Exit Do
            ' UserID is the user picked in the dialog, and the command object takes that user's
            ' code and name before the base form opens.
            AppComando.UserCodigo = AppUsers.CodigoUser(Users.UserID)
            AppComando.UserNome = AppUsers.NomeUser(Users.UserID)
            ' The same objects are passed on each login, so what frmBase leaves in them, Conta
            ' included, carries over to the next user.
            Base = New frmBase(AppComando, AppUsers, AppMesas, AppProdutos, Conta, AppInfo)
            Base.ShowDialog()
            Base.Dispose()
            ' Utilizador goes back to the login, Saida ends the program.
            If Base.ExitCode = OperacoesUser.Saida Then
                Me.Close()
                Exit Do
            End If
        Loop
    End Sub

    Private Sub BtConfigurar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtConfigurar.Click
        Dim Configurar As New frmCfg(PathInstall)
        Configurar.ShowDialog()
        Configurar.Dispose()
        ' Reloading picks up whatever the configuration form changed in the station files.
        Carregar()
    End Sub

    Private Sub BtImportar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtImportar.Click
        ' The copied configuration only takes effect through the reload that follows.
        AppCfg.CopiarCfg(PathInstall)
        Carregar()
    End Sub

    Private Sub BtSair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtSair.Click
        Me.Close()
    End Sub

End Class
