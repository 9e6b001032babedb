Partial Class frmProduto
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)

    End Sub 'Dispose

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    Friend WithEvents Pan_Mesas As System.Windows.Forms.Panel
    Friend WithEvents Pag_Seg As System.Windows.Forms.PictureBox
    Friend WithEvents Pag_Ant As System.Windows.Forms.PictureBox
    Friend WithEvents DonoProduto As System.Windows.Forms.Panel
    Friend WithEvents Lista_Produto As System.Windows.Forms.ComboBox
    Friend WithEvents Botao_Conta As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmProduto))
        Me.Pan_Mesas = New System.Windows.Forms.Panel
        Me.DonoProduto = New System.Windows.Forms.Panel
        Me.Pag_Seg = New System.Windows.Forms.PictureBox
        Me.Pag_Ant = New System.Windows.Forms.PictureBox
        Me.Lista_Produto = New System.Windows.Forms.ComboBox
        Me.Botao_Conta = New System.Windows.Forms.Button
        '
        'Pan_Mesas
        '
        Me.Pan_Mesas.BackColor = System.Drawing.Color.Khaki
        Me.Pan_Mesas.Controls.Add(Me.DonoProduto)
        Me.Pan_Mesas.Controls.Add(Me.Pag_Seg)
        Me.Pan_Mesas.Controls.Add(Me.Pag_Ant)
        Me.Pan_Mesas.Controls.Add(Me.Lista_Produto)
        Me.Pan_Mesas.Location = New System.Drawing.Point(-4, -4)
        Me.Pan_Mesas.Size = New System.Drawing.Size(240, 246)
        '
        'DonoProduto
        '
        Me.DonoProduto.BackColor = System.Drawing.Color.Khaki
        Me.DonoProduto.Location = New System.Drawing.Point(12, 56)
        Me.DonoProduto.Size = New System.Drawing.Size(220, 180)
        '
        'Pag_Seg
        '
        Me.Pag_Seg.Image = CType(resources.GetObject("Pag_Seg.Image"), System.Drawing.Image)
        Me.Pag_Seg.Location = New System.Drawing.Point(206, 8)
        Me.Pag_Seg.Size = New System.Drawing.Size(36, 28)
        Me.Pag_Seg.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'Pag_Ant
        '
        Me.Pag_Ant.Image = CType(resources.GetObject("Pag_Ant.Image"), System.Drawing.Image)
        Me.Pag_Ant.Location = New System.Drawing.Point(2, 2)
        Me.Pag_Ant.Size = New System.Drawing.Size(36, 28)
        Me.Pag_Ant.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'Lista_Produto
        '
        Me.Lista_Produto.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold)
        Me.Lista_Produto.Location = New System.Drawing.Point(44, 7)
        Me.Lista_Produto.Size = New System.Drawing.Size(160, 32)
        '
        'Botao_Conta
        '
        Me.Botao_Conta.Location = New System.Drawing.Point(6, 249)
        Me.Botao_Conta.Size = New System.Drawing.Size(230, 26)
        Me.Botao_Conta.Text = "Regressa a Conta"
        '
        'frmProduto
        '
        Me.ClientSize = New System.Drawing.Size(246, 288)
        Me.ControlBox = False
        Me.Controls.Add(Me.Pan_Mesas)
        Me.Controls.Add(Me.Botao_Conta)
        Me.Text = "frmProduto"

    End Sub

#End Region

End Class
