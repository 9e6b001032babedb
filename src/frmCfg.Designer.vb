Partial Class frmCfg

#Region " Windows Form Designer generated code "
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents About As System.Windows.Forms.TabPage
    Friend WithEvents Registo As System.Windows.Forms.TabPage

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents LblLiga As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents EcrID As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btGrava As System.Windows.Forms.Button
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents EcrCod As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents EcrRede As System.Windows.Forms.TextBox
    Friend WithEvents Cfg As System.Windows.Forms.TabPage
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents NumLinMesa As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumColMesa As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumColProd As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumLinProd As System.Windows.Forms.NumericUpDown
    Friend WithEvents LetraSizeMesa As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents LetraSizeProd As System.Windows.Forms.NumericUpDown
    Friend WithEvents btRegista As System.Windows.Forms.Button
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents EcrServer As System.Windows.Forms.TextBox
    Friend WithEvents EcrBd As System.Windows.Forms.TextBox
    Friend WithEvents EcrUser As System.Windows.Forms.TextBox
    Friend WithEvents EcrPwd As System.Windows.Forms.TextBox
    Friend WithEvents EcrTime As System.Windows.Forms.TextBox
    Friend WithEvents chkConta As System.Windows.Forms.CheckBox
    Friend WithEvents chkTicket As System.Windows.Forms.CheckBox
    Friend WithEvents chkImpGlobal As System.Windows.Forms.CheckBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents TipoImp As System.Windows.Forms.ComboBox
    Friend WithEvents CodServer As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmCfg))
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.About = New System.Windows.Forms.TabPage
        Me.Label3 = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Registo = New System.Windows.Forms.TabPage
        Me.EcrTime = New System.Windows.Forms.TextBox
        Me.EcrPwd = New System.Windows.Forms.TextBox
        Me.EcrUser = New System.Windows.Forms.TextBox
        Me.EcrBd = New System.Windows.Forms.TextBox
        Me.EcrServer = New System.Windows.Forms.TextBox
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.EcrRede = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.btGrava = New System.Windows.Forms.Button
        Me.EcrCod = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.EcrID = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.LblLiga = New System.Windows.Forms.Label
        Me.Cfg = New System.Windows.Forms.TabPage
        Me.Label18 = New System.Windows.Forms.Label
        Me.CodServer = New System.Windows.Forms.TextBox
        Me.TipoImp = New System.Windows.Forms.ComboBox
        Me.chkImpGlobal = New System.Windows.Forms.CheckBox
        Me.chkTicket = New System.Windows.Forms.CheckBox
        Me.chkConta = New System.Windows.Forms.CheckBox
        Me.btRegista = New System.Windows.Forms.Button
        Me.LetraSizeMesa = New System.Windows.Forms.NumericUpDown
        Me.LetraSizeProd = New System.Windows.Forms.NumericUpDown
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.NumColProd = New System.Windows.Forms.NumericUpDown
        Me.NumLinProd = New System.Windows.Forms.NumericUpDown
        Me.NumColMesa = New System.Windows.Forms.NumericUpDown
        Me.NumLinMesa = New System.Windows.Forms.NumericUpDown
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.About)
        Me.TabControl1.Controls.Add(Me.Registo)
        Me.TabControl1.Controls.Add(Me.Cfg)
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(240, 268)
        '
        'About
        '
        Me.About.Controls.Add(Me.Label3)
        Me.About.Controls.Add(Me.PictureBox1)
        Me.About.Location = New System.Drawing.Point(4, 4)
        Me.About.Size = New System.Drawing.Size(232, 242)
        Me.About.Text = "Sobre"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold)
        Me.Label3.Location = New System.Drawing.Point(58, 184)
        Me.Label3.Size = New System.Drawing.Size(160, 18)
        Me.Label3.Text = "www.cyraren.example"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Size = New System.Drawing.Size(232, 242)
        '
        'Registo
        '
        Me.Registo.Controls.Add(Me.EcrTime)
        Me.Registo.Controls.Add(Me.EcrPwd)
        Me.Registo.Controls.Add(Me.EcrUser)
        Me.Registo.Controls.Add(Me.EcrBd)
        Me.Registo.Controls.Add(Me.EcrServer)
        Me.Registo.Controls.Add(Me.Label17)
        Me.Registo.Controls.Add(Me.Label16)
        Me.Registo.Controls.Add(Me.Label15)
        Me.Registo.Controls.Add(Me.Label14)
        Me.Registo.Controls.Add(Me.Label13)
        Me.Registo.Controls.Add(Me.EcrRede)
        Me.Registo.Controls.Add(Me.Label4)
        Me.Registo.Controls.Add(Me.btGrava)
        Me.Registo.Controls.Add(Me.EcrCod)
        Me.Registo.Controls.Add(Me.Label2)
        Me.Registo.Controls.Add(Me.EcrID)
        Me.Registo.Controls.Add(Me.Label1)
        Me.Registo.Controls.Add(Me.LblLiga)
        Me.Registo.Location = New System.Drawing.Point(4, 4)
        Me.Registo.Size = New System.Drawing.Size(232, 242)
        Me.Registo.Text = "Registo"
        '
        'EcrTime
        '
        Me.EcrTime.Location = New System.Drawing.Point(61, 104)
        Me.EcrTime.Size = New System.Drawing.Size(165, 20)
        Me.EcrTime.Text = "EcrTime"
        '
        'EcrPwd
        '
        Me.EcrPwd.Location = New System.Drawing.Point(61, 84)
        Me.EcrPwd.Size = New System.Drawing.Size(165, 20)
        Me.EcrPwd.Text = "EcrPwd"
        '
        'EcrUser
        '
        Me.EcrUser.Location = New System.Drawing.Point(61, 64)
        Me.EcrUser.Size = New System.Drawing.Size(165, 20)
        Me.EcrUser.Text = "EcrUser"
        '
        'EcrBd
        '
        Me.EcrBd.Location = New System.Drawing.Point(61, 44)
        Me.EcrBd.Size = New System.Drawing.Size(165, 20)
        Me.EcrBd.Text = "EcrBD"
        '
        'EcrServer
        '
        Me.EcrServer.Location = New System.Drawing.Point(61, 24)
        Me.EcrServer.Size = New System.Drawing.Size(165, 20)
        Me.EcrServer.Text = "EcrServer"
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(4, 106)
        Me.Label17.Size = New System.Drawing.Size(62, 18)
        Me.Label17.Text = "TEMPO"
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(4, 86)
        Me.Label16.Size = New System.Drawing.Size(62, 18)
        Me.Label16.Text = "PWD"
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(4, 66)
        Me.Label15.Size = New System.Drawing.Size(62, 18)
        Me.Label15.Text = "USER"
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(4, 46)
        Me.Label14.Size = New System.Drawing.Size(62, 18)
        Me.Label14.Text = "B.DADOS"
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(4, 26)
        Me.Label13.Size = New System.Drawing.Size(62, 18)
        Me.Label13.Text = "SERVER"
        '
        'EcrRede
        '
        Me.EcrRede.Location = New System.Drawing.Point(44, 154)
        Me.EcrRede.Size = New System.Drawing.Size(182, 20)
        Me.EcrRede.Text = "TextBox2"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(4, 154)
        Me.Label4.Size = New System.Drawing.Size(41, 18)
        Me.Label4.Text = "REDE:"
        '
        'btGrava
        '
        Me.btGrava.Location = New System.Drawing.Point(4, 212)
        Me.btGrava.Size = New System.Drawing.Size(218, 26)
        Me.btGrava.Text = "Gravar"
        '
        'EcrCod
        '
        Me.EcrCod.Location = New System.Drawing.Point(116, 128)
        Me.EcrCod.Size = New System.Drawing.Size(110, 20)
        Me.EcrCod.Text = "TextBox2"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(70, 128)
        Me.Label2.Size = New System.Drawing.Size(48, 18)
        Me.Label2.Text = "Código :"
        '
        'EcrID
        '
        Me.EcrID.Location = New System.Drawing.Point(28, 128)
        Me.EcrID.Size = New System.Drawing.Size(40, 20)
        Me.EcrID.Text = "TextBox2"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 128)
        Me.Label1.Size = New System.Drawing.Size(28, 18)
        Me.Label1.Text = "ID :"
        '
        'LblLiga
        '
        Me.LblLiga.Location = New System.Drawing.Point(4, 6)
        Me.LblLiga.Size = New System.Drawing.Size(210, 16)
        Me.LblLiga.Text = "Ligação à Base Dados"
        '
        'Cfg
        '
        Me.Cfg.Controls.Add(Me.Label18)
        Me.Cfg.Controls.Add(Me.CodServer)
        Me.Cfg.Controls.Add(Me.TipoImp)
        Me.Cfg.Controls.Add(Me.chkImpGlobal)
        Me.Cfg.Controls.Add(Me.chkTicket)
        Me.Cfg.Controls.Add(Me.chkConta)
        Me.Cfg.Controls.Add(Me.btRegista)
        Me.Cfg.Controls.Add(Me.LetraSizeMesa)
        Me.Cfg.Controls.Add(Me.LetraSizeProd)
        Me.Cfg.Controls.Add(Me.Label12)
        Me.Cfg.Controls.Add(Me.Label11)
        Me.Cfg.Controls.Add(Me.NumColProd)
        Me.Cfg.Controls.Add(Me.NumLinProd)
        Me.Cfg.Controls.Add(Me.NumColMesa)
        Me.Cfg.Controls.Add(Me.NumLinMesa)
        Me.Cfg.Controls.Add(Me.Label8)
        Me.Cfg.Controls.Add(Me.Label9)
        Me.Cfg.Controls.Add(Me.Label10)
        Me.Cfg.Controls.Add(Me.Label7)
        Me.Cfg.Controls.Add(Me.Label6)
        Me.Cfg.Controls.Add(Me.Label5)
        Me.Cfg.Location = New System.Drawing.Point(4, 4)
        Me.Cfg.Size = New System.Drawing.Size(232, 242)
        Me.Cfg.Text = "Configurar"
        '
        'Label18
        '
        Me.Label18.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular)
        Me.Label18.Location = New System.Drawing.Point(6, 146)
        Me.Label18.Size = New System.Drawing.Size(220, 18)
        Me.Label18.Text = "Importar os Ficheiros de"
        '
        'CodServer
        '
        Me.CodServer.Location = New System.Drawing.Point(152, 100)
        Me.CodServer.Size = New System.Drawing.Size(72, 20)
        Me.CodServer.Text = "TextBox1"
        '
        'TipoImp
        '
        Me.TipoImp.Items.Add("Todos(Produtos/Mesas)")
        Me.TipoImp.Items.Add("Produtos")
        Me.TipoImp.Items.Add("Mesas")
        Me.TipoImp.Location = New System.Drawing.Point(6, 166)
        Me.TipoImp.Size = New System.Drawing.Size(222, 21)
        '
        'chkImpGlobal
        '
        Me.chkImpGlobal.Location = New System.Drawing.Point(6, 100)
        Me.chkImpGlobal.Size = New System.Drawing.Size(144, 20)
        Me.chkImpGlobal.Text = "Impressão no server"
        '
        'chkTicket
        '
        Me.chkTicket.Location = New System.Drawing.Point(120, 121)
        Me.chkTicket.Size = New System.Drawing.Size(108, 18)
        Me.chkTicket.Text = "Imprimir Ticket"
        '
        'chkConta
        '
        Me.chkConta.Location = New System.Drawing.Point(6, 121)
        Me.chkConta.Size = New System.Drawing.Size(110, 18)
        Me.chkConta.Text = "Imprimir Conta"
        '
        'btRegista
        '
        Me.btRegista.Location = New System.Drawing.Point(6, 208)
        Me.btRegista.Size = New System.Drawing.Size(218, 26)
        Me.btRegista.Text = "Gravar"
        '
        'LetraSizeMesa
        '
        Me.LetraSizeMesa.Location = New System.Drawing.Point(118, 26)
        Me.LetraSizeMesa.Size = New System.Drawing.Size(56, 20)
        '
        'LetraSizeProd
        '
        Me.LetraSizeProd.Location = New System.Drawing.Point(118, 76)
        Me.LetraSizeProd.Size = New System.Drawing.Size(56, 20)
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(4, 76)
        Me.Label12.Size = New System.Drawing.Size(108, 20)
        Me.Label12.Text = "Tamanho Letra"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(4, 26)
        Me.Label11.Size = New System.Drawing.Size(108, 20)
        Me.Label11.Text = "Tamanho Letra"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'NumColProd
        '
        Me.NumColProd.Location = New System.Drawing.Point(119, 51)
        Me.NumColProd.Size = New System.Drawing.Size(57, 20)
        '
        'NumLinProd
        '
        Me.NumLinProd.Location = New System.Drawing.Point(54, 51)
        Me.NumLinProd.Size = New System.Drawing.Size(46, 20)
        '
        'NumColMesa
        '
        Me.NumColMesa.Location = New System.Drawing.Point(119, 4)
        Me.NumColMesa.Size = New System.Drawing.Size(57, 20)
        '
        'NumLinMesa
        '
        Me.NumLinMesa.Location = New System.Drawing.Point(54, 4)
        Me.NumLinMesa.Size = New System.Drawing.Size(46, 20)
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(174, 51)
        Me.Label8.Size = New System.Drawing.Size(50, 20)
        Me.Label8.Text = " Botões"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(102, 51)
        Me.Label9.Size = New System.Drawing.Size(14, 20)
        Me.Label9.Text = "x"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(4, 51)
        Me.Label10.Size = New System.Drawing.Size(50, 20)
        Me.Label10.Text = "Produtos"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(174, 4)
        Me.Label7.Size = New System.Drawing.Size(50, 20)
        Me.Label7.Text = " Botões"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(102, 4)
        Me.Label6.Size = New System.Drawing.Size(14, 20)
        Me.Label6.Text = "x"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(4, 4)
        Me.Label5.Size = New System.Drawing.Size(50, 20)
        Me.Label5.Text = "Mesas"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MenuItem1)
        '
        'MenuItem1
        '
        Me.MenuItem1.Text = "Sair"
        '
        'frmCfg
        '
        Me.Controls.Add(Me.TabControl1)
        Me.Menu = Me.MainMenu1
        Me.Text = "Configuração"

    End Sub

#End Region

End Class
