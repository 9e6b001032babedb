' Shows a screen of table buttons, one page at a time, and lets the user pick a table, switch user
' or leave. On the first Load or Activated while Activo is True, ArranqueInicial lays out the
' panels and ConfigInicial builds a MesaLin × MesaCol grid of panel-and-button cells, then fills
' the group list. MostraPaginaMesas opens a SQL connection and fills each cell with a table of the
' requested page, coloured by its state. It records which table each cell holds in
' AppMesas.PosicaoMesa, which Mesa_Click reads back. AppInfo, AppMesas and User must be set before
' the form is shown, and the caller reads ExitCode after it closes.
Imports System.Windows.Forms
Imports System.Drawing
Imports PridaLor.ComandosPDA
Imports System.Data.SqlClient
Public Class frmMesas
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Outcome for the caller; ConfigInicial presets it to Sair, so closing the form by any other
    ''' means reports Sair.
    ''' </summary>
    Private m_ExitCode As MesasSaidaForm
    Private m_AppInfo As clsDadosApp
    Private m_AppMesas As clsMesas
    Private m_User As String

    ''' <summary>
    ''' Gates Lista_Mesas_SelectedIndexChanged: turned on before the list is filled so that
    ''' selecting index 0 loads a page, and switched off briefly in MostraPaginaMesas so that
    ''' syncing the list does not reload the page.
    ''' </summary>
    Private EnableEventChange As Boolean
    ''' <summary>
    ''' When False, Load and Activated do nothing, so no layout, grid or database work happens.
    ''' </summary>
    Private bActivo As Boolean = False
    ''' <summary>
    ''' Set once the layout is built; each closing handler clears it so the next Activated on the
    ''' same instance rebuilds everything.
    ''' </summary>
    Private bLoad As Boolean = False

    Sub New(ByVal Estado As Boolean)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call

        Me.Activo = Estado
        bLoad = False
    End Sub
    Public Property Activo() As Boolean
        Get
            Activo = bActivo
        End Get
        Set(ByVal Value As Boolean)
            bActivo = Value
        End Set
    End Property

    Public Property [User]() As String
        Get
            [User] = m_User
        End Get
        Set(ByVal Value As String)
            m_User = Value
        End Set
    End Property

    Public Property AppMesas() As clsMesas
        Get
            AppMesas = m_AppMesas
        End Get
        Set(ByVal Value As clsMesas)
            m_AppMesas = Value
        End Set
    End Property

    Public Property AppInfo() As clsDadosApp
        Get
            AppInfo = m_AppInfo
        End Get
        Set(ByVal Value As clsDadosApp)
            m_AppInfo = Value
        End Set
    End Property
    Public ReadOnly Property ExitCode() As MesasSaidaForm
        Get
            ExitCode = m_ExitCode
        End Get
    End Property
    ''' <summary>
    ''' Load and Activated share this guard, so whichever fires first builds the screen and the
    ''' other does nothing.
    ''' </summary>
    Private Sub frmMesas_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Activo Then
            Exit Sub
        End If
        If Not bLoad Then
            bLoad = True
            Call ArranqueInicial()
        End If
    End Sub
    ''' <summary>
    ''' Layout: Pan_Mesas fills the form down to 2 px above Botao_Usr, with the group list and two
    ''' page arrows across the top and the table grid below. Example: panel width 240 and Pag_Ant
    ''' width 30 give a list 172 wide; Pag_Ant sits at 2, the list at 34 and Pag_Seg at 208, ending
    ''' 2 px before the edge.
    ''' </summary>
    Private Sub ArranqueInicial()
        Me.BackColor = Me.Pan_Mesas.BackColor
        Botao_sair.Enabled = False
        Botao_Usr.Enabled = False
        'Ajusta o painel de mesas
        With Me.Pan_Mesas
            .Visible = True
            .Left = 0
            .Top = 0
            .Width = Me.Width
            .Height = Me.Botao_Usr.Top - 2
            Me.Lista_Mesas.Width = .Width - 8 - 2 * Me.Pag_Ant.Width
            With Me.DonoMesas
                .Width = Me.Pan_Mesas.Width - 4
                .Top = Me.Lista_Mesas.Top + Me.Lista_Mesas.Height + 2
                .Height = Me.Pan_Mesas.Height - 2 - .Top
                .Left = 2
            End With
            With Me.DonoMesas
                ' The progress bar exactly covers the grid area and stays hidden until a page is
                ' loading.
                Barra.Left = .Left
                Barra.Top = .Top
                Barra.Width = .Width
                Barra.Height = .Height
                Barra.Visible = False
            End With
            Me.Pag_Seg.Width = Me.Pag_Ant.Width
            Me.Lista_Mesas.Top = 2
            Me.Pag_Seg.Top = 2
            Me.Pag_Seg.Height = Me.Lista_Mesas.Height
            Me.Pag_Ant.Top = 2
            Me.Pag_Ant.Height = Me.Lista_Mesas.Height
            Me.Pag_Ant.Left = 2
            Me.Lista_Mesas.Left = Me.Pag_Ant.Left + Me.Pag_Ant.Width + 2
            Me.Pag_Seg.Left = Me.Lista_Mesas.Left + Me.Lista_Mesas.Width + 2
        End With 'Me.Pan_Mesas
        Call ConfigInicial()

    End Sub
    ''' <summary>
    ''' Builds the grid and the group list. Cells are laid out row by row, so cell index =
    ''' (iLin-1)*MesaCol + (iCol-1), the slot index that MostraPaginaMesas and Mesa_Click use. With
    ''' zero margins each cell is DonoMesas.Width \ MesaCol wide. For example, 236 px over 4 columns
    ''' gives 59 px cells, and column 3 starts at x=118.
    ''' </summary>
    Private Sub ConfigInicial()
        Dim iCol As Int16
        Dim iLin As Int16
        Dim iX As Int16
        Dim iY As Int16
        Dim iWidth As Int32
        Dim iHeight As Int32
        Dim iTopOffset As Int32
        Dim iMargemX As Int16 = 0
        Dim iMargemY As Int16 = 0
        Lista_Mesas.ForeColor = Color.RoyalBlue
        With Me
            .Botao_Usr.Text = "USER:" + Me.User
            m_ExitCode = MesasSaidaForm.Sair
            .Text = "MESAS"
            ''Ajusta cores e tamanhos
            With Me.AppInfo
                ' Free tables take the grid's own background colour, so they blend into the
                ' container.
                .CorMesaLivre = Me.DonoMesas.BackColor
                Dim AppPnBt As Panel
                Dim AppBt As Button
                'Ajusta tamanho do panel de mesas  
                iWidth = Me.DonoMesas.Width - (.MesaCol - 1) * iMargemX
                iWidth = iWidth \ .MesaCol
                iTopOffset = 0  'Margem inferior
                iHeight = Me.DonoMesas.Height - iTopOffset - (.MesaLin - 1) * iMargemY
                iHeight = iHeight \ .MesaLin
                ' A second showing builds the grid again, so the previous one goes first.
                Me.DonoMesas.Controls.Clear()
                For iLin = 1 To .MesaLin
                    For iCol = 1 To .MesaCol
                        AppPnBt = New Panel
                        With AppPnBt
                            iY = iTopOffset + iMargemY * (iLin - 1) + iHeight * (iLin - 1)
                            iX = iMargemX * (iCol - 1) + iWidth * (iCol - 1)
                            .Location = New Point(iX, iY)
                            .Size = New System.Drawing.Size(iWidth, iHeight)
                            .Text = "BT_" + iCol.ToString + "/" + iLin.ToString
                            .Visible = False
                            .BackColor = Color.Red
                        End With
                        Me.DonoMesas.Controls.Add(AppPnBt)
                        'Cria Botao
                        AppBt = New Button
                        With AppBt
                            iY = 3
                            iX = 3
                            .Location = New Point(iX, iY)
                            ' The button is inset 3 px on each side, so its panel shows as a
                            ' coloured border. On a 59 px cell the button is 53 px wide.
                            .Size = New System.Drawing.Size(iWidth - 2 * iX, iHeight - 2 * iY)
                            .Text = "BT_" + iCol.ToString + "/" + iLin.ToString
                            .Visible = True
                            .Font = New Font("Arial", Me.AppInfo.LetraSizeMesa, System.Drawing.FontStyle.Regular)
                            AppPnBt.Controls.Add(AppBt)
                            ' All buttons share one handler, which tells them apart by the
                            ' position of their parent panel.
                            AddHandler .Click, AddressOf Mesa_Click
                        End With 'AppBt
                    Next iCol
                Next iLin
            End With 'Me.AppInfo
            Me.EnableEventChange = True
            ''Preenche a lista de grupos
            With Me.Lista_Mesas
                .Items.Clear()
                If Me.AppMesas.GruposNumero > 0 Then
                    Dim iCont As Integer
                    For iCont = 1 To Me.AppMesas.GruposNumero
                        .Items.Add(Me.AppMesas.GetGrupo(iCont).Nome)
                    Next
                    ' AppMesas keeps PaginaActual between showings, so the last page viewed is
                    ' shown again. Otherwise selecting index 0 raises SelectedIndexChanged, which
                    ' loads the first group's page.
                    If Me.AppMesas.PaginaActual > 0 Then
                        Call MostraPaginaMesas(Me.AppMesas.PaginaActual)
                    Else
                        .SelectedIndex = 0
                    End If
                Else
                    ' With no groups, the list and both arrows are disabled and no page is ever
                    ' loaded.
                    .Text = "SEM MESAS"
                    .Enabled = False
                    Me.Pag_Ant.Enabled = False
                    Me.Pag_Seg.Enabled = False
                End If
            End With 'Me.Lista_Mesas
        End With 'Me
    End Sub

    Private Sub Pag_Ant_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Pag_Ant.Click
        ' The arrows are hidden on the first and last page, so stepping stays within 1 to
        ' PaginasNumero.
        Call Me.MostraPaginaMesas(Me.AppMesas.PaginaActual - 1)
    End Sub
    Private Sub Pag_Seg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Pag_Seg.Click
        Call Me.MostraPaginaMesas(Me.AppMesas.PaginaActual + 1)
    End Sub
    Private Sub Botao_sair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Botao_sair.Click
        Me.bLoad = False
        m_ExitCode = MesasSaidaForm.Sair
        Me.Close()
    End Sub
    Private Sub Lista_Mesas_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lista_Mesas.SelectedIndexChanged
        If Not Me.EnableEventChange Then Return
        Dim iPagina As Int16
        ' SelectedIndex is zero-based and groups are numbered from 1, hence the +1. The page shown
        ' is the one stored on that group.
        iPagina = Me.AppMesas.GetGrupo(Me.Lista_Mesas.SelectedIndex + 1).Pagina
        Call MostraPaginaMesas(iPagina)
    End Sub
    ''' <summary>
    ''' Fills the grid slots 0..MaximoMesasPagina-1 with consecutive table numbers, starting at the
    ''' page's PrimeiroItem. A slot is shown only if the number is within MesasNumero and that table
    ''' belongs to this page. Example: PrimeiroItem 13, 12 slots and MesasNumero 20 give slots 0–7
    ''' for tables 13–20 (if they are on this page), and slots 8–11 are hidden.
    ''' </summary>
    Private Sub MostraPaginaMesas(ByVal Pagina As Int16)
        Me.Botao_Usr.Enabled = False
        Me.Botao_sair.Enabled = False
        Me.Barra.Visible = True
        Me.Barra.BringToFront()
        Me.Barra.Maximum = Me.AppMesas.MaximoMesasPagina - 1
        Me.Barra.Minimum = 0
        Dim AppPanel As Panel
        Dim iCont As Int16 = 0
        Dim iMesa As Int16
        Dim AppControloItens As ControloItens
        iMesa = Me.AppMesas(Pagina).PrimeiroItem
        Dim DbUseOk As Boolean = False
        Dim DisplayButton As Boolean
        Dim AppButton As Button
        Dim AppSQLConnection As SqlConnection = Nothing
        'Testar a Ligaçao
        Try
            AppSQLConnection = New SqlConnection(Me.AppInfo.ConnectionString)
            AppSQLConnection.Open()
            DbUseOk = True
        Catch exc As System.Exception
            Me.Botao_Usr.Text = "FALHA NA LIGAÇÃO"
            Me.Barra.Visible = False
        End Try
        If DbUseOk Then
            With Me
                For iCont = 0 To Me.AppMesas.MaximoMesasPagina - 1
                    .Barra.Value = iCont
                    ' Requires the grid to hold at least MaximoMesasPagina cells, in the
                    ' row-by-row order built by ConfigInicial.
                    AppPanel = .DonoMesas.Controls(iCont)
                    DisplayButton = True
                    If iMesa > Me.AppMesas.MesasNumero Then
                        DisplayButton = False
                    Else
                        If Me.AppMesas.GetMesa(iMesa).Pagina <> Pagina Then
                            DisplayButton = False
                        End If
                    End If
                    If DisplayButton Then
                        AppPanel.Visible = True
                        With AppControloItens
                            .IndiceItem = iMesa
                            .IndiceBotao = iCont
                        End With
                        AppButton = AppPanel.Controls(0)
                        AppButton.Text = Me.AppMesas.GetMesa(iMesa).NomeBotao
                        ' The current table takes precedence and skips both database queries.
                        If iMesa = Me.AppMesas.MesaActual Then
                            AppPanel.BackColor = Me.AppInfo.CorMesaActual
                        Else
                            ' Colour priority is current table, then occupied, then blocked, then
                            ' free. Each of the two state checks queries the open connection.
                            If Me.AppMesas.MesaOcupada(iMesa, AppSQLConnection) Then
                                AppPanel.BackColor = Me.AppInfo.CorMesaOcupada
                            Else
                                If Me.AppMesas.MesaBloqueada(iMesa, AppSQLConnection) Then
                                    AppPanel.BackColor = Me.AppInfo.CorMesaBloqueada
                                Else
                                    AppPanel.BackColor = Me.AppInfo.CorMesaLivre
                                End If
                            End If
                        End If
                    Else
                        AppPanel.Visible = False
                        With AppControloItens
                            ' Hidden slots map to table 0; their buttons cannot be clicked.
                            .IndiceItem = 0
                            .IndiceBotao = 0
                        End With
                    End If
                    ' Slot-to-table map that Mesa_Click uses to translate a clicked cell back into
                    ' a table number.
                    Me.AppMesas.PosicaoMesa(iCont) = AppControloItens
                    iMesa += 1
                Next iCont
                With Me.AppMesas
                    .PaginaActual = Pagina
                    ' Each arrow is visible only when a page exists in its direction.
                    Me.Pag_Ant.Visible = (Pagina > 1)
                    Me.Pag_Seg.Visible = (Pagina < .PaginasNumero)
                    Me.EnableEventChange = False
                    ' Moves the list to the page's group. The page's IndiceGrupo is 1-based.
                    Me.Lista_Mesas.SelectedIndex = Me.AppMesas(Pagina).IndiceGrupo - 1
                    Me.EnableEventChange = True
                End With
                Me.Barra.Visible = False
                Me.Botao_Usr.Enabled = True
                AppSQLConnection.Close()
            End With 'Me
        End If 'Testa Ligaçao
        ' Re-enabled on both the success path and the failure path, so the user can always leave.
        Me.Botao_sair.Enabled = True
    End Sub

    Private Sub Botao_Usr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Botao_Usr.Click
        Me.bLoad = False
        ' Closing with SelecionouUser tells the caller to switch user.
        m_ExitCode = MesasSaidaForm.SelecionouUser
        Me.Close()
    End Sub
    ''' <summary>
    ''' When AppMesas is not Operacional, shows a message and the form stays open. Otherwise it
    ''' finds the slot from the parent panel's index in DonoMesas, looks up the table in
    ''' PosicaoMesa, stores it as MesaActual and closes with SelecionouMesa. Example: a click in
    ''' slot 5 where PosicaoMesa(5).IndiceItem is 18 sets MesaActual to 18.
    ''' </summary>
    Private Sub Mesa_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Me.AppMesas.Operacional Then
            Dim AppButton As Button
            Dim AppPanel As Panel
            Dim iPosition As Int16
            Me.Botao_sair.Enabled = False
            Me.Botao_Usr.Enabled = False
            AppButton = DirectCast(sender, Button)
            AppPanel = AppButton.Parent
            iPosition = Me.DonoMesas.Controls.IndexOf(AppPanel)
            Me.AppMesas.MesaActual = Me.AppMesas.PosicaoMesa(iPosition).IndiceItem
            Me.bLoad = False
            m_ExitCode = MesasSaidaForm.SelecionouMesa
            Me.Close()
        Else
            MsgBox("COMANDO NÃO AUTORIZADO" & Chr(13) & "Contacte o Seu Fornecedor")
        End If
    End Sub
    Private Sub Pan_Mesas_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Pan_Mesas.GotFocus

    End Sub

    Private Sub Tm_begin_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tm_begin.Tick

    End Sub

    ''' <summary>
    ''' Mirrors Load. Because closing clears bLoad, showing the same instance again rebuilds the
    ''' layout and grid.
    ''' </summary>
    Private Sub frmMesas_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If Not Activo Then
            Exit Sub
        End If
        If Not bLoad Then
            bLoad = True
            Call ArranqueInicial()
        End If
    End Sub
End Class
