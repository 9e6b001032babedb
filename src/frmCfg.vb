' Settings screen that reads the "InstSS.txt" configuration under the install path through
' ComandosPDA.ClsGetConnection, shows each value in a control and writes the edited values back.
' The AppCfg instance created when the form loads is reused by both save buttons, so Load must run
' before any save. After a successful save, the file is read again and a SQL Server connection is
' opened and closed to test the settings.
Imports System.Data.SqlClient
Public Class frmCfg
    Inherits System.Windows.Forms.Form

    Private m_PathInstall As String
    ''' <summary>
    ''' Created in frmCfg_Load; btGrava_Click assumes it already exists.
    ''' </summary>
    Private AppCfg As ComandosPDA.ClsGetConnection

    ' 20/01/06
    Public Sub New(ByVal sPath As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Stored before the form is shown, because frmCfg_Load builds AppCfg from this path.
        m_PathInstall = sPath

        'Add any initialization after the InitializeComponent() call
    End Sub

    Public ReadOnly Property PathInstall() As String
        Get
            Return m_PathInstall
        End Get
    End Property

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        ' Sair
        Me.Close()
    End Sub

    Private Sub frmCfg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' ler ficheiro configuração
        AppCfg = New ComandosPDA.ClsGetConnection(PathInstall)
        With AppCfg
            ' On failure the message is shown, but the controls are still filled from whatever
            ' values AppCfg holds.
            If Not .GetConnection("InstSS.txt") Then
                MsgBox(.Message)
            End If
            ' carregar os texts box
            EcrCod.Text = .CodigoAcesso
            EcrID.Text = .ID
            EcrServer.Text = .Servidor
            EcrBd.Text = .BaseDados
            EcrUser.Text = .Utilizador
            EcrPwd.Text = .Senha
            EcrTime.Text = .Timeout
            EcrRede.Text = .CfgPath
            NumLinProd.Value = .BtLinProd
            NumLinMesa.Value = .BtLinMesa
            NumColMesa.Value = .BtColMesa
            NumColProd.Value = .BtColProd
            LetraSizeMesa.Value = .LetraSizeMesa
            LetraSizeProd.Value = .LetraSizeProd
            chkConta.Checked = .BtConta
            chkTicket.Checked = .BtTicket
            chkImpGlobal.Checked = .ImpGlobal
            TipoImp.SelectedIndex = .TipoImportacao
            CodServer.Text = .CodServer
        End With
    End Sub

    ''' <summary>
    ''' Both buttons run the same save and connection test.
    ''' </summary>
    Private Sub btGrava_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btGrava.Click, btRegista.Click
        With AppCfg
            .Servidor = EcrServer.Text
            .BaseDados = EcrBd.Text
            .Utilizador = EcrUser.Text
            .Senha = EcrPwd.Text
            Try
                ' Prefixing "" turns a Nothing text into an empty string. Val reads the leading
                ' number, so "90s" gives 90 and "" gives 0.
                .Timeout = Val("" & EcrTime.Text)
            Catch ex As Exception
                .Timeout = 120
            End Try
            .CodigoAcesso = EcrCod.Text
            ' Val gives a Double and CInt rounds it, so "7.6" becomes 8 and non-numeric text
            ' becomes 0.
            .ID = CInt(Val(EcrID.Text))
            .CfgPath = EcrRede.Text
            .BtLinProd = Convert.ToInt32(NumLinProd.Value)
            .BtLinMesa = CInt(NumLinMesa.Value)
            .BtColMesa = CInt(NumColMesa.Value)
            .BtColProd = CInt(NumColProd.Value)
            .LetraSizeProd = CInt(LetraSizeProd.Value)
            .LetraSizeMesa = CInt(LetraSizeMesa.Value)
            .BtConta = chkConta.Checked
            .BtTicket = chkTicket.Checked
            .ImpGlobal = chkImpGlobal.Checked
            ' tipo de importação
            .TipoImportacao = TipoImp.SelectedIndex
            ' código default do servidor
            .CodServer = CodServer.Text
            Dim bOk As Boolean
            bOk = .GravarFicheiro("InstSS.txt")
            If Not bOk Then
                MsgBox(.Message)
            Else
                MsgBox("Ficheiro Guardado. Verificar Ligação. ")
                Dim SQLConnEcr As SqlConnection
                ' The return value is ignored. The file is reread so the test uses the values as
                ' read back from disk.
                .GetConnection("InstSS.txt")
                SQLConnEcr = New SqlConnection(.ConnectionString)
                MsgBox(SQLConnEcr.ConnectionString)
                Try
                    SQLConnEcr.Open()
                    ' testar ligação 
                    SQLConnEcr.Close()
                    MsgBox("LIGAÇÃO ESTÁ OPERACIONAL")
                Catch ex As SqlException
                    MsgBox("VERIFIQUE LIGAÇÃO:" & Chr(13) & ex.Message)
                Catch ex As SystemException
                    MsgBox("FALHA NA LIGAÇÃO:" & Chr(13) & ex.Message)
                End Try
            End If
        End With
    End Sub

End Class
