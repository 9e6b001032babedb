' Lets the user pick products for the current table and add each pick to an account as a line. On
' the first Load or Activated while Activo is true, ConfigInicial lays out the panel, builds a
' grid of hidden product buttons and fills the group list. MostraPaginaItens then fills the
' buttons for one page and records in AppProdutos.PosicaoItem which product each button holds, and
' Produto_Click reads that back. The bLoad flag limits setup to once per showing, and
' Botao_Conta_Click clears it. AppMesas, AppProdutos, AppInfo and Conta must be set before the
' form loads.
Imports PridaLor.ComandosPDA

Public Class frmProduto
#Region "Inicialização"

    ''' <summary>
    ''' When Estado is False, Load and Activated both exit at once, so the form builds no buttons
    ''' and shows no products.
    ''' </summary>
    Public Sub New(ByVal Estado As Boolean)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Activo = Estado
        bLoad = False
    End Sub 'New

    ''' <summary>
    ''' Guards setup so that it runs once, whichever of Load or Activated fires first;
    ''' Botao_Conta_Click clears it so the next showing builds again.
    ''' </summary>
    Private bLoad As Boolean = False

    Private bActivo As Boolean = False
    Public Property Activo() As Boolean
        Get
            Return bActivo
        End Get
        Set(ByVal Value As Boolean)
            bActivo = Value
        End Set
    End Property

    Private m_Conta As ClsConta
    Public Property Conta() As ClsConta
        Get
            Return m_Conta
        End Get
        Set(ByVal Value As ClsConta)
            m_Conta = Value
        End Set
    End Property

    Private m_AppMesas As ClsMesas
    Public Property AppMesas() As ClsMesas
        Get
            Return m_AppMesas
        End Get
        Set(ByVal Value As ClsMesas)
            m_AppMesas = Value
        End Set
    End Property

    Private m_AppProdutos As ClsProdutos
    Public Property AppProdutos() As ClsProdutos
        Get
            Return m_AppProdutos
        End Get
        Set(ByVal Value As ClsProdutos)
            m_AppProdutos = Value
        End Set
    End Property

    Private m_AppInfo As clsDadosApp
    Public Property AppInfo() As clsDadosApp
        Get
            Return m_AppInfo
        End Get
        Set(ByVal Value As clsDadosApp)
            m_AppInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' Set to Conta at the end of ConfigInicial and again in Botao_Conta_Click; the code shown sets
    ''' no other value.
    ''' </summary>
    Private m_ExitCode As ProdutosSaidaForm
    Public ReadOnly Property ExitCode() As ProdutosSaidaForm
        Get
            Return m_ExitCode
        End Get
    End Property

#End Region

