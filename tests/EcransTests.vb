Imports PridaLor

''' <summary>
''' Jobs 8 to 13 through the screens that frmBase drives, on the sample data. The program's
''' classes are made as frmMain makes them, without its licence and device step.
''' </summary>
Public Class EcransTests

    Friend Class Programa
        Public Info As clsDadosApp
        Public Comando As clsComandoPDA
        Public Users As ClsGereUsers
        Public Mesas As ClsMesas
        Public Produtos As ClsProdutos
        Public Conta As ClsConta

        Public Sub New(ByVal Amb As Ambiente)
            Info = Amb.Info()
            Comando = New clsComandoPDA(Info.ConnectionString)
            Comando.UserCodigo = "ANA"
            Comando.UserNome = "Ana Silva"
            Users = New ClsGereUsers(Info.ConnectionString)
            Mesas = New ClsMesas(Info.ConnectionString, Amb.Pasta)
            Mesas.CarregaInformacaoMesas(Info.MesaLin * Info.MesaCol, "CFGME.txt")
            Produtos = New ClsProdutos(Info.ConnectionString, Amb.Pasta)
            Produtos.CarregaInformacao(Info, "CFGTX.txt")
            Conta = New ClsConta(Info.ConnectionString, "", Info.ID)
        End Sub

        Public Function Base() As frmBase
            Return New frmBase(Comando, Users, Mesas, Produtos, Conta, Info)
        End Function
    End Class

    Private Shared Function BotaoMesa(ByVal f As frmMesas, ByVal Posicao As Integer) As Button
        Return DirectCast(f.DonoMesas.Controls(Posicao).Controls(0), Button)
    End Function

    Private Shared Function BotaoProduto(ByVal f As frmProduto, ByVal Posicao As Integer) As Button
        Return DirectCast(f.DonoProduto.Controls(Posicao), Button)
    End Function

    Private Shared Sub Teclar(ByVal f As frmValor, ByVal Teclas As String)
        Dim Digitos() As Button = {f.Tecla_0, f.Tecla_1, f.Tecla_2, f.Tecla_3, f.Tecla_4, f.Tecla_5, f.Tecla_6, f.Tecla_7, f.Tecla_8, f.Tecla_9}
        For Each c As Char In Teclas
            Select Case c
                Case "."c : f.Tecla_P.PerformClick()
                Case "C"c : f.Tecla_CL.PerformClick()
                Case Else : Digitos(CInt(Val(c))).PerformClick()
            End Select
        Next
    End Sub

    Private Shared Sub Esperar(ByVal f As frmConta)
        Do While f.Tm_Load.Enabled
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>Mesa 1, then two coffees and a soup with its second option.</summary>
    Private Shared Sub PedirCafesESopa(ByVal d As Dialogos)
        d.Responder(Of frmMesas)(Sub(f) BotaoMesa(f, 0).PerformClick())
        d.Responder(Of frmProduto)(Sub(f)
                                       BotaoProduto(f, 0).PerformClick()
                                       f.Lista_Produto.SelectedIndex = 1
                                       BotaoProduto(f, 2).PerformClick()
                                       f.Botao_Conta.PerformClick()
                                   End Sub)
        d.Responder(Of frmValor)(Sub(f)
                                     Teclar(f, "2")
                                     f.Botao_OK.PerformClick()
                                 End Sub)
        d.Responder(Of frmValor)(Sub(f)
                                     f.Lista_Op.SelectedIndex = 1
                                     f.Botao_OK.PerformClick()
                                 End Sub)
    End Sub

    <Fact>
    Public Sub Registar_ImprimeUmTalaoPorLocalEMarcaAsLinhasEnviadas()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim P As New Programa(Amb)
            PedirCafesESopa(d)
            d.Responder(Of frmConta)(Sub(f)
                                         Esperar(f)
                                         f.Bt_Save.PerformClick()
                                         Esperar(f)
                                         f.Bt_Imp.PerformClick()
                                         f.bt_Ticket.PerformClick()
                                     End Sub)
            d.Responder(Of frmMesas)(Sub(f) f.Botao_sair.PerformClick())
            P.Base().ShowDialog()
            Assert.Equal(0, d.Pendentes)
            Assert.Empty(d.Mensagens)
            Dim Linhas = Amb.Linhas("SELECT RefArtLinPM, QtArtLinPM, PvpArtLinPM, ObsLinPM, StatusLinPM, StContaLinPM FROM MesaPedidoLinha WHERE CodMesa = 'M01' ORDER BY IdLinPM")
            Assert.Equal(2, Linhas.Count)
            Assert.Equal("CAFE", Linhas(0)(0))
            Assert.Equal(2D, Convert.ToDecimal(Linhas(0)(1)))
            Assert.Equal("Com pao", Linhas(1)(3))
            Assert.All(Linhas, Sub(l) Assert.Equal(0L, Convert.ToInt64(l(4))))
            Assert.All(Linhas, Sub(l) Assert.Equal(1L, Convert.ToInt64(l(5))))
            Dim Bar As String = File.ReadAllText(Path.Combine(Amb.Pasta, "Bar.prn"))
            Dim Cozinha As String = File.ReadAllText(Path.Combine(Amb.Pasta, "Cozinha.prn"))
            Assert.Contains("CAFE", Bar)
            Assert.DoesNotContain("SOPA", Bar)
            Assert.Contains("SOPA", Cozinha)
            Dim Conta As String = File.ReadAllText(Path.Combine(Amb.Pasta, "Conta.prn"))
            Assert.Contains("3.90", Conta)
            Dim Ticket = Amb.Linhas("SELECT MesaMsg, UserMsg, TipoMsg FROM MsgCmdTSS")
            Assert.Single(Ticket)
            Assert.Equal(1L, Convert.ToInt64(Ticket(0)(2)))
        End Using
    End Sub

End Class
