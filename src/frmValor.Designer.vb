Partial Class frmValor
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents lblTitulo As System.Windows.Forms.Label
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents Panel_PVP As System.Windows.Forms.Panel
    Friend WithEvents LblPreco As System.Windows.Forms.Label
    Friend WithEvents Pn_Sp As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Visor As System.Windows.Forms.Label
    Friend WithEvents Tecla_CL As System.Windows.Forms.Button
    Friend WithEvents Tecla_P As System.Windows.Forms.Button
    Friend WithEvents Tecla_0 As System.Windows.Forms.Button
    Friend WithEvents Tecla_3 As System.Windows.Forms.Button
    Friend WithEvents Tecla_2 As System.Windows.Forms.Button
    Friend WithEvents Tecla_1 As System.Windows.Forms.Button
    Friend WithEvents Tecla_6 As System.Windows.Forms.Button
    Friend WithEvents Tecla_5 As System.Windows.Forms.Button
    Friend WithEvents Tecla_4 As System.Windows.Forms.Button
    Friend WithEvents Tecla_9 As System.Windows.Forms.Button
    Friend WithEvents Tecla_8 As System.Windows.Forms.Button
    Friend WithEvents Botao_OK As System.Windows.Forms.Button
    Friend WithEvents Botao_Sair As System.Windows.Forms.Button
    Friend WithEvents Tecla_7 As System.Windows.Forms.Button
    Friend WithEvents Lista_Op As System.Windows.Forms.ComboBox
    Friend WithEvents PanelBt As System.Windows.Forms.Panel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblTitulo = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel()
        Me.Panel_PVP = New System.Windows.Forms.Panel()
        Me.LblPreco = New System.Windows.Forms.Label()
        Me.Pn_Sp = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Visor = New System.Windows.Forms.Label()
        Me.PanelBt = New System.Windows.Forms.Panel()
        Me.Tecla_CL = New System.Windows.Forms.Button()
        Me.Tecla_P = New System.Windows.Forms.Button()
        Me.Tecla_0 = New System.Windows.Forms.Button()
        Me.Tecla_3 = New System.Windows.Forms.Button()
        Me.Tecla_2 = New System.Windows.Forms.Button()
        Me.Tecla_1 = New System.Windows.Forms.Button()
        Me.Tecla_6 = New System.Windows.Forms.Button()
        Me.Tecla_5 = New System.Windows.Forms.Button()
        Me.Tecla_4 = New System.Windows.Forms.Button()
        Me.Tecla_9 = New System.Windows.Forms.Button()
        Me.Tecla_8 = New System.Windows.Forms.Button()
        Me.Botao_OK = New System.Windows.Forms.Button()
        Me.Botao_Sair = New System.Windows.Forms.Button()
        Me.Tecla_7 = New System.Windows.Forms.Button()
        Me.Lista_Op = New System.Windows.Forms.ComboBox()
        Me.lblTitulo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblTitulo.Location = New System.Drawing.Point(2, 4)
        Me.lblTitulo.Size = New System.Drawing.Size(184, 20)
        Me.lblTitulo.Text = "Label1"
        Me.lblTitulo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.TextBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold)
        Me.TextBox1.Location = New System.Drawing.Point(6, 32)
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(176, 31)
        Me.TextBox1.Text = ""
        Me.Panel_PVP.BackColor = System.Drawing.Color.MistyRose
        Me.Panel_PVP.Controls.Add(Me.LblPreco)
        Me.Panel_PVP.Location = New System.Drawing.Point(11, 37)
        Me.Panel_PVP.Size = New System.Drawing.Size(85, 22)
        Me.LblPreco.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.LblPreco.Size = New System.Drawing.Size(82, 22)
        Me.LblPreco.Text = "23.34 € x"
        Me.LblPreco.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.Pn_Sp.BackColor = System.Drawing.SystemColors.Control
        Me.Pn_Sp.Location = New System.Drawing.Point(92, 33)
        Me.Pn_Sp.Size = New System.Drawing.Size(8, 30)
        Me.Panel2.BackColor = System.Drawing.SystemColors.Window
        Me.Panel2.Controls.Add(Me.Visor)
        Me.Panel2.Location = New System.Drawing.Point(11, 37)
        Me.Panel2.Size = New System.Drawing.Size(166, 22)
        Me.Visor.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Visor.Size = New System.Drawing.Size(166, 22)
        Me.Visor.Text = "Label2"
        Me.Visor.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.PanelBt.Controls.Add(Me.Tecla_CL)
        Me.PanelBt.Controls.Add(Me.Tecla_P)
        Me.PanelBt.Controls.Add(Me.Tecla_0)
        Me.PanelBt.Controls.Add(Me.Tecla_3)
        Me.PanelBt.Controls.Add(Me.Tecla_2)
        Me.PanelBt.Controls.Add(Me.Tecla_1)
        Me.PanelBt.Controls.Add(Me.Tecla_6)
        Me.PanelBt.Controls.Add(Me.Tecla_5)
        Me.PanelBt.Controls.Add(Me.Tecla_4)
        Me.PanelBt.Controls.Add(Me.Tecla_9)
        Me.PanelBt.Controls.Add(Me.Tecla_8)
        Me.PanelBt.Controls.Add(Me.Botao_OK)
        Me.PanelBt.Controls.Add(Me.Botao_Sair)
        Me.PanelBt.Controls.Add(Me.Tecla_7)
        Me.PanelBt.Location = New System.Drawing.Point(6, 95)
        Me.PanelBt.Size = New System.Drawing.Size(178, 176)
        Me.Tecla_CL.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_CL.Location = New System.Drawing.Point(85, 131)
        Me.Tecla_CL.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_CL.Text = "L"
        Me.Tecla_P.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_P.Location = New System.Drawing.Point(43, 131)
        Me.Tecla_P.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_P.Text = ","
        Me.Tecla_0.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_0.Location = New System.Drawing.Point(1, 131)
        Me.Tecla_0.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_0.Text = "0"
        Me.Tecla_3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_3.Location = New System.Drawing.Point(85, 88)
        Me.Tecla_3.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_3.Text = "3"
        Me.Tecla_2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_2.Location = New System.Drawing.Point(43, 88)
        Me.Tecla_2.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_2.Text = "2"
        Me.Tecla_1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_1.Location = New System.Drawing.Point(1, 88)
        Me.Tecla_1.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_1.Text = "1"
        Me.Tecla_6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_6.Location = New System.Drawing.Point(85, 45)
        Me.Tecla_6.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_6.Text = "6"
        Me.Tecla_5.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_5.Location = New System.Drawing.Point(43, 45)
        Me.Tecla_5.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_5.Text = "5"
        Me.Tecla_4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_4.Location = New System.Drawing.Point(1, 45)
        Me.Tecla_4.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_4.Text = "4"
        Me.Tecla_9.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_9.Location = New System.Drawing.Point(85, 2)
        Me.Tecla_9.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_9.Text = "9"
        Me.Tecla_8.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_8.Location = New System.Drawing.Point(43, 2)
        Me.Tecla_8.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_8.Text = "8"
        Me.Botao_OK.Location = New System.Drawing.Point(128, 2)
        Me.Botao_OK.Size = New System.Drawing.Size(50, 82)
        Me.Botao_OK.Text = "OK"
        Me.Botao_Sair.Location = New System.Drawing.Point(128, 88)
        Me.Botao_Sair.Size = New System.Drawing.Size(50, 83)
        Me.Botao_Sair.Text = "Sair"
        Me.Tecla_7.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Tecla_7.Location = New System.Drawing.Point(1, 2)
        Me.Tecla_7.Size = New System.Drawing.Size(40, 40)
        Me.Tecla_7.Text = "7"
        Me.Lista_Op.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold)
        Me.Lista_Op.Location = New System.Drawing.Point(6, 64)
        Me.Lista_Op.Size = New System.Drawing.Size(176, 32)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.BackColor = System.Drawing.Color.Salmon
        Me.ClientSize = New System.Drawing.Size(190, 272)
        Me.Controls.Add(Me.Lista_Op)
        Me.Controls.Add(Me.PanelBt)
        Me.Controls.Add(Me.Panel_PVP)
        Me.Controls.Add(Me.Pn_Sp)
        Me.Controls.Add(Me.lblTitulo)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.TextBox1)
        Me.Text = "LogOn"

    End Sub

End Class