#Region "Rotinas Privadas"
    Private Sub frmProduto_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Activo = False Then Exit Sub

        If bLoad = False Then
            bLoad = True
            Me.BackColor = Me.Pan_Mesas.BackColor
            Call ConfigInicial()
        End If
    End Sub

    Private Sub ConfigInicial()
        'Escolhe a Mesa Actual
        Try
            ' Any failure while reading the current table is swallowed, and the caption then keeps
            ' its previous text.
            Me.Text = "MESA:" & AppMesas.GetMesa(AppMesas.MesaActual).NomeBotao
        Catch ex As Exception
        End Try

        Dim Bt As System.Windows.Forms.Button
        'Codigo para Configurar

        With Me.Pan_Mesas
            .Visible = True
            .Left = 0
            .Top = 0
            .Width = Me.Width
            ' The product panel ends 2 pixels above the account button, which spans the form's
            ' width less 2 pixels on each side.
            .Height = Me.Botao_Conta.Top - 2
            ' The list takes the panel width less both paging buttons and 8 pixels of margins;
            ' DonoProduto is then placed from the list's Top and Height as they stand at this
            ' point.
            Me.Lista_Produto.Width = .Width - 8 - 2 * Me.Pag_Ant.Width
            Me.DonoProduto.Width = .Width - 4
            Me.DonoProduto.Top = Me.Lista_Produto.Top + Me.Lista_Produto.Height + 2
            Me.DonoProduto.Height = .Height - 2 - Me.DonoProduto.Top
            Me.DonoProduto.Left = 2
        End With
        With Me.Botao_Conta
            .Left = 2
            .Width = Me.Width - 4
        End With

        Me.Pag_Seg.Width = Me.Pag_Ant.Width
        Me.Lista_Produto.Top = 2

        Me.Pag_Seg.Top = 2
        Me.Pag_Seg.Height = Me.Lista_Produto.Height

        Me.Pag_Ant.Top = 2
        Me.Pag_Ant.Height = Me.Lista_Produto.Height
        Me.Pag_Ant.Left = 2

        Me.Lista_Produto.Left = Me.Pag_Ant.Left + Me.Pag_Ant.Width + 2
        Me.Pag_Seg.Left = Me.Lista_Produto.Left + Me.Lista_Produto.Width + 2

        With AppInfo
            Dim Desvioy As Integer, DesvioX As Integer, PosY As Integer
            Dim Largura As Integer, Altura As Integer
            Dim EspacoLargura As Integer, EspacoAltura As Integer
            Dim vlin As Integer, VCol As Integer

            ' Cells are split by integer division with 2-pixel gaps: a width of 236 with
            ' ProdutoCol 3 gives (236 - 4) \ 3 = 77, so the columns start at x = 0, 79 and 158.
            ' ProdutoCol and ProdutoLin must be at least 1, or the division fails.
            EspacoLargura = Me.DonoProduto.Width - (.ProdutoCol - 1) * 2
            Largura = EspacoLargura \ .ProdutoCol

            Desvioy = 0
            EspacoAltura = Me.DonoProduto.Height - Desvioy - (.ProdutoLin - 1) * 2
            Altura = EspacoAltura \ .ProdutoLin
            ' A second showing builds the buttons again, so the previous ones go first.
            Me.DonoProduto.Controls.Clear()

            For vlin = 1 To .ProdutoLin
                For VCol = 1 To .ProdutoCol
                    Bt = New System.Windows.Forms.Button()
                    With Bt
                        ' Row 2 with Altura 50 gives PosY = 0 + 2 + 50 = 52.
                        PosY = Desvioy + 2 * (vlin - 1) + Altura * (vlin - 1)
                        DesvioX = 2 * (VCol - 1) + Largura * (VCol - 1)

                        .Location = New Point(DesvioX, PosY)
                        .Size = New Size(Largura, Altura)
                        .Text = "BT_" & VCol.ToString & "/" & vlin.ToString
                        ' Buttons start hidden, and MostraPaginaItens shows only those that hold a
                        ' product. They are added row by row, so a button's index in
                        ' DonoProduto.Controls is (vlin - 1) * ProdutoCol + (VCol - 1); both
                        ' MostraPaginaItens and Produto_Click rely on this order.
                        .Visible = False
                        .Font = New Font("Arial", AppInfo.LetraSizeProd, FontStyle.Regular)
                    End With

                    Me.DonoProduto.Controls.Add(Bt)
                    ' A single handler serves every button; it tells them apart through the
                    ' sender's index.
                    AddHandler Bt.Click, AddressOf Produto_Click
                Next
            Next
        End With

        'Escolher a Mesa e Verificar a Ultima Pagina Mostrada;

        EnableEventChange = True

        With Me.Lista_Produto
            Dim grupos As Integer
            .Items.Clear()

            ' Groups are numbered from 1 while the list index starts at 0.
            If AppProdutos.GruposNumero > 0 Then
                For grupos = 1 To AppProdutos.GruposNumero
                    .Items.Add(AppProdutos.GetGrupo(grupos).Nome)
                Next

                ' Reopens the last page shown. Otherwise, setting index 0 raises
                ' SelectedIndexChanged (events are enabled just above), which shows the first
                ' group's page.
                If AppProdutos.PaginaActual > 0 Then
                    MostraPaginaItens(AppProdutos.PaginaActual)
                Else
                    .SelectedIndex = 0
                End If
            Else
                .Text = "SEM PRODUTOS"
                .Enabled = False
                Me.Pag_Ant.Enabled = False
                Me.Pag_Seg.Enabled = False
            End If
        End With

        m_ExitCode = ProdutosSaidaForm.Conta
    End Sub

    ''' <summary>
    ''' DonoProduto must hold at least MaximoProdutosPagina buttons, or Controls(VBotao) fails.
    ''' </summary>
    Private Sub MostraPaginaItens(ByVal Pagina As Integer)
        Dim VBt As System.Windows.Forms.Button, prdindex As Integer
        Dim VBotao As Integer
        Dim copyitm As ControloItens
        Dim bret As Boolean
        ' A page's products are read as consecutive indices starting at PrimeiroItem, one per
        ' button.
        prdindex = AppProdutos(Pagina).PrimeiroItem
        For VBotao = 0 To AppProdutos.MaximoProdutosPagina - 1
            VBt = DonoProduto.Controls(VBotao)
            bret = True
            ' A button stays hidden once the index runs past the last product or reaches a product
            ' that belongs to another page.
            If prdindex > AppProdutos.ProdutosNumero Then
                bret = False
            Else
                'Posso ter Mais Do que Um Produto A Mesma Posicao..
                If AppProdutos.GetProduto(prdindex).Pagina <> Pagina Then
                    bret = False
                End If
            End If

            If bret Then
                VBt.Visible = True
                copyitm.IndiceItem = prdindex
                copyitm.IndiceBotao = VBotao
                If prdindex = AppProdutos.ProdutoActual Then
                    ' The current product is marked on its button, so "Cafe" is shown as ">Cafe<".
                    VBt.Text = ">" & AppProdutos.GetProduto(prdindex).NomeBotao & "<"
                Else
                    VBt.Text = AppProdutos.GetProduto(prdindex).NomeBotao
                End If
            Else
                VBt.Visible = False
                copyitm.IndiceItem = 0
                copyitm.IndiceBotao = 0
            End If
            ' copyitm is reused on every pass, but both of its fields are assigned each time, so
            ' no slot keeps stale values.
            AppProdutos.PosicaoItem(VBotao) = copyitm
            prdindex = prdindex + 1
        Next

        With AppProdutos
            .PaginaActual = Pagina
            ' Hiding the arrows at either end keeps Pag_Ant_Click and Pag_Seg_Click from asking
            ' for a page below 1 or above PaginasNumero.
            Me.Pag_Ant.Visible = (Pagina > 1)
            Me.Pag_Seg.Visible = (Pagina < .PaginasNumero)

            ' Events are switched off so that moving the list to this page's group does not call
            ' MostraPaginaItens again through ListaSelectedIndexChanged.
            EnableEventChange = False
            Me.Lista_Produto.SelectedIndex = AppProdutos(Pagina).IndiceGrupo - 1
            EnableEventChange = True
        End With

    End Sub

    ''' <summary>
    ''' When False, ListaSelectedIndexChanged ignores changes made by code.
    ''' </summary>
    Private EnableEventChange As Boolean

    Private Sub ListaSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lista_Produto.SelectedIndexChanged
        If EnableEventChange = False Then Exit Sub
        Dim Pagina As Integer
        ' The list index starts at 0 and groups at 1, hence the + 1; the page shown is the one
        ' stored on the chosen group.
        Pagina = Me.AppProdutos.GetGrupo(Me.Lista_Produto.SelectedIndex + 1).Pagina
        Call MostraPaginaItens(Pagina)
    End Sub

    Private Sub Pag_Seg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Pag_Seg.Click
        MostraPaginaItens(AppProdutos.PaginaActual + 1)
    End Sub

    Private Sub Pag_Ant_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Pag_Ant.Click
        MostraPaginaItens(AppProdutos.PaginaActual - 1)
    End Sub

    Private Sub Botao_Conta_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Botao_Conta.Click
        'Desactiva Estado Activo do Form
        bLoad = False
        ' Closing with Conta lets the caller see that the user went back to the account.
        m_ExitCode = ProdutosSaidaForm.Conta
        Me.Close()
    End Sub

    Private Sub Produto_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim PosItem As Integer, ItemArr As ControloItens
        Dim valor As String
        Dim Qt As Decimal
        Dim MesaSeleccionada As ListaMesas, TipoDePreco As TiposPrecosToqueSeguro
        Dim ProdutoSeleccionado As ListaProdutos, PvpProduto As Decimal
        Dim mMovimentoParaConta As LinhasConta
        Dim CaixaValor As String
        Dim ValorForm As frmValor

        'Descobre o Item Escolhido
        PosItem = DonoProduto.Controls.IndexOf(sender)
        ' The button's index in the panel is the same slot that MostraPaginaItens filled in
        ' PosicaoItem.
        ItemArr = AppProdutos.PosicaoItem(PosItem)

        ' The > < marker follows the new current product only the next time MostraPaginaItens
        ' runs.
        AppProdutos.ProdutoActual = ItemArr.IndiceItem
        ProdutoSeleccionado = AppProdutos.GetProduto(AppProdutos.ProdutoActual)

        CaixaValor = ProdutoSeleccionado.NomeBotao
        ValorForm = New frmValor(CaixaValor, ContentAlignment.TopRight, False, ProdutoSeleccionado.ListaOpcoes)
        'Inicia o Ecra de Colocar valor
        With ValorForm
            'Passagem de Parametros
            .Pai = Me
            'de Forma a Ir a essa Memoria Ler o Preco do Produto a Colocar.
            MesaSeleccionada = AppMesas.GetMesa(AppMesas.MesaActual)
            TipoDePreco = MesaSeleccionada.Preco
            ProdutoSeleccionado = AppProdutos.GetProduto(AppProdutos.ProdutoActual)
            ' The price depends on both the table's price type and the application's PrecoTipo.
            PvpProduto = ProdutoSeleccionado.PrecoProduto(TipoDePreco, AppInfo.PrecoTipo)
            .Pvp = PvpProduto
            .ShowDialog()
            If .Ok = True Then
                valor = .TextoExtra
                ' Quantity is 1 when the text is empty or evaluates to 0, so "" and "0" both give
                ' 1 and "2" gives 2; any other text is converted by ConverteNumeroSQL and then
                ' CDec.
                If .StrValor.Length = 0 Then Qt = 1 Else Qt = CDec(Cyraren.RotinasBase.GlobaisGerais.ConverteNumeroSQL(.StrValor))
                If Qt = 0 Then Qt = 1
                mMovimentoParaConta.Qt = Qt
                mMovimentoParaConta.Pvp = PvpProduto
                mMovimentoParaConta.Produto = ProdutoSeleccionado.Codigo
                mMovimentoParaConta.Observacoes = valor
                ' The designation joins the product name and the extra text with no separator
                ' between them.
                mMovimentoParaConta.Designacao = ProdutoSeleccionado.NomeBotao & valor
                mMovimentoParaConta.Local1 = ProdutoSeleccionado.Local_1
                mMovimentoParaConta.Local2 = ProdutoSeleccionado.Local_2

                ' A line is added only when the dialog returns Ok; a cancel adds nothing.
                Conta.Add(mMovimentoParaConta)
            End If
        End With
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        ValorForm.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the same guard as Load, so whichever of the two events fires first runs the setup.
    ''' </summary>
    Private Sub frmProduto_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If Activo = False Then Exit Sub

        If bLoad = False Then
            bLoad = True

            Me.BackColor = Me.Pan_Mesas.BackColor
            Call ConfigInicial()

        End If

    End Sub
#End Region

End Class
