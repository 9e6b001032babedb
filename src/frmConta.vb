' Shows one table's bill as two lists, with registered lines in ViewConta and pending lines in
' ViewPend. From this window the user can save the pending lines as an order, delete a pending
' line, print the bill or a ticket, or leave. The caller must set AppInfo, AppUso, AppMesas, Conta
' and BeginCode before the form loads, because ConfigInicial reads them, and reads ExitCode after
' it closes to learn where to go next. On the first Load or Activated, ConfigInicial() lays out
' the controls and starts Tm_Load. The tick runs ConfigInicial(True), which loads the current
' table's account and fills both lists, and MostraContaPendente then sets the total and enables
' the buttons. The bLoad flag, shared by these handlers and the exit paths, keeps the layout from
' running twice per showing.
#Region " Option "
Option Explicit On 
Option Strict Off
#End Region

#Region " Imports "
Imports System.IO
Imports System.Resources
Imports System.Drawing
Imports System.Convert

Imports PridaLor.ComandosPDA
#End Region

Public Class frmConta
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Estado becomes Activo, and while it is False the Load and Activated handlers return at once,
    ''' so no layout or data load happens.
    ''' </summary>
    Public Sub New(ByVal Estado As Boolean)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.Activo = Estado
        bLoad = False
        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Public Properties "

    Private bActivo As Boolean = False
    Public Property Activo() As Boolean
        Get
            Return Me.bActivo
        End Get
        Set(ByVal Value As Boolean)
            Me.bActivo = Value
        End Set
    End Property

    Private m_AppInfo As PridaLor.ComandosPDA.clsDadosApp
    Public Property AppInfo() As PridaLor.ComandosPDA.clsDadosApp
        Get
            Return Me.m_AppInfo
        End Get
        Set(ByVal Value As PridaLor.ComandosPDA.clsDadosApp)
            Me.m_AppInfo = Value
        End Set
    End Property

    Private m_AppUso As PridaLor.ComandosPDA.clsComandoPDA
    Public Property AppUso() As PridaLor.ComandosPDA.clsComandoPDA
        Get
            Return Me.m_AppUso
        End Get
        Set(ByVal Value As PridaLor.ComandosPDA.clsComandoPDA)
            Me.m_AppUso = Value
        End Set
    End Property

    Private m_BeginCode As PridaLor.ComandosPDA.OperacoesUser
    Public Property BeginCode() As PridaLor.ComandosPDA.OperacoesUser
        Get
            Return Me.m_BeginCode
        End Get
        Set(ByVal Value As PridaLor.ComandosPDA.OperacoesUser)
            Me.m_BeginCode = Value
        End Set
    End Property

    Private m_Conta As ClsConta
    Public Property Conta() As ClsConta
        Get
            Return Me.m_Conta
        End Get
        Set(ByVal Value As ClsConta)
            Me.m_Conta = Value
        End Set
    End Property


    Private m_AppMesas As ClsMesas
    Public Property AppMesas() As ClsMesas
        Get
            Return Me.m_AppMesas
        End Get
        Set(ByVal Value As ClsMesas)
            Me.m_AppMesas = Value
        End Set
    End Property

    ''' <summary>
    ''' ExitCode is set to Sair during layout, so closing the form any other way reports Sair. Only
    ''' the table and product buttons, and a successful ticket, change it to Mesas or Produtos.
    ''' </summary>
    Private M_ExitCode As PridaLor.ComandosPDA.ContaSaidaForm
    Public ReadOnly Property ExitCode() As PridaLor.ComandosPDA.ContaSaidaForm
        Get
            Return Me.M_ExitCode
        End Get
    End Property

    ''' <summary>
    ''' Set True once the layout has run for this showing. It is reset by the constructor,
    ''' VoltarMesas and Bt_Produto so that a later Load or Activated lays the form out again.
    ''' </summary>
    Private bLoad As Boolean = False

