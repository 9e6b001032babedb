Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents LblEstado As System.Windows.Forms.Label
    Friend WithEvents BtEntrar As System.Windows.Forms.Button
    Friend WithEvents BtConfigurar As System.Windows.Forms.Button
    Friend WithEvents BtImportar As System.Windows.Forms.Button
    Friend WithEvents BtSair As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblEstado = New System.Windows.Forms.Label
        Me.BtEntrar = New System.Windows.Forms.Button
        Me.BtConfigurar = New System.Windows.Forms.Button
        Me.BtImportar = New System.Windows.Forms.Button
        Me.BtSair = New System.Windows.Forms.Button
        '
        'LblEstado
        '
        Me.LblEstado.Location = New System.Drawing.Point(8, 8)
        Me.LblEstado.Size = New System.Drawing.Size(224, 150)
        Me.LblEstado.Text = "Aguardar um momento por favor ..."
        '
        'BtEntrar
        '
        Me.BtEntrar.Location = New System.Drawing.Point(8, 164)
        Me.BtEntrar.Size = New System.Drawing.Size(224, 40)
        Me.BtEntrar.Text = "Entrar"
        '
        'BtConfigurar
        '
        Me.BtConfigurar.Location = New System.Drawing.Point(8, 210)
        Me.BtConfigurar.Size = New System.Drawing.Size(110, 34)
        Me.BtConfigurar.Text = "Configurar"
        '
        'BtImportar
        '
        Me.BtImportar.Location = New System.Drawing.Point(122, 210)
        Me.BtImportar.Size = New System.Drawing.Size(110, 34)
        Me.BtImportar.Text = "Importar"
        '
        'BtSair
        '
        Me.BtSair.Location = New System.Drawing.Point(8, 250)
        Me.BtSair.Size = New System.Drawing.Size(224, 34)
        Me.BtSair.Text = "Sair"
        '
        'frmMain
        '
        Me.BackColor = System.Drawing.Color.LightSkyBlue
        Me.ClientSize = New System.Drawing.Size(240, 290)
        Me.Controls.Add(Me.LblEstado)
        Me.Controls.Add(Me.BtEntrar)
        Me.Controls.Add(Me.BtConfigurar)
        Me.Controls.Add(Me.BtImportar)
        Me.Controls.Add(Me.BtSair)
        Me.Text = "PridaLor"

    End Sub

End Class
