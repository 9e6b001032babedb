' Once loaded, the form runs a loop that shows three modal screens one at a time: tables, products
' and bill. The exit value of each screen chooses which one comes next. Each screen is created the
' first time it is needed and then reused, and it receives the shared objects passed to the
' constructor, including the single Conta bill object. The loop ends when a screen leads to Saida
' or Utilizador. The screens are then disposed and the form closes, and ExitCode tells the caller
' which of those two values ended it.
Option Strict On
Option Explicit On

Imports PridaLor.ComandosPDA

Public Class frmBase

	Public Sub New(ByVal oComando As clsComandoPDA, ByVal oUsers As ClsGereUsers, _
	ByVal oMesas As ClsMesas, ByVal oProdutos As ClsProdutos, _
	ByVal oConta As ClsConta, ByVal oInfo As clsDadosApp)
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()
		AppMesas = oMesas
		AppComando = oComando
		AppProdutos = oProdutos
		Conta = oConta
		AppInfo = oInfo
		AppUsers = oUsers

		' No screen exists yet, so ArranqueForm creates each one only when the loop first reaches
		' it.
		SelConta = Nothing
		SelProduto = Nothing
		SelMesa = Nothing

	End Sub

	Private AppUsers As ClsGereUsers
	Private AppComando As clsComandoPDA
	Private AppInfo As clsDadosApp
	Private AppMesas As ClsMesas
	Private AppProdutos As ClsProdutos
	Private Conta As ClsConta
	''' <summary>
	''' Holds the loop's current step, and when the loop finishes it can only be Saida or
	''' Utilizador.
	''' </summary>
	Private m_ExitCode As OperacoesUser

	Public ReadOnly Property ExitCode() As OperacoesUser
		Get
			Return m_ExitCode
		End Get
	End Property

	Private SelMesa As frmMesas
	Private SelProduto As frmProduto
	Private SelConta As frmConta

	Private Sub frmBase_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' The loop starts from the timer tick instead of here, so Load returns before the first
		' modal screen opens.
		TmLoad.Enabled = True
	End Sub

	Private Sub TmLoad_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmLoad.Tick
		' The timer is switched off before anything else so that the navigation loop starts only
		' once.
		TmLoad.Enabled = False
		ArranqueForm()
	End Sub

	Private Sub ArranqueForm()
		' Records which screen ran last, and the bill screen receives it as BeginCode.
		Dim BeginState As OperacoesUser = OperacoesUser.Nenhum
		Dim NContaCalls As Integer = 0
		m_ExitCode = OperacoesUser.Mesas
		Do Until (m_ExitCode = OperacoesUser.Saida) Or (m_ExitCode = OperacoesUser.Utilizador)
			Select Case m_ExitCode
				Case OperacoesUser.Mesas
					If SelMesa Is Nothing Then SelMesa = New frmMesas(True)
					' valores a enviar ao controlo
					With SelMesa
						.AppInfo = AppInfo
						.AppMesas = AppMesas
						.User = AppComando.UserCodigo
						' O form está para ser mostrado
						.Activo = True
						' mostrar o form
						.ShowDialog()
						Me.Refresh()
						' valores de saida do form
						If .ExitCode = MesasSaidaForm.SelecionouMesa Then
							' The table code stored in AppInfo comes from the table that AppMesas
							' marks as current.
							AppInfo.Mesa = AppMesas.GetMesa(AppMesas.MesaActual).Codigo
							' próxima janela, produtos
							m_ExitCode = OperacoesUser.Produtos
							' Conta is the bill the screens share, so choosing a table resets it for
							' that table.
							Conta.JaMostrou = False
							Conta.UserCodigo = AppComando.UserCodigo
							Conta.PdaID = AppInfo.ID
						ElseIf .ExitCode = MesasSaidaForm.SelecionouUser Then
							m_ExitCode = OperacoesUser.Utilizador
						Else
							m_ExitCode = OperacoesUser.Saida
						End If
					End With
					BeginState = OperacoesUser.Mesas
				Case OperacoesUser.Produtos
					If SelProduto Is Nothing Then SelProduto = New frmProduto(True)
					With SelProduto
						.AppInfo = AppInfo
						.AppProdutos = AppProdutos
						.AppMesas = AppMesas
						.Conta = Conta
						'...mostrar o controlo
						.Activo = True
						.ShowDialog()
						Me.Refresh()
						' Any exit value other than User or Conta sends the loop back to the
						' tables screen.
						If .ExitCode = ProdutosSaidaForm.User Then
							m_ExitCode = OperacoesUser.Utilizador
						ElseIf .ExitCode = ProdutosSaidaForm.Conta Then
							m_ExitCode = OperacoesUser.Conta
						Else
							m_ExitCode = OperacoesUser.Mesas
						End If
					End With
					BeginState = OperacoesUser.Produtos
				Case OperacoesUser.Conta
					If SelConta Is Nothing Then SelConta = New frmConta(True)
					NContaCalls += 1
					With SelConta
						.AppMesas = AppMesas
						.Conta = Conta
						.AppInfo = AppInfo
						.AppUso = AppComando
						' For example, when the bill is reached from the products screen,
						' BeginCode is Produtos.
						.BeginCode = BeginState
						.Activo = True
						.ShowDialog()
						Me.Refresh()
						If .ExitCode = ContaSaidaForm.Sair Then
							m_ExitCode = OperacoesUser.Saida
						ElseIf .ExitCode = ContaSaidaForm.Produtos Then
							m_ExitCode = OperacoesUser.Produtos
						Else
							m_ExitCode = OperacoesUser.Mesas
							NContaCalls = 0
						End If
                    End With
					BeginState = OperacoesUser.Conta
			End Select
		Loop

		' destruir os controlos
		If SelConta IsNot Nothing Then
			SelConta.Dispose()
			SelConta = Nothing
		End If
		If SelProduto IsNot Nothing Then
			SelProduto.Dispose()
			SelProduto = Nothing
		End If
		If SelMesa IsNot Nothing Then
			SelMesa.Dispose()
			SelMesa = Nothing
		End If
		Me.Close()
    End Sub

End Class