#End Region


    ''' <summary>
    ''' Load and Activated share the same guard, so whichever fires first does the layout and the
    ''' other does nothing.
    ''' </summary>
    Private Sub frmConta_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Me.Activo Then Exit Sub

        If Not bLoad Then
            bLoad = True
            ConfigInicial()
        End If
    End Sub


    ''' <summary>
    ''' Controls are stacked top to bottom, and each Top reads the Top or Height of the control
    ''' placed before it, so this order must be kept. PanConta takes ViewConta's height, PanPend
    ''' sits right below it, the delete button panel goes 2 px under PanPend, and the total panel
    ''' shares that row at the right edge.
    ''' </summary>
    Private Sub ConfigInicial()
        Me.Text = "MESA:" & Me.AppMesas.GetMesa(Me.AppMesas.MesaActual).NomeBotao

        Me.M_ExitCode = PridaLor.ComandosPDA.ContaSaidaForm.Sair
        Me.PanConta.BackColor = Me.BackColor
        Me.PanPend.BackColor = Me.BackColor

        With Me.PanConta
            .Top = 0
            .Left = 0
            .Width = Me.Width
            .Height = Me.ViewConta.Height
            .BackColor = Me.BackColor
        End With

        With Me.ViewConta
            .Top = 0
            .Left = 0
            .Width = Me.PanConta.Width
        End With

        With Me.PanPend
            .Top = Me.PanConta.Height
            .Left = 0
            .Width = Me.Width
            .Height = Me.ViewPend.Height
            .BackColor = Me.BackColor
        End With


        With Me.ViewPend
            .Top = 0
            .Left = 0
            .Width = Me.Width
        End With

        With Me.Pan_BtElim
            ' For example, if PanConta is 100 high and ViewPend is 80 high, PanPend starts at 100
            ' and Pan_BtElim at 100 + 80 + 2 = 182.
            .Top = Me.PanPend.Top + Me.PanPend.Height + 2
            .Left = 0
            .Height = Me.bt_Elim.Height
            .Width = Me.bt_Elim.Width
            .BackColor = Me.bt_Elim.BackColor
        End With

        With Me.bt_Elim
            .Left = 0
            .Top = 0
        End With

        ' The picture is inset 1 px on every side, leaving a one-pixel rim of the button's colour
        ' around it.
        With Me.PicElim
            .Left = 1
            .Top = 1
            .Width = Me.bt_Elim.Width - 2
            .Height = Me.bt_Elim.Height - 2
            .BackColor = Me.bt_Elim.BackColor
        End With

        With Me.PanTotal
            .Top = Me.Pan_BtElim.Top
            ' The total panel is flush with the right edge and the ticket button sits just left of
            ' it: with Width 240, LblTotal 80 and bt_Ticket 60, PanTotal.Left is 160 and
            ' bt_Ticket.Left is 100.
            .Left = Me.Width - Me.LblTotal.Width
            .Height = Me.LblTotal.Height
            .Width = Me.LblTotal.Width
            .BackColor = Me.ViewConta.BackColor
            With Me.bt_Ticket
                .Left = Me.PanTotal.Left - Me.bt_Ticket.Width
                .Top = Me.PanTotal.Top
                .Height = Me.PanTotal.Height
                .Visible = Me.AppInfo.BtTicket
            End With
        End With

        With Me.LblTotal
            .Left = 0
            .Top = 0
        End With

        Me.ViewConta.Font = Me.LblTotal.Font
        Me.ViewPend.Font = Me.LblTotal.Font


        Me.Bt_Imp.Visible = Me.AppInfo.BtConta
        ' When the bill button is hidden but tickets are on, the ticket button takes over Bt_Imp's
        ' position and size.
        If ((Not Me.AppInfo.BtConta) And Me.AppInfo.BtTicket) Then
            With Me.Bt_Imp
                Me.bt_Ticket.Left = .Left
                Me.bt_Ticket.Width = .Width
                Me.bt_Ticket.Height = .Height
                Me.bt_Ticket.Top = .Top
            End With
        End If


        ' Paints the finished layout before the slower data load that the timer triggers.
        Me.Refresh()

        ' When the form was opened with BeginCode Produtos, Conta is not reinitialised here and is
        ' left as it is for the data load.
        If Me.BeginCode <> OperacoesUser.Produtos Then
            Me.Conta.Inicializar()
        End If

        ' The account is loaded in the timer tick rather than here, after the form has been drawn.
        Me.Tm_Load.Enabled = True

    End Sub


    Private Sub Bt_Mesa_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bt_Mesa.Click
        VoltarMesas()
    End Sub
    ''' <summary>
    ''' Used by Bt_Mesa and by a successful ticket. Clearing JaMostrou makes the next
    ''' ConfigInicial(False) call LoadConta again, even though it is not a new load.
    ''' </summary>
    Private Sub VoltarMesas()
        Me.Conta.JaMostrou = False
        bLoad = False
        Me.M_ExitCode = PridaLor.ComandosPDA.ContaSaidaForm.Mesas
        Me.Close()
    End Sub

    ''' <summary>
    ''' Unlike VoltarMesas, JaMostrou is left unchanged here.
    ''' </summary>
    Private Sub Bt_Produto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bt_Produto.Click
        bLoad = False
        Me.M_ExitCode = PridaLor.ComandosPDA.ContaSaidaForm.Produtos
        Me.Close()
    End Sub

    ''' <summary>
    ''' Does nothing when there are no pending lines. The buttons are disabled so a second tap
    ''' cannot register the order twice, and MostraContaPendente re-enables them from the line
    ''' counts afterwards. A print failure only shows a message: the order has already been
    ''' registered, and the account is reinitialised and redrawn either way.
    ''' </summary>
    Private Sub Bt_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bt_Save.Click
        Dim objImpPedido As New clsImpPedidoDos(Me.AppInfo.ConnectionString, Me.AppMesas.Path)
        Dim bOK As Boolean
        Dim Mesa As ListaMesas

        If Me.Conta.NumeroLinhas > 0 Then
            Me.Bt_Save.Enabled = False
            Me.Bt_Imp.Enabled = False
            Me.bt_Ticket.Enabled = False
            Me.Bt_Mesa.Enabled = False
            Me.Bt_Produto.Enabled = False
            Call Me.Conta.RegistarPedido()
            With objImpPedido
                .AppUso = Me.AppUso
                .AppInfo = Me.AppInfo
                Mesa = Me.AppMesas.GetMesa(Me.AppMesas.MesaActual)
                ' With ImpServer set, the order is sent to the print server identified by
                ' CodServer; otherwise it is printed directly from here.
                If Me.AppInfo.ImpServer Then
                    bOK = .EnviarMsgPedidoGlobal(Mesa, Me.AppInfo.CodServer)
                    If Not bOK Then
                        Call MsgBox(.Message, MsgBoxStyle.OkOnly, "Impressão de Pedido")
                    End If
                Else
                    bOK = .ImprimePedidoGlobal(Mesa)
                    If Not bOK Then
                        Call MsgBox(.Message, MsgBoxStyle.OkOnly, "Impressão de Pedido")
                    End If
                End If
            End With

            Me.Conta.Inicializar()
            Me.ConfigInicial(False)
        End If
    End Sub

    ''' <summary>
    ''' The timer is switched off first, so each enable causes exactly one load.
    ''' </summary>
    Private Sub Tm_Load_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tm_Load.Tick
        Me.Tm_Load.Enabled = False
        Me.ConfigInicial(True)
    End Sub


    ''' <summary>
    ''' Calls LoadConta for the current table's code when bNew is True or Conta.JaMostrou is False,
    ''' and otherwise redraws from what Conta already holds. The timer passes True and the save
    ''' button passes False.
    ''' </summary>
    Private Function ConfigInicial(ByVal bNew As Boolean)

        Me.Bt_Mesa.Enabled = True
        Me.Bt_Produto.Enabled = True
        Me.Bt_Save.Enabled = True
        Dim n As Integer
        With Me.ViewConta
            .Enabled = True
            .HeaderStyle = ColumnHeaderStyle.Clickable
            .View = View.Details
        End With

        With Me.ViewPend
            .Enabled = True
            .HeaderStyle = ColumnHeaderStyle.Clickable
            .View = View.Details
        End With

        If bNew Or Not (Me.Conta.JaMostrou) Then
            If Me.Conta.LoadConta(Me.AppMesas.GetMesa(Me.AppMesas.MesaActual).Codigo) = False Then
                MsgBox(Me.Conta.Mensagem)
            End If
        End If

        ' Clear also removes the columns, so they are rebuilt on every redraw. Produto gets the
        ' list width minus 110: for a width of 240 that is 130, beside Qt at 40 and Preço at 55.
        ' The zero-width Indice column hides each line's 1-based number.
        With Me.ViewConta
            .Clear()
            .Columns.Add("Produto", .Width - 110, HorizontalAlignment.Left)
            .Columns.Add("Qt", 40, HorizontalAlignment.Right)
            .Columns.Add("Preço", 55, HorizontalAlignment.Right)
            .Columns.Add("Indice", 0, HorizontalAlignment.Center)
            Dim Itm As ListViewItem
            Dim Linha As PridaLor.ComandosPDA.LinhasConta
            Dim K As Decimal

            ' Conta numbers its lines from 1, not from 0.
            For n = 1 To Me.Conta.NumeroLinhasConta
                Linha = Me.Conta.GetItemConta(n)
                Itm = New ListViewItem(Linha.Designacao)
                With Itm
                    .SubItems.Add(Linha.Qt.ToString)
                    K = Linha.Total
                    ' "#0.00" always shows two decimals and at least one integer digit: 3.5
                    ' becomes "3.50" and 0.25 becomes "0.25".
                    .SubItems.Add(K.ToString("#0.00"))
                    .SubItems.Add(CStr(n))
                End With

                .Items.Add(Itm)
            Next
        End With

        Me.MostraContaPendente()
    End Function

    ''' <summary>
    ''' Fills the pending list from GetItem and NumeroLinhas, then updates the total label and every
    ''' button whose state depends on the line counts.
    ''' </summary>
    Private Sub MostraContaPendente()
        Dim n As Integer
        Dim K As Decimal

        With Me.ViewPend
            .Clear()
            .Columns.Add("Produto", .Width - 110, HorizontalAlignment.Left)
            .Columns.Add("Qt", 40, HorizontalAlignment.Right)
            .Columns.Add("Preço", 55, HorizontalAlignment.Right)
            .Columns.Add("Indice", 0, HorizontalAlignment.Center)
        End With

        Dim Itm As ListViewItem
        Dim Linha As PridaLor.ComandosPDA.LinhasConta

        With Me.ViewPend
            For n = 1 To Me.Conta.NumeroLinhas
                Linha = Me.Conta.GetItem(n)
                Itm = New ListViewItem(Linha.Designacao)
                With Itm
                    .SubItems.Add(Linha.Qt.ToString)
                    K = Linha.Total
                    .SubItems.Add(K.ToString("#0.00"))
                    .SubItems.Add(CStr(n))
                End With
                .Items.Add(Itm)
            Next
        End With

        Me.LblTotal.Text = Me.Conta.TotalConta.ToString("#0.00") & " €"
        ' Returning to the tables is only allowed when nothing is pending, and saving only when
        ' something is. The bill and ticket buttons need at least one registered line.
        Me.Bt_Mesa.Enabled = (Me.Conta.NumeroLinhas = 0)
        Me.Bt_Save.Enabled = (Me.Conta.NumeroLinhas > 0)
        Me.bt_Ticket.Enabled = (Me.Conta.NumeroLinhasConta > 0)
        Me.Bt_Imp.Enabled = (Me.Conta.NumeroLinhasConta > 0)
    End Sub

    ''' <summary>
    ''' Hiding the picture and repainting it 50 times makes the press visible before the removal
    ''' runs.
    ''' </summary>
    Private Sub PicElim_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PicElim.Click
        Me.PicElim.Visible = False
        Dim n As Integer
        Dim v As Integer
        Dim Indice As Integer

        For n = 1 To 50
            Me.PicElim.Refresh()
        Next

        Me.PicElim.Visible = True

        Indice = 0

        ' If several rows are selected, the last one wins. v + 1 turns the 0-based row into
        ' Conta's 1-based index, so selecting the third row calls Remove(3). With no selection,
        ' Indice stays 0 and nothing is removed.
        For v = 0 To Me.ViewPend.Items.Count - 1
            If Me.ViewPend.Items(v).Selected Then
                Indice = v + 1
            End If
        Next
        If Indice > 0 Then
            Me.Conta.Remove(Indice)
            Me.MostraContaPendente()
        End If
    End Sub
    Private Sub ViewPend_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewPend.SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Focusing one list clears the selection in the other, so only one list shows a selection at a
    ''' time.
    ''' </summary>
    Private Sub ViewPend_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewPend.GotFocus
        Dim n As Integer
        For n = 0 To Me.ViewConta.Items.Count - 1
            Me.ViewConta.Items(n).Selected = False
        Next
    End Sub

    Private Sub ViewConta_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewConta.GotFocus
        Dim n As Integer
        For n = 0 To Me.ViewPend.Items.Count - 1
            Me.ViewPend.Items(n).Selected = False
        Next
    End Sub




    ''' <summary>
    ''' Prints only when at least one line is registered and otherwise warns. In server mode the
    ''' connection string, table code, AppInfo.ID and CodServer are sent. Local printing uses
    ''' ModeloConta as the bill layout.
    ''' </summary>
    Private Sub Bt_Imp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bt_Imp.Click
        Dim objImpConta As New clsImpContaDos(Me.AppMesas.Path)
        Dim bOK As Boolean
        Dim Mesa As ListaMesas = Me.AppMesas.GetMesa(Me.AppMesas.MesaActual)
        If Me.Conta.NumeroLinhasConta > 0 Then

            objImpConta.AppUso = Me.AppUso


            If Me.AppInfo.ImpServer Then
                objImpConta.AppUso = Me.AppUso
                If Not objImpConta.EnviarMsgImprimirConta(Me.AppInfo.ConnectionString, Mesa.Codigo, Me.AppInfo.ID, Me.AppInfo.CodServer) Then
                    MsgBox(objImpConta.Message, MsgBoxStyle.OkOnly, "Conta da Mesa")
                End If
            Else
                bOK = objImpConta.ImprimirConta(Me.AppInfo.ConnectionString, Mesa, Me.AppInfo.ModeloConta)
                If Not bOK Then
                    MsgBox(objImpConta.Message, MsgBoxStyle.OkOnly, "Conta da Mesa")
                End If
            End If
        Else
            MsgBox("Nada está Registado", MsgBoxStyle.OkOnly, "Conta da Mesa")
        End If

    End Sub

    Private Sub PanConta_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles PanConta.GotFocus

    End Sub

    ''' <summary>
    ''' The button is disabled on tap. On a successful ticket the form closes back to the tables; on
    ''' failure it stays open with the button disabled until MostraContaPendente runs again.
    ''' </summary>
    Private Sub bt_Ticket_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_Ticket.Click
        Me.bt_Ticket.Enabled = False

        Dim Mesa As ListaMesas = Me.AppMesas.GetMesa(Me.AppMesas.MesaActual)

        If Me.Conta.NumeroLinhasConta > 0 Then
            If Me.Conta.ImprimirTicket(Me.AppInfo.ID, Me.AppUso.UserCodigo, Me.AppInfo.CodServer) Then
                Me.VoltarMesas()
            End If
        Else
            MsgBox("Nada está Registado", MsgBoxStyle.OkOnly, "Conta da Mesa")
        End If

    End Sub

    ''' <summary>
    ''' Uses the same guard as the Load handler, so the layout runs only once per showing.
    ''' </summary>
    Private Sub frmConta_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If Not Me.Activo Then Exit Sub

        If Not bLoad Then
            bLoad = True
            ConfigInicial()
        End If
    End Sub

End Class
