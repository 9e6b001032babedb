Partial Class frmMesas
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMesas))
		Me.Pan_Mesas = New System.Windows.Forms.Panel
		Me.Barra = New System.Windows.Forms.ProgressBar
		Me.DonoMesas = New System.Windows.Forms.Panel
		Me.Pag_Seg = New System.Windows.Forms.PictureBox
		Me.Pag_Ant = New System.Windows.Forms.PictureBox
		Me.Lista_Mesas = New System.Windows.Forms.ComboBox
		Me.Botao_Usr = New System.Windows.Forms.Button
		Me.Botao_sair = New System.Windows.Forms.Button
		Me.Tm_begin = New System.Windows.Forms.Timer
		Me.Pan_Mesas.BackColor = System.Drawing.Color.LightSkyBlue
		Me.Pan_Mesas.Controls.Add(Me.Barra)
		Me.Pan_Mesas.Controls.Add(Me.DonoMesas)
		Me.Pan_Mesas.Controls.Add(Me.Pag_Seg)
		Me.Pan_Mesas.Controls.Add(Me.Pag_Ant)
		Me.Pan_Mesas.Controls.Add(Me.Lista_Mesas)
		Me.Pan_Mesas.Location = New System.Drawing.Point(- 4, - 2)
		Me.Pan_Mesas.Size = New System.Drawing.Size(248, 262)
		Me.Barra.Location = New System.Drawing.Point(20, 58)
		Me.Barra.Size = New System.Drawing.Size(196, 172)
		Me.DonoMesas.BackColor = System.Drawing.Color.SkyBlue
		Me.DonoMesas.Location = New System.Drawing.Point(12, 56)
		Me.DonoMesas.Size = New System.Drawing.Size(220, 180)
		Me.Pag_Seg.Image = CType(resources.GetObject("Pag_Seg.Image"), System.Drawing.Image)
		Me.Pag_Seg.Location = New System.Drawing.Point(206, 8)
		Me.Pag_Seg.Size = New System.Drawing.Size(36, 28)
		Me.Pag_Seg.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
		Me.Pag_Ant.Image = CType(resources.GetObject("Pag_Ant.Image"), System.Drawing.Image)
		Me.Pag_Ant.Location = New System.Drawing.Point(6, 8)
		Me.Pag_Ant.Size = New System.Drawing.Size(36, 28)
		Me.Pag_Ant.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
		Me.Lista_Mesas.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold)
		Me.Lista_Mesas.Location = New System.Drawing.Point(44, 8)
		Me.Lista_Mesas.Size = New System.Drawing.Size(160, 32)
		Me.Botao_Usr.Location = New System.Drawing.Point(4, 261)
		Me.Botao_Usr.Size = New System.Drawing.Size(181, 26)
		Me.Botao_Usr.Text = "USER:?"
		Me.Botao_sair.Location = New System.Drawing.Point(190, 261)
		Me.Botao_sair.Size = New System.Drawing.Size(46, 26)
		Me.Botao_sair.Text = "Sair"
		Me.Tm_begin.Interval = 200
		Me.ClientSize = New System.Drawing.Size(240, 290)
		Me.ControlBox = False
		Me.Controls.Add(Me.Pan_Mesas)
		Me.Controls.Add(Me.Botao_Usr)
		Me.Controls.Add(Me.Botao_sair)
		Me.Text = "frmMesas"
	End Sub
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		MyBase.Dispose(Disposing)
	End Sub
	Friend WithEvents Pan_Mesas As System.Windows.Forms.Panel
	Friend WithEvents Pag_Seg As System.Windows.Forms.PictureBox
	Friend WithEvents Pag_Ant As System.Windows.Forms.PictureBox
	Friend WithEvents Lista_Mesas As System.Windows.Forms.ComboBox
	Friend WithEvents Botao_Usr As System.Windows.Forms.Button
	Friend WithEvents Botao_sair As System.Windows.Forms.Button
	Friend WithEvents DonoMesas As System.Windows.Forms.Panel
	Friend WithEvents Tm_begin As System.Windows.Forms.Timer
	Friend WithEvents Barra As System.Windows.Forms.ProgressBar
#End Region
End Class
