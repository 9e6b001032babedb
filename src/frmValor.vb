''' <summary>
''' Numeric keypad dialog that collects a typed value, optionally masked, and optionally a choice
''' from a semicolon-separated option list. A caller builds it with one of the constructors, sets
''' Pai (and Pvp when a price is shown), shows it, then reads Ok, StrValor and TextoExtra after it
''' closes. On Load the form centres itself using the parent's size, clears the typed text, and
''' either fills Lista_Op from the option string or shrinks itself to hide the list. Each key
''' handler passes an index to Tecla_Click, which edits m_Visor and redraws Visor, while the OK and
''' exit buttons set m_Ok before closing.
''' </summary>
Public Class frmValor

    ''' <summary>
    ''' The default constructor leaves the title, the option string and TextoExtra as Nothing, and
    ''' m_VerLista stays False, so Load never reads the option string.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Sub New(ByVal oTitulo As String, ByVal oTipo As System.Drawing.ContentAlignment)

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.Titulo = oTitulo
        ' The alignment applies only to the Visor display; the title reaches lblTitulo and the
        ' caption only when Load runs.
        Me.Visor.TextAlign = oTipo
        Me.Pwd = False
        m_VerLista = False
        m_TextoExtra = ""
        m_ListaOpcoes = ""
    End Sub

    Public Sub New(ByVal oTitulo As String, ByVal oTipo As System.Drawing.ContentAlignment, ByVal oPwd As Boolean)

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.Titulo = oTitulo
        Me.Visor.TextAlign = oTipo
        Me.Pwd = oPwd
        m_Visor = ""
        m_VerLista = False
        m_TextoExtra = ""
        m_ListaOpcoes = ""
    End Sub

    Public Sub New(ByVal oTitulo As String, ByVal oTipo As System.Drawing.ContentAlignment, ByVal oPwd As Boolean, ByVal Lista As String)

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.Titulo = oTitulo
        Me.Visor.TextAlign = oTipo
        Me.Pwd = oPwd
        m_Visor = ""
        ' The list is shown only for a non-empty option string; an empty one behaves like the
        ' three-argument constructor.
        m_VerLista = (Lista.Length > 0)
        m_TextoExtra = ""
        m_ListaOpcoes = Lista
    End Sub

    Private m_pai As System.Windows.Forms.Form
    Private m_Titulo As String

    Private m_Pwd As Boolean
    ''' <summary>
    ''' Holds the raw typed text, made of digits and at most one dot; Visor may show a masked copy,
    ''' but StrValor returns this text.
    ''' </summary>
    Private m_Visor As String
    ''' <summary>
    ''' Stays False unless OK is pressed, so closing the window any other way reads as cancelled.
    ''' </summary>
    Private m_Ok As Boolean
    Private m_Preco As Decimal
    Private m_VerLista As Boolean
    Private m_TextoExtra As String
    Private m_ListaOpcoes As String
    ''' <summary>
    ''' Holds the option texts in list order, so Lista_Op.SelectedIndex indexes straight into this
    ''' array.
    ''' </summary>
    Private m_Lista As String()

    Public ReadOnly Property TextoExtra() As String
        Get
            Return m_TextoExtra
        End Get
    End Property

    Public ReadOnly Property Ok() As Boolean
        Get
            Return m_Ok
        End Get
    End Property

    Public Property Pwd() As Boolean
        Get
            Return m_Pwd
        End Get
        Set(ByVal Value As Boolean)
            m_Pwd = Value
        End Set
    End Property

    Public ReadOnly Property StrValor() As String
        Get
            Return m_Visor
        End Get
    End Property

    Public Property Titulo() As String
        Get
            Return Me.m_Titulo
        End Get
        Set(ByVal Value As String)
            Me.m_Titulo = Value
        End Set
    End Property

    Public Property Pvp() As Decimal
        Get
            Return m_Preco
        End Get
        Set(ByVal Value As Decimal)
            m_Preco = Value
        End Set
    End Property

    Public Property Pai() As System.Windows.Forms.Form
        Get
            Return Me.m_pai
        End Get
        Set(ByVal Value As System.Windows.Forms.Form)
            Me.m_pai = Value
        End Set
    End Property

    Private Sub FrmValor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.lblTitulo.Text = Me.Titulo
        Me.Text = Me.Titulo

        Try
            ' Centres the form using the parent's size, not its screen position, with integer
            ' division: a parent 800 wide and a form 300 wide give Left 250. If Pai was never set,
            ' the exception text replaces the title instead of stopping Load.
            Me.Left = (Me.Pai.Width - Me.Width) \ 2
        Catch ex As Exception
            lblTitulo.Text = ex.Message
        End Try

        Try
            Me.Top = (Me.Pai.Height - Me.Height) \ 2
        Catch ex As Exception
            lblTitulo.Text = ex.Message
        End Try

        ' In password mode the separator key and the price panels are hidden, leaving only the
        ' digit and clear keys.
        Tecla_P.Visible = Not Me.Pwd
        Panel_PVP.Visible = Not Me.Pwd
        Pn_Sp.Visible = Not Me.Pwd
        Try
            ' The price uses the current culture's number format, so a Pvp of 2.5 shows as "2.5 €
            ' x " or "2,5 € x ".
            LblPreco.Text = Me.Pvp.ToString() + " € x "
        Catch ex As Exception
            LblPreco.Text = ""
            MsgBox(ex.Message)
        End Try
        Visor.Text = ""
        m_Visor = ""

        PanelBt.BackColor = Me.BackColor

        Lista_Op.Visible = m_VerLista


        ' Without a list, the button panel moves into the list's place and the form loses the
        ' list's height.
        If Not m_VerLista Then
            PanelBt.Top = Lista_Op.Top
            Me.Height -= Lista_Op.Height
        Else
            With Lista_Op
                .Items.Clear()
                If m_ListaOpcoes.Length > 0 Then
                    Dim c As Integer
                    Dim opc As String = ""
                    Dim n As Integer = -1
                    ' Splits on ";" and keeps empty pieces, so "A;B;" yields "A", "B" and a final
                    ' "". Each pass cuts the taken piece off m_ListaOpcoes, so afterwards it holds
                    ' only the last piece.
                    Do
                        c = GetPosChar(";", m_ListaOpcoes)
                        If c < 0 Then
                            opc = m_ListaOpcoes
                        Else
                            opc = m_ListaOpcoes.Substring(0, c)
                            m_ListaOpcoes = m_ListaOpcoes.Substring(c + 1)
                        End If
                        n += 1
                        ' Grows the array by one slot per option and keeps earlier entries, so
                        ' m_Lista and the list items stay aligned by index.
                        ReDim Preserve m_Lista(n)
                        m_Lista(n) = opc
                        Lista_Op.Items.Add(opc)
                    Loop While c >= 0
                    Lista_Op.SelectedIndex = 0
                Else
                    ' An empty option string still gets one blank entry, so both the items and
                    ' m_Lista hold index 0.
                    .Items.Add(" ")
                    ReDim Preserve m_Lista(0)
                    m_Lista(0) = " "
                    Lista_Op.SelectedIndex = 0
                End If
            End With
        End If


        ' m_Ok is reset last, so a form shown again reads as cancelled until OK is pressed again.
        m_Ok = False

    End Sub

    ''' <summary>
    ''' Returns the index of the first single character of palavra that equals ch, or -1 if there is
    ''' none; a ch of any other length never matches. For example, "a;b" with ";" gives 1.
    ''' </summary>
    Private Function GetPosChar(ByVal ch As String, ByVal palavra As String) As Integer

        Dim retorno As Integer = -1
        For n As Integer = 0 To palavra.Length - 1
            If palavra.Substring(n, 1) = ch Then
                retorno = n
                Exit For
            End If
        Next
        GetPosChar = retorno
    End Function

    ''' <summary>
    ''' Repeats Load's list layout but uses IndexOf instead of GetPosChar. It splits m_ListaOpcoes
    ''' as any earlier split left it, and its no-list branch shrinks the form again each time it
    ''' runs.
    ''' </summary>
    Private Sub guarda()

        If Not m_VerLista Then
            PanelBt.Top = Lista_Op.Top
            Me.Height -= Lista_Op.Height
        Else
            With Lista_Op
                .Items.Clear()
                If m_ListaOpcoes.Length > 0 Then
                    Dim c As Integer
                    Dim opc As String = ""
                    Dim n As Integer = -1
                    Do
                        c = m_ListaOpcoes.IndexOf(";")
                        If c < 0 Then
                            opc = m_ListaOpcoes
                        Else
                            opc = m_ListaOpcoes.Substring(0, c)
                            m_ListaOpcoes = m_ListaOpcoes.Substring(c + 1)
                        End If
                        n += 1
                        ReDim Preserve m_Lista(n)
                        m_Lista(n) = opc
                        Lista_Op.Items.Add(opc)
                    Loop While c >= 0
                    Lista_Op.SelectedIndex = 0
                Else
                    .Items.Add(" ")
                    ReDim Preserve m_Lista(0)
                    m_Lista(0) = " "
                    Lista_Op.SelectedIndex = 0
                End If
            End With
        End If

    End Sub

    Private Sub Tecla_7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_7.Click
        Tecla_Click(7)
    End Sub

    Private Sub Tecla_8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_8.Click
        Tecla_Click(8)
    End Sub

    Private Sub Tecla_9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_9.Click
        Tecla_Click(9)
    End Sub

    Private Sub Tecla_4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_4.Click
        Tecla_Click(4)
    End Sub

    Private Sub Tecla_5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_5.Click
        Tecla_Click(5)
    End Sub

    Private Sub Tecla_6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_6.Click
        Tecla_Click(6)
    End Sub

    Private Sub Tecla_1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_1.Click
        Tecla_Click(1)
    End Sub

    Private Sub Tecla_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_2.Click
        Tecla_Click(2)
    End Sub

    Private Sub Tecla_3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_3.Click
        Tecla_Click(3)
    End Sub

    Private Sub Tecla_0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_0.Click
        Tecla_Click(0)
    End Sub

    Private Sub Tecla_P_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_P.Click
        Tecla_Click(10)
    End Sub

    Private Sub Tecla_CL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tecla_CL.Click
        Tecla_Click(11)
    End Sub

    ''' <summary>
    ''' Indices 1 to 9 append that digit, 0 appends a zero, 11 clears the text, and 10 or any other
    ''' value takes the separator branch.
    ''' </summary>
    Private Sub Tecla_Click(ByVal Indice As Integer)
        If Indice > 0 And Indice < 10 Then
            m_Visor = Me.m_Visor + Indice.ToString()
        ElseIf Indice = 0 Then
            ' Outside password mode a leading zero is dropped, so the keys 0, 0, 5 give "5". After
            ' a dot, zeros are kept, so 0, ",", 0, 5 gives ".05".
            If Pwd Then
                m_Visor = Me.m_Visor + Indice.ToString()
            ElseIf m_Visor.Length > 0 Then
                m_Visor = Me.m_Visor + Indice.ToString()
            End If
        ElseIf Indice = 11 Then 'borrar
            m_Visor = ""
        Else
            ' The key is labelled "," but a "." is appended, so StrValor always carries a dot as
            ' separator, once.
            If Not m_Visor.Contains(".") Then m_Visor = Me.m_Visor + "."
        End If
        If Pwd Then
            ' Shows one star per typed character, capped at 20 stars for longer input.
            Me.Visor.Text = Mid("********************", 1, m_Visor.Length)
        Else
            Me.Visor.Text = m_Visor
        End If
    End Sub

    Private Sub Botao_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Botao_OK.Click
        m_Ok = True
        If m_VerLista Then
            Try
                ' Copies the option text at the selected index; an index outside m_Lista, such as
                ' -1 when nothing is selected, yields "?".
                m_TextoExtra = m_Lista(Lista_Op.SelectedIndex)
            Catch ex As Exception
                m_TextoExtra = "?"
            End Try
        End If
        Me.Close()
    End Sub

    Private Sub Botao_Sair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Botao_Sair.Click
        ' Cancelling leaves StrValor holding whatever was typed, so only Ok tells the caller to
        ' ignore it.
        m_Ok = False
        Me.Close()
    End Sub

    Private Sub lblTitulo_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTitulo.ParentChanged

    End Sub

End Class
