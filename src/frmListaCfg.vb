''' <summary>
''' Shows the configuration lines of a ClsCfg in a list box, with a separate scrollbar kept in step
''' with the list, and records the user's choice. Choosing sets Ok, stores the selected index here
''' and in the ClsCfg, and for any index above zero points the ClsCfg at that station's three files
''' before closing. Leaving sets Ok to False. The caller reads Ok and LinhaSel after the form
''' closes.
''' </summary>
Public Class frmListaCfg

    'propriedades da classe----------------------------------------------------
    Private m_Lista As ClsCfg
    ''' <summary>
    ''' Starts False, so closing the form any other way reports no selection.
    ''' </summary>
    Private m_ok As Boolean
    Private m_LinhaSel As Integer


    'construtores-----------------------------------------------------------------
    Public Sub New(ByVal oLista As ClsCfg)
        MyBase.New()
        'Este formulário é compatível com o Windows Form Designer
        'Esta chamada é exigida por Windows Form Designer.
        InitializeComponent()

        m_Lista = oLista

    End Sub

    'Propriedades----------------------------------------------------------------

    Public ReadOnly Property Lista() As ClsCfg
        Get
            Return m_Lista
        End Get

    End Property

    Public Property Ok() As Boolean
        Get
            Return m_ok

        End Get
        Set(ByVal Valor As Boolean)
            m_ok = Valor
        End Set
    End Property

    Public Property LinhaSel() As Integer
        Get
            Return m_LinhaSel

        End Get
        Set(ByVal Valor As Integer)
            m_LinhaSel = Valor
        End Set
    End Property


    Private Sub frmListaCfg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim i As Integer


        If Lista.NumeroLinhas > 0 Then
            With ListaCfgs
                .Items.Clear()
                ' The ClsCfg lines are numbered from 1, so list index k shows line k+1.
                For i = 1 To Lista.NumeroLinhas
                    .Items.Add(Lista.TextoConfiguracao(i))

                Next i
            End With


            With Vbar
                .Minimum = 0
                ' A maximum of Count-1 makes the scrollbar value equal a list index; four lines
                ' give values 0 to 3.
                .Maximum = ListaCfgs.Items.Count - 1
                .LargeChange = 1
                .SmallChange = 1
                .Height = ListaCfgs.Height
                .Top = ListaCfgs.Top
                .Left = ListaCfgs.Left + ListaCfgs.Width - .Width + 2
            End With

            ListaCfgs.SelectedIndex = 0

        Else
            ' With no lines, only the exit button remains, so Ok can only end False.
            ListaCfgs.Visible = False
            Vbar.Visible = False
            Botao_Sel.Visible = False

        End If

    End Sub

    Private Sub Botao_Sel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Botao_Sel.Click
        Ok = True
        LinhaSel = ListaCfgs.SelectedIndex
        ' The station's files: station 0 has no suffix, station n has n as "01", "02"...
        Lista.LinhaSel = LinhaSel
        ' Index 7 gives CFGPOSTO07.txt, CFGME07.txt and CFGTX07.txt; index 0 leaves the ClsCfg
        ' file names unchanged.
        If LinhaSel > 0 Then
            Lista.FileConfigurar = "CFGPOSTO" & LinhaSel.ToString("00") & ".txt"
            Lista.FileMesas = "CFGME" & LinhaSel.ToString("00") & ".txt"
            Lista.FileProdutos = "CFGTX" & LinhaSel.ToString("00") & ".txt"
        End If

        Close()
    End Sub

    Private Sub Botao_sair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Botao_sair.Click
        Ok = False

        Close()
    End Sub

    Private Sub Vbar_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Vbar.ValueChanged
        ' This handler and the list's handler copy each value to the other, so scrolling and
        ' selecting stay in step.
        ListaCfgs.SelectedIndex = Vbar.Value

    End Sub

    Private Sub ListaCfgs_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListaCfgs.SelectedIndexChanged
        Vbar.Value = ListaCfgs.SelectedIndex

    End Sub
End Class
