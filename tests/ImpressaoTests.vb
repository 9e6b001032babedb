Imports PridaLor

''' <summary>
''' The bill and the single order slip through the printing classes as frmConta calls them, and
''' the rules of the printer models and .pcf layouts.
''' </summary>
Public Class ImpressaoTests

    ''' <summary>
    ''' Builds a fresh ClsMesas, loads it from CFGME.txt in the environment folder, and returns the
    ''' table whose Codigo matches. Tables are indexed from 1 to MesasNumero. An unknown code throws
    ''' ArgumentException carrying that code.
    ''' </summary>
    Private Shared Function Mesa(ByVal Amb As Ambiente, ByVal Codigo As String) As ListaMesas
        Dim Mesas As New ClsMesas(Amb.Ligacao, Amb.Pasta)
        Mesas.CarregaInformacaoMesas(6, "CFGME.txt")
        For i As Integer = 1 To Mesas.MesasNumero
            If Mesas.GetMesa(i).Codigo = Codigo Then Return Mesas.GetMesa(i)
        Next
        Throw New ArgumentException(Codigo)
    End Function

    ''' <summary>
    ''' The printing classes take this command object as AppUso. It is bound to the environment's
    ''' connection and carries a fixed user code and name.
    ''' </summary>
    Private Shared Function Comando(ByVal Amb As Ambiente) As clsComandoPDA
        Dim c As New clsComandoPDA(Amb.Ligacao)
        c.UserCodigo = "RUI"
        c.UserNome = "Rui Costa"
        Return c
    End Function

    ''' <summary>
    ''' Connection string that the tests expect to fail, with a two-second connect timeout, so the
    ''' database-failure paths answer quickly.
    ''' </summary>
    Private Const SemServidor As String = "SERVER=127.0.0.1,1;DATABASE=x;User ID=sa;PWD=x;CONNECT TIMEOUT=2;"

    ''' <summary>
    ''' Overwrites the file in the environment folder with one line per argument and returns only
    ''' the file name.
    ''' </summary>
    Private Shared Function Escrever(ByVal Amb As Ambiente, ByVal Nome As String, ByVal ParamArray Linhas() As String) As String
        File.WriteAllLines(Path.Combine(Amb.Pasta, Nome), Linhas)
        Return Nome
    End Function

    ''' <summary>
    ''' Prints the bill for a table with the TESTE model and asserts success, using Message as the
    ''' failure text. It also asserts that the class has closed its connection. It returns
    ''' Teste.prn, the output file named by PRINTER= in the TESTE.txt these tests write.
    ''' </summary>
    Private Shared Function Imprimir(ByVal Amb As Ambiente, ByVal CodMesa As String) As String
        Dim Conta As New clsImpContaDos(Amb.Pasta)
        Conta.AppUso = Comando(Amb)
        Assert.True(Conta.ImprimirConta(Amb.Ligacao, Mesa(Amb, CodMesa), "TESTE"), Conta.Message)
        Assert.Equal(ConnectionState.Closed, Conta.Conn.State)
        Return File.ReadAllText(Path.Combine(Amb.Pasta, "Teste.prn"))
    End Function

    <Fact>
    Public Sub ImprimePedido_UmProduto_EscolheAsLinhasDoTipoEMarcaALinhaEnviada()
        Using Amb As New Ambiente(), d As New Dialogos
            Amb.Executar("INSERT INTO MesaPedidoLinha (CodMesa, RefArtLinPM, QtArtLinPM, PvpArtLinPM, DescLinPM, L1ImpLinPM, StatusLinPM) VALUES ('M05', 'SOPA', 1, 2.50, 'Sopa', 1, 1)")
            ' MAX(IdLinPM) is the id of the line just inserted, so the slip can be tied to it.
            Dim Id As Integer = CInt(Amb.Linhas("SELECT MAX(IdLinPM) FROM MesaPedidoLinha")(0)(0))
            Dim Pedido As New clsImpPedidoDos(Amb.Ligacao, Amb.Pasta)
            Pedido.AppUso = Comando(Amb)
            ' Passing 1 as the second argument gives the cancel layout: the slip reads ANULAR and
            ' not PEDIDO. The quantity 2 is right-aligned to six columns before the description,
            ' and the note follows.
            Assert.True(Pedido.ImprimePedido("COZINHA", 1, "SOPA", "Sopa do Dia", "Sem sal", Mesa(Amb, "M05"), 2, Id))
            Assert.True(Pedido.Ok)
            Assert.Empty(d.Mensagens)
            Dim Talao As String = File.ReadAllText(Path.Combine(Amb.Pasta, "Cozinha.prn"))
            Assert.Contains("ANULAR Mesa 5", Talao)
            Assert.DoesNotContain("PEDIDO", Talao)
            Assert.Contains("     2 Sopa do Dia", Talao)
            Assert.Contains("Sem sal", Talao)
            ' Printing with the line's id moves its StatusLinPM from 1 to 0. Calls with id 0 below
            ' leave no line to mark.
            Assert.Equal(0L, Convert.ToInt64(Amb.Linhas("SELECT StatusLinPM FROM MesaPedidoLinha WHERE IdLinPM = " & Id)(0)(0)))
            ' With 0 as the second argument, the same model prints the order heading PEDIDO in
            ' place of ANULAR.
            Pedido.ImprimePedido("COZINHA", 0, "SOPA", "Sopa do Dia", "", Mesa(Amb, "M05"), 1, 0)
            Assert.Contains("PEDIDO Mesa 5", File.ReadAllText(Path.Combine(Amb.Pasta, "Cozinha.prn")))
            ' a model with no files prints nothing and answers False
            File.Delete(Path.Combine(Amb.Pasta, "Cozinha.prn"))
            Assert.False(Pedido.ImprimePedido("NENHUM", 0, "SOPA", "Sopa do Dia", "", Mesa(Amb, "M05"), 1, 0))
            Assert.False(Pedido.Ok)
            Assert.Empty(Directory.GetFiles(Amb.Pasta, "*.prn"))
            ' each slip gives its connection back: the one of the pool serves the next slip
            Dim Unica As New clsImpPedidoDos(Amb.LigacaoUnica, Amb.Pasta)
            Unica.AppUso = Pedido.AppUso
            Assert.True(Unica.ImprimePedido("COZINHA", 0, "SOPA", "Sopa do Dia", "", Mesa(Amb, "M05"), 1, 0))
            Assert.True(Unica.ImprimePedido("COZINHA", 0, "SOPA", "Sopa do Dia", "", Mesa(Amb, "M05"), 1, 0))
            ' a database that cannot be reached answers False with the reason
            Dim SemBase As New clsImpPedidoDos(SemServidor, Amb.Pasta)
            Assert.False(SemBase.ImprimePedido("COZINHA", 0, "SOPA", "", "", Mesa(Amb, "M05"), 1, 0))
            Assert.NotEmpty(SemBase.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ImprimePedidoGlobal_LocalSemModeloOuSemBase_FalhaSemMarcarAsLinhas()
        Using Amb As New Ambiente(), d As New Dialogos
            ' a coffee for the bar and a cake for location 3, which has no model
            Amb.Executar("INSERT INTO MesaPedidoLinha (CodMesa, RefArtLinPM, QtArtLinPM, PvpArtLinPM, DescLinPM, L1ImpLinPM, StatusLinPM) VALUES ('M05', 'CAFE', 1, 0.70, 'Cafe', 2, 1), ('M05', 'BOLO', 1, 3.20, 'Bolo', 3, 1)")
            Dim Pedido As New clsImpPedidoDos(Amb.LigacaoUnica, Amb.Pasta)
            Pedido.AppUso = Comando(Amb)
            Pedido.AppInfo = Amb.Info()
            ' One location without a model fails the whole order. The bar file may still be
            ' written, but it lacks the cake, and both lines keep status 1.
            Assert.False(Pedido.ImprimePedidoGlobal(Mesa(Amb, "M05")))
            Assert.DoesNotContain("Bolo", File.ReadAllText(Path.Combine(Amb.Pasta, "Bar.prn")))
            Assert.Equal(2, Amb.Linhas("SELECT * FROM MesaPedidoLinha WHERE CodMesa = 'M05' AND StatusLinPM = 1").Count)
            ' without the cake the order prints, then finds nothing left, on the pool's one connection
            Amb.Executar("DELETE FROM MesaPedidoLinha WHERE RefArtLinPM = 'BOLO'")
            ' With every location having a model, the order prints and every pending line of the
            ' table drops to status 0.
            Assert.True(Pedido.ImprimePedidoGlobal(Mesa(Amb, "M05")))
            Assert.Empty(Amb.Linhas("SELECT * FROM MesaPedidoLinha WHERE CodMesa = 'M05' AND StatusLinPM = 1"))
            ' A second call finds no pending lines and still answers True.
            Assert.True(Pedido.ImprimePedidoGlobal(Mesa(Amb, "M05")))
            ' An unreachable database makes the global order answer False.
            Assert.False(New clsImpPedidoDos(SemServidor, Amb.Pasta).ImprimePedidoGlobal(Mesa(Amb, "M05")))
        End Using
    End Sub

    <Fact>
    Public Sub Pcf_AlinhamentoLarguraFormatoEComandosDaImpressora()
        Using Amb As New Ambiente(), d As New Dialogos
            ' COND=015 defines a printer command that the layout calls as «[COND]». The test
            ' expects it to come out as the single character 15.
            Escrever(Amb, "TESTE.txt", "PRINTER=Teste.prn", "CANCELMSG=1", "COND=015")
            ' In a field, D right-aligns, C centres and E left-aligns to the given width, and a
            ' fourth part is a number format. #C1 is never printed. An unknown command «[NADA]»
            ' prints nothing. An unclosed « is copied literally.
            Escrever(Amb, "TESTE.pcf", "#C0:[«C01:D:5»][«C01:C:7»][«C01»]", "#C1:nunca", "#C0:«[COND]»x«[NADA]»", _
                     "#L0:«V02:D:6:0.000»|«L01:E:4»|«Q01:D:3»", "#R0:«T01:D:8:0.00»«sem fim")
            Dim Texto As String = Imprimir(Amb, "M02").Replace(vbCr, "")
            ' without a colon the field has no code and prints 0, 40 wide
            Assert.Contains("[  M02][  M02  ][0" & Space(39) & "]", Texto)
            Assert.DoesNotContain("nunca", Texto)
            ' The command is sent as Chr(15) just before the literal x on the same line.
            Assert.Contains(Chr(15) & "x" & vbLf, Texto)
            Assert.Contains(" 0.700|CAFE|  0" & vbLf, Texto)
            ' The total 12.70 is right-aligned in eight columns, and the unclosed marker follows
            ' unchanged.
            Assert.EndsWith("   12.70«sem fim" & vbLf, Texto)
        End Using
    End Sub

    <Fact>
    Public Sub Conta_CopiasComONomeDeCadaUmaEModoResumo()
        Using Amb As New Ambiente(), d As New Dialogos
            ' Adds a fourth coffee at 0.70, already printed (status 0) and with the note curto.
            ' This lifts the earlier 12.70 total to 13.40.
            Amb.Executar("INSERT INTO MesaPedidoLinha (CodMesa, RefArtLinPM, QtArtLinPM, PvpArtLinPM, DescLinPM, ObsLinPM, StatusLinPM) VALUES ('M02', 'CAFE', 1, 0.70, 'Cafe', 'curto', 0)")
            Escrever(Amb, "TESTE.txt", "PRINTER=Teste.prn", "CANCELMSG=1", "RESUMO=1")
            ' #V0:3 asks for three copies, and C03 prints each copy's name left-aligned in ten
            ' columns. Triplicado fills all ten.
            Escrever(Amb, "TESTE.pcf", "#V0:3", "#C0:«C03:E:10»", "#L0:«V01:D:3:0» «L05:E:20» «V03:D:6:0.00»", "#R0:=«T01:D:6:0.00»")
            Dim Texto As String = Imprimir(Amb, "M02").Replace(vbCr, "")
            ' Each copy's name is followed by exactly three lines before the next copy starts.
            Assert.Matches("^Original  \n(.*\n){3}Duplicado \n(.*\n){3}Triplicado\n", Texto)
            ' the three coffees at 0.70 print as one line, with one of their notes
            Assert.Contains("  3 Cafe/curto             2.10", Texto)
            ' Splitting on the total line yields one more piece than its occurrences, so the total
            ' appears once per copy.
            Assert.Equal(3, Texto.Split({"= 13.40"}, StringSplitOptions.None).Length - 1)
        End Using
    End Sub

    <Fact>
    Public Sub LinhasConta_TotalArredondaAoParEEstadoDeImpressao()
        Dim l As LinhasConta
        ' 3 × 0.415 = 1.245. Rounding to even gives 1.24, not 1.25.
        l.Qt = 3 : l.Pvp = 0.415D
        Assert.Equal(1.24D, l.Total())
        ' These asserts check that Local1 -1 with Local2 0 gives status -1, and that setting
        ' Local2 to 3 gives 1.
        l.Local1 = -1 : l.Local2 = 0
        Assert.Equal(-1, l.StatusImp())
        l.Local2 = 3
        Assert.Equal(1, l.StatusImp())
    End Sub

    <Fact>
    Public Sub PrecoProduto_NivelDaMesaDoProdutoOuDoPosto()
        Dim p As ListaProdutos
        p.Pvp1 = 1 : p.Pvp2 = 2 : p.Pvp3 = 3 : p.Pvp4 = 4 : p.PMC = 8
        ' When the table's level is PrecoPosto and the product's own level is also PrecoPosto, the
        ' station's level Pvp2 decides: 2.
        p.Preco = TiposPrecosToqueSeguro.PrecoPosto
        Assert.Equal(2D, p.PrecoProduto(TiposPrecosToqueSeguro.PrecoPosto, TiposPrecosToqueSeguro.Pvp2))
        ' A product with its own level Pvp4 overrides the station's Pvp2.
        p.Preco = TiposPrecosToqueSeguro.Pvp4
        Assert.Equal(4D, p.PrecoProduto(TiposPrecosToqueSeguro.PrecoPosto, TiposPrecosToqueSeguro.Pvp2))
        ' A table level other than PrecoPosto wins over the product's level. Pvp3 gives 3 and PMC
        ' gives 8.
        Assert.Equal(3D, p.PrecoProduto(TiposPrecosToqueSeguro.Pvp3, TiposPrecosToqueSeguro.Pvp2))
        Assert.Equal(8D, p.PrecoProduto(TiposPrecosToqueSeguro.PMC, TiposPrecosToqueSeguro.Pvp2))
    End Sub

    <Fact>
    Public Sub Teclado_ZeroInicialLimparPontoDecimalEOpcoes()
        Using d As New Dialogos
            Dim Lidos As New List(Of String)
            ' The option string splits on semicolons. The doubled separator leaves an empty middle
            ' entry, as the expected list shows.
            Dim Janela As New frmValor("SOPA", Drawing.ContentAlignment.TopRight, False, "Sem sal;;Com pao")
            ' The handler runs when the dialog opens, reads the options, and presses the keys in
            ' order.
            d.Responder(Of frmValor)(Sub(f)
                                         Lidos.AddRange(f.Lista_Op.Items.Cast(Of String)())
                                         f.Tecla_0.PerformClick()
                                         f.Tecla_1.PerformClick()
                                         ' CL clears the display after 0 and 1. The next 0 is then
                                         ' dropped as a leading zero, and 2, point and 5 give 2.5.
                                         f.Tecla_CL.PerformClick()
                                         f.Tecla_0.PerformClick()
                                         f.Tecla_2.PerformClick()
                                         f.Tecla_P.PerformClick()
                                         f.Tecla_5.PerformClick()
                                         Lidos.Add(f.Visor.Text)
                                         ' Index 2 selects Com pao, which the dialog returns as
                                         ' TextoExtra once OK is pressed.
                                         f.Lista_Op.SelectedIndex = 2
                                         f.Botao_OK.PerformClick()
                                     End Sub)
            Janela.ShowDialog()
            Assert.Equal({"Sem sal", "", "Com pao", "2.5"}, Lidos)
            Assert.True(Janela.Ok)
            Assert.Equal("2.5", Janela.StrValor)
            Assert.Equal("Com pao", Janela.TextoExtra)
        End Using
    End Sub

End Class
