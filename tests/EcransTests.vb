Imports PridaLor

''' <summary>
''' Tables, products, the bill, the order, the bill's printing and the ticket through the screens
''' that frmBase drives, on the sample data. The program's classes are made as frmMain makes them,
''' without its licence and device step.
''' </summary>
Public Class EcransTests

    ''' <summary>
    ''' Builds the program's objects in dependency order: Info comes first because its connection
    ''' string, grid size and ID feed every other object. Comando is given user ANA, which is why
    ''' the message rows below carry ANA.
    ''' </summary>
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
            ' The table page size is the number of rows times the number of columns from the
            ' station settings.
            Mesas.CarregaInformacaoMesas(Info.MesaLin * Info.MesaCol, "CFGME.txt")
            Produtos = New ClsProdutos(Info.ConnectionString, Amb.Pasta)
            Produtos.CarregaInformacao(Info, "CFGTX.txt")
            ' The bill starts with no user and with the station's ID, which appears as the device
            ' number in the message rows.
            Conta = New ClsConta(Info.ConnectionString, "", Info.ID)
        End Sub

        Public Function Base() As frmBase
            ' Each call makes a new frmBase over the same objects, so after the dialog closes the
            ' test can read what the screens left in Conta.
            Return New frmBase(Comando, Users, Mesas, Produtos, Conta, Info)
        End Function
    End Class

    Private Shared Function BotaoMesa(ByVal f As frmMesas, ByVal Posicao As Integer) As Button
        ' Each table place is a container whose first child is the button; Posicao counts from 0
        ' within the page shown.
        Return DirectCast(f.DonoMesas.Controls(Posicao).Controls(0), Button)
    End Function

    Private Shared Function BotaoProduto(ByVal f As frmProduto, ByVal Posicao As Integer) As Button
        ' Product buttons are direct children of DonoProduto, in page order.
        Return DirectCast(f.DonoProduto.Controls(Posicao), Button)
    End Function

    Private Shared Sub Teclar(ByVal f As frmValor, ByVal Teclas As String)
        ' Maps "." to the point key and "C" to the clear key; any other character goes through
        ' Val, so a digit picks its key and a non-digit would press 0.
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
        ' Pumps messages until Tm_Load is switched off, so its Tick has run before the test reads
        ' or changes the bill lists.
        Do While f.Tm_Load.Enabled
            Application.DoEvents()
        Loop
    End Sub

    Private Shared Sub Clicar(ByVal c As Control)
        ' Calls the protected OnClick through reflection, so Click can be raised on controls that
        ' have no PerformClick, such as Pag_Seg and PicElim.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
    End Sub

    Private Shared Function Valores(ByVal Linha As Object()) As String()
        ' Decimals are written with "0.##", so 2.00 becomes "2", while other values go through
        ' Convert.ToString, which turns DBNull into "".
        Return Linha.Select(Function(v) If(TypeOf v Is Decimal, CDec(v).ToString("0.##"), Convert.ToString(v))).ToArray()
    End Function

    ''' <summary>The table at that place of the first page, then straight to its bill.</summary>
    Private Shared Sub AbrirConta(ByVal d As Dialogos, ByVal Posicao As Integer)
        ' Two answers are queued: press the table at that place, then go from the product screen
        ' straight to the bill.
        d.Responder(Of frmMesas)(Sub(f) BotaoMesa(f, Posicao).PerformClick())
        d.Responder(Of frmProduto)(Sub(f) f.Botao_Conta.PerformClick())
    End Sub

    <Fact>
    Public Sub Entrar_SenhaErradaRecusada_ACertaAbreAsMesasDoUtilizador()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim Utilizador As String = ""
            d.Responder(Of frmListaCfg)(Sub(f) f.Botao_Sel.PerformClick())
            ' RUI is chosen and select is pressed twice. The first press is answered by the wrong
            ' password below and refused; the second gets the right one and opens the tables.
            d.Responder(Of frmUsers)(Sub(f)
                                         f.ListaUsers.SelectedIndex = 1
                                         f.Botao_Sel.PerformClick()
                                         f.Botao_Sel.PerformClick()
                                     End Sub)
            d.Responder(Of frmValor)(Sub(f)
                                         Teclar(f, "1111")
                                         f.Botao_OK.PerformClick()
                                     End Sub)
            d.Responder(Of frmValor)(Sub(f)
                                         Teclar(f, "4321")
                                         f.Botao_OK.PerformClick()
                                     End Sub)
            ' Records the user button's text, then presses it to change user; the user list that
            ' opens is answered with exit.
            d.Responder(Of frmMesas)(Sub(f)
                                         Utilizador = f.Botao_Usr.Text
                                         f.Botao_Usr.PerformClick()
                                     End Sub)
            d.Responder(Of frmUsers)(Sub(f) f.Botao_sair.PerformClick())
            Dim Janela As New frmMain(Amb.Pasta)
            Janela.Show()
            Application.DoEvents()
            Janela.BtEntrar.PerformClick()
            ' No queued answer is left over, so every expected dialog did open, in order.
            Assert.Equal(0, d.Pendentes)
            Assert.Equal({"SENHA INVÁLIDA"}, d.Mensagens)
            Assert.Equal("USER:RUI", Utilizador)
            ' After the user leaves, the main window is still open.
            Assert.True(Janela.Visible)
            Janela.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Mesas_CoresPaginasEscolhaEMudancaDeUtilizador()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim P As New Programa(Amb)
            Dim Cores As New List(Of Drawing.Color)
            Dim Textos As New List(Of String)
            d.Responder(Of frmMesas)(Sub(f)
                                         ' Captures the grid's background and the colours of
                                         ' places 1, 2 and 4 on the first page, for the colour
                                         ' check.
                                         Cores.AddRange({f.DonoMesas.BackColor, f.DonoMesas.Controls(0).BackColor, f.DonoMesas.Controls(1).BackColor, f.DonoMesas.Controls(3).BackColor})
                                         ' Page 2 of SALA holds only tables 7 and 8, so the first
                                         ' place reads MESA 7 and the third place is hidden.
                                         Clicar(f.Pag_Seg)
                                         Textos.Add(BotaoMesa(f, 0).Text & "/" & f.DonoMesas.Controls(2).Visible & "/" & f.Lista_Mesas.Text)
                                         ' Choosing BALCAO and its first place opens Balcao 1,
                                         ' whose name then heads the product screen.
                                         f.Lista_Mesas.SelectedIndex = 1
                                         BotaoMesa(f, 0).PerformClick()
                                     End Sub)
            d.Responder(Of frmProduto)(Sub(f)
                                           Textos.Add(f.Text)
                                           f.Botao_Conta.PerformClick()
                                       End Sub)
            ' Going back from the bill shows the tables again, where the first place now has the
            ' colour of the current table.
            d.Responder(Of frmConta)(Sub(f) f.Bt_Mesa.PerformClick())
            d.Responder(Of frmMesas)(Sub(f)
                                         Cores.Add(f.DonoMesas.Controls(0).BackColor)
                                         Textos.Add(f.DonoMesas.Controls.Count.ToString())
                                         ' With Operacional False, pressing a table raises the
                                         ' unauthorised message instead of opening it; the user
                                         ' button then ends the screens with the Utilizador exit
                                         ' code.
                                         f.AppMesas.Operacional = False
                                         BotaoMesa(f, 1).PerformClick()
                                         f.Botao_Usr.PerformClick()
                                     End Sub)
            Dim Base As frmBase = P.Base()
            Base.ShowDialog()
            Assert.Equal(0, d.Pendentes)
            ' free, occupied (Mesa 2), blocked (Mesa 4), then the current table
            Assert.Equal({Cores(0), Drawing.Color.Blue, Drawing.Color.Red, Drawing.Color.White}, Cores.Skip(1))
            ' shown again, the grid keeps its 6 places
            Assert.Equal({"MESA 7/False/SALA", "MESA:BALCAO 1", "6"}, Textos)
            Assert.Equal("COMANDO NÃO AUTORIZADO" & Chr(13) & "Contacte o Seu Fornecedor", d.Mensagens.Single())
            Assert.Equal(OperacoesUser.Utilizador, Base.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub Produtos_PaginasENivelDePrecoDaMesa()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim P As New Programa(Amb)
            Dim Preco As String = ""
            d.Responder(Of frmMesas)(Sub(f)
                                         ' Choosing BALCAO sets the price level for all products
                                         ' picked next.
                                         f.Lista_Mesas.SelectedIndex = 1
                                         BotaoMesa(f, 0).PerformClick()
                                     End Sub)
            d.Responder(Of frmProduto)(Sub(f)
                                           ' On the next page, BIFE is the first button; switching
                                           ' the list to the third group makes BOLO the first
                                           ' button.
                                           Clicar(f.Pag_Seg)
                                           BotaoProduto(f, 0).PerformClick()
                                           f.Lista_Produto.SelectedIndex = 2
                                           BotaoProduto(f, 0).PerformClick()
                                           f.Botao_Conta.PerformClick()
                                       End Sub)
            d.Responder(Of frmValor)(Sub(f)
                                         Preco = f.LblPreco.Text
                                         ' Typing "02" makes the quantity 2; the second pad is
                                         ' accepted as it opens, giving quantity 1.
                                         Teclar(f, "02")
                                         f.Botao_OK.PerformClick()
                                     End Sub)
            d.Responder(Of frmValor)(Sub(f) f.Botao_OK.PerformClick())
            d.Responder(Of frmConta)(Sub(f) f.Close())
            P.Base().ShowDialog()
            Assert.Equal(0, d.Pendentes)
            ' BALCAO 1 prices at Pvp2: BIFE 11.00 plus 13% VAT, BOLO 3.20 although its own level is Pvp3
            Assert.Equal("12.43 € x ", Preco)
            Assert.Equal(2, P.Conta.NumeroLinhas)
            Assert.Equal({"BIFE", "2", "12.43"}, {P.Conta.GetItem(1).Produto, P.Conta.GetItem(1).Qt.ToString(), P.Conta.GetItem(1).Pvp.ToString()})
            Assert.Equal({"BOLO", "1", "3.20"}, {P.Conta.GetItem(2).Produto, P.Conta.GetItem(2).Qt.ToString(), P.Conta.GetItem(2).Pvp.ToString()})
        End Using
    End Sub

    <Fact>
    Public Sub Conta_LinhasRegistadasEPorRegistar_EliminarEVoltar()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim P As New Programa(Amb)
            Dim Vistos As New List(Of String)
            ' Place 1 of the first page is Mesa 2, which already has two registered lines.
            d.Responder(Of frmMesas)(Sub(f) BotaoMesa(f, 1).PerformClick())
            d.Responder(Of frmProduto)(Sub(f)
                                           BotaoProduto(f, 0).PerformClick()
                                           BotaoProduto(f, 2).PerformClick()
                                           f.Botao_Conta.PerformClick()
                                       End Sub)
            ' Each product chosen opens a quantity pad, and accepting it as it opens gives
            ' quantity 1.
            d.Responder(Of frmValor)(Sub(f) f.Botao_OK.PerformClick())
            d.Responder(Of frmValor)(Sub(f) f.Botao_OK.PerformClick())
            d.Responder(Of frmConta)(Sub(f)
                                         Esperar(f)
                                         ' Records registered lines, pending lines, total and
                                         ' whether Bt_Mesa is enabled; with pending lines present
                                         ' it reads disabled.
                                         Vistos.Add(f.ViewConta.Items.Count & "/" & f.ViewPend.Items.Count & "/" & f.LblTotal.Text & "/" & f.Bt_Mesa.Enabled)
                                         f.ViewPend.Items(0).Selected = True
                                         ' Deleting the selected pending CAFE leaves SUMO first
                                         ' and lowers the total by 0.70, from 15.40 to 14.70.
                                         Clicar(f.PicElim)
                                         Vistos.Add(f.ViewPend.Items(0).Text & "/" & f.LblTotal.Text)
                                         ' Going back to products and returning to the bill shows
                                         ' that the remaining pending line is kept across the
                                         ' round trip.
                                         f.Bt_Produto.PerformClick()
                                     End Sub)
            d.Responder(Of frmProduto)(Sub(f)
                                           Vistos.Add(f.DonoProduto.Controls.Count.ToString())
                                           f.Botao_Conta.PerformClick()
                                       End Sub)
            d.Responder(Of frmConta)(Sub(f)
                                         Esperar(f)
                                         Vistos.Add(f.ViewPend.Items.Count.ToString())
                                         f.Close()
                                     End Sub)
            P.Base().ShowDialog()
            Assert.Equal(0, d.Pendentes)
            ' Mesa 2 holds 1.40 + 11.30; CAFE 0.70 and SUMO 2.00 wait to be registered
            ' shown again, the products keep their 6 buttons
            Assert.Equal({"2/2/15.40 €/False", "SUMO/14.70 €", "6", "1"}, Vistos)
        End Using
    End Sub

    ''' <summary>Mesa 1, two coffees and a soup with its second option, registered.</summary>
    Private Shared Sub PedirCafesESopa(ByVal d As Dialogos)
        d.Responder(Of frmMesas)(Sub(f) BotaoMesa(f, 0).PerformClick())
        d.Responder(Of frmProduto)(Sub(f)
                                       ' The first button of the first group is CAFE; the second
                                       ' group's third button is SOPA.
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
                                     ' Option index 1 is the second of SOPA's options, "Com pao".
                                     f.Lista_Op.SelectedIndex = 1
                                     f.Botao_OK.PerformClick()
                                 End Sub)
        d.Responder(Of frmConta)(Sub(f)
                                     Esperar(f)
                                     ' Waits before saving and again after it, so Tm_Load is off
                                     ' before each next step.
                                     f.Bt_Save.PerformClick()
                                     Esperar(f)
                                     f.Close()
                                 End Sub)
    End Sub

    <Fact>
    Public Sub Registar_GravaAsLinhasImprimeUmTalaoPorLocalEMarcaAsEnviadas()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim P As New Programa(Amb)
            PedirCafesESopa(d)
            P.Base().ShowDialog()
            Assert.Equal(0, d.Pendentes)
            Assert.Empty(d.Mensagens)
            Dim Linhas = Amb.Linhas("SELECT RefArtLinPM, QtArtLinPM, ObsLinPM, StatusLinPM FROM MesaPedidoLinha WHERE CodMesa = 'M01' ORDER BY IdLinPM")
            ' After local printing both lines are saved with status 0, and SOPA's chosen option is
            ' kept as its note.
            Assert.Equal({"CAFE", "2", "", "0"}, Valores(Linhas(0)))
            Assert.Equal({"SOPA", "1", "Com pao", "0"}, Valores(Linhas(1)))
            ' One print file is written per print location; carriage returns are removed so the
            ' checks can match on line feeds only.
            Dim Bar As String = File.ReadAllText(Path.Combine(Amb.Pasta, "Bar.prn")).Replace(vbCr, "")
            Dim Cozinha As String = File.ReadAllText(Path.Combine(Amb.Pasta, "Cozinha.prn")).Replace(vbCr, "")
            Assert.Contains("     2 CAFE", Bar)
            Assert.DoesNotContain("SOPA", Bar)
            ' The option follows the designation with no space between them, and each ticket ends
            ' with a dashed line.
            Assert.Contains("     1 SOPACom pao", Cozinha)
            Assert.EndsWith("-----" & vbLf, Bar)
            Assert.EndsWith("-----" & vbLf, Cozinha)
        End Using
    End Sub

    <Fact>
    Public Sub Registar_ComImpressaoNoServer_DeixaAMensagemTipo3EmVezDosTaloes()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim P As New Programa(Amb)
            ' With ImpServer on, no print file is written; a type 3 message for the server is left
            ' instead, and both lines are saved with status 1.
            P.Info.ImpServer = True
            PedirCafesESopa(d)
            P.Base().ShowDialog()
            Assert.Equal(0, d.Pendentes)
            Assert.False(File.Exists(Path.Combine(Amb.Pasta, "Bar.prn")))
            Assert.Equal({"M01", "ANA", "3", "1", "S1"}, Valores(Amb.Linhas("SELECT MesaMsg, UserMsg, TipoMsg, PdaMsg, ServerMsg FROM MsgCmdTSS")(0)))
            Assert.Equal(2, Amb.Linhas("SELECT * FROM MesaPedidoLinha WHERE CodMesa = 'M01' AND StatusLinPM = 1").Count)
        End Using
    End Sub

    <Fact>
    Public Sub ImprimirConta_ImprimeAContaDaMesaEMarcaAsLinhas()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim P As New Programa(Amb)
            AbrirConta(d, 1)
            d.Responder(Of frmConta)(Sub(f)
                                         Esperar(f)
                                         ' The first press prints to Conta.prn; after ImpServer is
                                         ' turned on, the second press leaves a type 2 message
                                         ' instead.
                                         f.Bt_Imp.PerformClick()
                                         P.Info.ImpServer = True
                                         f.Bt_Imp.PerformClick()
                                         f.Close()
                                     End Sub)
            P.Base().ShowDialog()
            Assert.Equal(0, d.Pendentes)
            Dim Conta As String = File.ReadAllText(Path.Combine(Amb.Pasta, "Conta.prn"))
            ' The bill lists quantity, designation and price in fixed columns, and the total 12.70
            ' is 1.40 + 11.30.
            Assert.Contains("  2.00 Cafe                     1.40", Conta)
            Assert.Contains("TOTAL                    12.70 EUR", Conta)
            ' Printing the bill marks both of M02's lines in StContaLinPM.
            Assert.Equal(2, Amb.Linhas("SELECT * FROM MesaPedidoLinha WHERE CodMesa = 'M02' AND StContaLinPM = 1").Count)
            Assert.Equal({"M02", "ANA", "2", "1"}, Valores(Amb.Linhas("SELECT MesaMsg, UserMsg, TipoMsg, PdaMsg FROM MsgCmdTSS")(0)))
        End Using
    End Sub

    <Fact>
    Public Sub Ticket_DeixaAMensagemTipo1EVoltaAsMesas()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim P As New Programa(Amb)
            AbrirConta(d, 1)
            d.Responder(Of frmConta)(Sub(f)
                                         Esperar(f)
                                         ' The ticket button leaves a type 1 message and returns
                                         ' to the tables without a further answer, where exit then
                                         ' ends the screens with the Saida code.
                                         f.bt_Ticket.PerformClick()
                                     End Sub)
            d.Responder(Of frmMesas)(Sub(f) f.Botao_sair.PerformClick())
            Dim Base As frmBase = P.Base()
            Base.ShowDialog()
            Assert.Equal(0, d.Pendentes)
            Assert.Equal(OperacoesUser.Saida, Base.ExitCode)
            Assert.Equal({"M02", "ANA", "1", "1", "S1"}, Valores(Amb.Linhas("SELECT MesaMsg, UserMsg, TipoMsg, PdaMsg, ServerMsg FROM MsgCmdTSS")(0)))
        End Using
    End Sub

End Class
