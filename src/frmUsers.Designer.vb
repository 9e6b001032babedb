<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUsers
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents Botao_sair As System.Windows.Forms.Button
    Friend WithEvents VBar As System.Windows.Forms.VScrollBar
    Friend WithEvents Botao_Sel As System.Windows.Forms.Button
    Friend WithEvents ListaUsers As System.Windows.Forms.ListBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Botao_sair = New System.Windows.Forms.Button
        Me.ListaUsers = New System.Windows.Forms.ListBox
        Me.VBar = New System.Windows.Forms.VScrollBar
        Me.Botao_Sel = New System.Windows.Forms.Button
        '
        'Botao_sair
        '
        Me.Botao_sair.Location = New System.Drawing.Point(174, 252)
        Me.Botao_sair.Size = New System.Drawing.Size(64, 34)
        Me.Botao_sair.Text = "Sair"
        '
        'ListaUsers
        '
        Me.ListaUsers.Font = New System.Drawing.Font("Microsoft Sans Serif", 21.75!, System.Drawing.FontStyle.Bold)
        Me.ListaUsers.Location = New System.Drawing.Point(8, 18)
        Me.ListaUsers.Size = New System.Drawing.Size(224, 233)
        '
        'VBar
        '
        Me.VBar.Location = New System.Drawing.Point(170, 28)
        Me.VBar.Maximum = 91
        Me.VBar.Size = New System.Drawing.Size(52, 204)
        '
        'Botao_Sel
        '
        Me.Botao_Sel.Location = New System.Drawing.Point(6, 252)
        Me.Botao_Sel.Size = New System.Drawing.Size(162, 34)
        Me.Botao_Sel.Text = "Seleccionar"
        '
        'frmUsers
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.BackColor = System.Drawing.Color.LightSkyBlue
        Me.ClientSize = New System.Drawing.Size(240, 290)
        Me.ControlBox = False
        Me.Controls.Add(Me.Botao_Sel)
        Me.Controls.Add(Me.VBar)
        Me.Controls.Add(Me.ListaUsers)
        Me.Controls.Add(Me.Botao_sair)
        Me.Text = "ESCOLHER UTILIZADOR"

    End Sub
End Class
