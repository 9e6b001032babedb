Partial Public Class frmConta

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Bt_Mesa As System.Windows.Forms.Button
    Friend WithEvents Bt_Produto As System.Windows.Forms.Button
    Friend WithEvents Tm_Load As System.Windows.Forms.Timer
    Friend WithEvents PanConta As System.Windows.Forms.Panel
    Friend WithEvents PanPend As System.Windows.Forms.Panel
    Friend WithEvents ViewConta As System.Windows.Forms.ListView
    Friend WithEvents ViewPend As System.Windows.Forms.ListView
    Friend WithEvents PanTotal As System.Windows.Forms.Panel
    Friend WithEvents LblTotal As System.Windows.Forms.Label
    Friend WithEvents Pan_BtElim As System.Windows.Forms.Panel
    Friend WithEvents PicElim As System.Windows.Forms.PictureBox
    Friend WithEvents bt_Elim As System.Windows.Forms.Button
    Friend WithEvents Bt_Save As System.Windows.Forms.Button
    Friend WithEvents Bt_Imp As System.Windows.Forms.Button
    Friend WithEvents bt_Ticket As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmConta))
        Me.Bt_Mesa = New System.Windows.Forms.Button
        Me.Bt_Produto = New System.Windows.Forms.Button
        Me.Bt_Save = New System.Windows.Forms.Button
        Me.PanConta = New System.Windows.Forms.Panel
        Me.ViewConta = New System.Windows.Forms.ListView
        Me.Tm_Load = New System.Windows.Forms.Timer
        Me.PanPend = New System.Windows.Forms.Panel
        Me.ViewPend = New System.Windows.Forms.ListView
        Me.PanTotal = New System.Windows.Forms.Panel
        Me.LblTotal = New System.Windows.Forms.Label
        Me.Pan_BtElim = New System.Windows.Forms.Panel
        Me.PicElim = New System.Windows.Forms.PictureBox
        Me.bt_Elim = New System.Windows.Forms.Button
        Me.Bt_Imp = New System.Windows.Forms.Button
        Me.bt_Ticket = New System.Windows.Forms.Button
        '
        'Bt_Mesa
        '
        Me.Bt_Mesa.Enabled = False
        Me.Bt_Mesa.Location = New System.Drawing.Point(116, 260)
        Me.Bt_Mesa.Size = New System.Drawing.Size(62, 32)
        Me.Bt_Mesa.Text = "Mesas"
        '
        'Bt_Produto
        '
        Me.Bt_Produto.Enabled = False
        Me.Bt_Produto.Location = New System.Drawing.Point(180, 260)
        Me.Bt_Produto.Size = New System.Drawing.Size(58, 32)
        Me.Bt_Produto.Text = "Produto"
        '
        'Bt_Save
        '
        Me.Bt_Save.Enabled = False
        Me.Bt_Save.Location = New System.Drawing.Point(2, 260)
        Me.Bt_Save.Size = New System.Drawing.Size(56, 32)
        Me.Bt_Save.Text = "Registar"

        '
        'PanConta
        '
        Me.PanConta.Controls.Add(Me.ViewConta)
        Me.PanConta.Location = New System.Drawing.Point(2, 2)
        Me.PanConta.Size = New System.Drawing.Size(240, 102)
        '
        'ViewConta
        '
        Me.ViewConta.Enabled = False
        Me.ViewConta.FullRowSelect = True
        Me.ViewConta.Location = New System.Drawing.Point(2, 0)
        Me.ViewConta.Size = New System.Drawing.Size(166, 102)
        '
        'Tm_Load
        '
        Me.Tm_Load.Interval = 25
        '
        'PanPend
        '
        Me.PanPend.Controls.Add(Me.ViewPend)
        Me.PanPend.Location = New System.Drawing.Point(3, 106)
        Me.PanPend.Size = New System.Drawing.Size(240, 118)
        '
        'ViewPend
        '
        Me.ViewPend.Enabled = False
        Me.ViewPend.FullRowSelect = True
        Me.ViewPend.Location = New System.Drawing.Point(2, 2)
        Me.ViewPend.Size = New System.Drawing.Size(160, 114)
        '
        'PanTotal
        '
        Me.PanTotal.Controls.Add(Me.LblTotal)
        Me.PanTotal.Location = New System.Drawing.Point(144, 228)
        Me.PanTotal.Size = New System.Drawing.Size(96, 28)
        '
        'LblTotal
        '
        Me.LblTotal.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold)
        Me.LblTotal.Location = New System.Drawing.Point(6, 2)
        Me.LblTotal.Size = New System.Drawing.Size(86, 24)
        Me.LblTotal.Text = "-x-"
        Me.LblTotal.TextAlign = System.Drawing.ContentAlignment.TopRight

        '
        'Pan_BtElim
        '
        Me.Pan_BtElim.BackColor = System.Drawing.SystemColors.Control
        Me.Pan_BtElim.Controls.Add(Me.PicElim)
        Me.Pan_BtElim.Controls.Add(Me.bt_Elim)
        Me.Pan_BtElim.Location = New System.Drawing.Point(4, 228)
        Me.Pan_BtElim.Size = New System.Drawing.Size(84, 28)
        '
        'PicElim
        '
        Me.PicElim.Image = CType(resources.GetObject("PicElim.Image"), System.Drawing.Image)
        Me.PicElim.Location = New System.Drawing.Point(44, 4)
        Me.PicElim.Size = New System.Drawing.Size(12, 20)
        Me.PicElim.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage

        '
        'bt_Elim
        '
        Me.bt_Elim.Location = New System.Drawing.Point(35, 2)
        Me.bt_Elim.Size = New System.Drawing.Size(43, 24)
        Me.bt_Elim.Text = "Button1"

        '
        'Bt_Imp
        '
        Me.Bt_Imp.Enabled = False
        Me.Bt_Imp.Location = New System.Drawing.Point(62, 260)
        Me.Bt_Imp.Size = New System.Drawing.Size(52, 32)
        Me.Bt_Imp.Text = "Conta"
        '
        'bt_Ticket
        '
        Me.bt_Ticket.Enabled = False
        Me.bt_Ticket.Location = New System.Drawing.Point(88, 226)
        Me.bt_Ticket.Size = New System.Drawing.Size(58, 32)
        Me.bt_Ticket.Text = "Ticket"
        '
        'frmConta
        '
        Me.BackColor = System.Drawing.Color.LightSkyBlue
        Me.ClientSize = New System.Drawing.Size(240, 300)
        Me.ControlBox = False
        Me.Controls.Add(Me.bt_Ticket)
        Me.Controls.Add(Me.Bt_Imp)
        Me.Controls.Add(Me.Pan_BtElim)
        Me.Controls.Add(Me.PanTotal)
        Me.Controls.Add(Me.PanPend)
        Me.Controls.Add(Me.PanConta)
        Me.Controls.Add(Me.Bt_Save)
        Me.Controls.Add(Me.Bt_Produto)
        Me.Controls.Add(Me.Bt_Mesa)
        Me.Text = "frmConta"

    End Sub

#End Region

End Class
