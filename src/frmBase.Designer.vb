Partial Class frmBase
	Inherits System.Windows.Forms.Form

	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		MyBase.Dispose(disposing)
	End Sub

	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents TmLoad As System.Windows.Forms.Timer
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.Label1 = New System.Windows.Forms.Label
		Me.TmLoad = New System.Windows.Forms.Timer
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(8, 40)
		Me.Label1.Size = New System.Drawing.Size(224, 16)
		Me.Label1.Text = "Aguardar um momento por favor ..."
		Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
		'
		'TmLoad
		'
		Me.TmLoad.Interval = 25
		'
		'frmBase
		'
		Me.ControlBox = False
		Me.Controls.Add(Me.Label1)
		Me.Text = "PridaLor"

	End Sub

End Class
