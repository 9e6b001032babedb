Partial Class frmListaCfg
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents Botao_Sel As System.Windows.Forms.Button
    Friend WithEvents Botao_sair As System.Windows.Forms.Button
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents ListaCfgs As System.Windows.Forms.ListBox
    Friend WithEvents Vbar As System.Windows.Forms.VScrollBar

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Botao_Sel = New System.Windows.Forms.Button
        Me.Botao_sair = New System.Windows.Forms.Button
        Me.ListaCfgs = New System.Windows.Forms.ListBox
        Me.Vbar = New System.Windows.Forms.VScrollBar
        '
        'Botao_Sel
        '
        Me.Botao_Sel.Location = New System.Drawing.Point(4, 240)
        Me.Botao_Sel.Size = New System.Drawing.Size(162, 34)
        Me.Botao_Sel.Text = "Seleccionar"
        '
        'Botao_sair
        '
        Me.Botao_sair.Location = New System.Drawing.Point(172, 240)
        Me.Botao_sair.Size = New System.Drawing.Size(64, 34)
        Me.Botao_sair.Text = "Sair"
        '
        'ListaCfgs
        '
        Me.ListaCfgs.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold)
        Me.ListaCfgs.Location = New System.Drawing.Point(6, 12)
        Me.ListaCfgs.Size = New System.Drawing.Size(230, 218)
        '
        'Vbar
        '
        Me.Vbar.Location = New System.Drawing.Point(170, 30)
        Me.Vbar.Maximum = 91
        Me.Vbar.Size = New System.Drawing.Size(60, 192)
        '
        'frmListaCfg
        '
        Me.BackColor = System.Drawing.Color.Brown
        Me.ClientSize = New System.Drawing.Size(242, 280)
        Me.Controls.Add(Me.Vbar)
        Me.Controls.Add(Me.ListaCfgs)
        Me.Controls.Add(Me.Botao_Sel)
        Me.Controls.Add(Me.Botao_sair)
        Me.Text = "CONFIGURAÇÕES"

    End Sub

#End Region

End Class
