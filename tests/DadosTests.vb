Imports PridaLor
Imports PridaLor.Cyraren.RotinasBase

''' <summary>
''' The classes that read and write the database (licence, device, users, tables, products and the
''' bill), each against the stand-in over a fresh database of the shipped schema and sample rows.
''' </summary>
Public Class DadosTests

    ''' <summary>
    ''' Loads the tables with 6 places per page from CFGME.txt; if the load fails, the assert shows
    ''' the class's own message.
    ''' </summary>
    Private Shared Function Mesas(ByVal Amb As Ambiente) As ClsMesas
        Dim m As New ClsMesas(Amb.LigacaoUnica, Amb.Pasta)
        Assert.True(m.CarregaInformacaoMesas(6, "CFGME.txt"), m.Message)
        Return m
    End Function

    Private Shared Function Produtos(ByVal Amb As Ambiente, ByVal ParamArray Posto() As String) As ClsProdutos
        ' P.txt sets 3 rows by 2 columns, so a product page holds 6 buttons; any extra lines
        ' passed in are appended as station settings, such as the VISTO filters.
        File.WriteAllLines(Path.Combine(Amb.Pasta, "P.txt"), {"PR_LIN=3", "PR_COL=2"}.Concat(Posto))
        Dim p As New ClsProdutos(Amb.LigacaoUnica, Amb.Pasta)
        ' Amb.Info reads P.txt into the settings object that CarregaInformacao uses for the page
        ' size and the filters.
        Assert.True(p.CarregaInformacao(Amb.Info("P.txt"), "CFGTX.txt"), p.Message)
        Return p
    End Function

    ''' <summary>
    ''' Searches the products in order, counting from 1. When no code matches, Nothing is returned;
    ''' the filter test reads Codigo on that result and expects it to be Nothing.
    ''' </summary>
    Private Shared Function Produto(ByVal p As ClsProdutos, ByVal Codigo As String) As ListaProdutos
        For i As Integer = 1 To p.ProdutosNumero
            If p.GetProduto(i).Codigo = Codigo Then Return p.GetProduto(i)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub Mesas_GruposEPaginas_SemAsDeLocalInactivo()
        Using Amb As New Ambiente()
            Dim m As ClsMesas = Mesas(Amb)
            ' SALA's 8 tables take pages 1 and 2 (6 a page), BALCAO page 3; ESPLANADA is inactive
            Assert.Equal(10, m.MesasNumero)
            Assert.Equal(2, m.GruposNumero)
            Assert.Equal(3, m.PaginasNumero)
            Assert.Equal("BALCAO", m.GetGrupo(2).Nome)
            Assert.Equal(3, m.GetGrupo(2).Pagina)
            ' The default indexer returns a page: page 2 starts at table 7 because page 1 holds
            ' tables 1 to 6.
            Assert.Equal(7, m(2).PrimeiroItem)
            Assert.Equal(2, m.GetMesa(7).Pagina)
            Assert.Equal("Balcao 1", m.GetMesa(9).Descricao)
            ' The price level comes from the table's group, and BALCAO uses Pvp2.
            Assert.Equal(TiposPrecosToqueSeguro.Pvp2, m.GetMesa(9).Preco)
            ' the load gives its connection back, so the one of the pool serves the next load
            Assert.Equal(10, Mesas(Amb).MesasNumero)
        End Using
    End Sub

    <Fact>
    Public Sub Mesas_OcupadaEBloqueada()
        ' MesaOcupada and MesaBloqueada take an open connection from the caller rather than
        ' opening their own.
        Using Amb As New Ambiente(), Ligacao As New SqlClient.SqlConnection(Amb.Ligacao)
            Ligacao.Open()
            Dim m As ClsMesas = Mesas(Amb)
            ' In the sample rows table 2 has lines, table 4 is blocked but not occupied, and table
            ' 1 is neither.
            Assert.True(m.MesaOcupada(2, Ligacao))
            Assert.False(m.MesaOcupada(4, Ligacao))
            Assert.True(m.MesaBloqueada(4, Ligacao))
            Assert.False(m.MesaBloqueada(1, Ligacao))
        End Using
    End Sub

    <Fact>
    Public Sub Produtos_IvaSoOndeOPrecoNaoOInclui_PmcEPucSempre()
        Using Amb As New Ambiente()
            Dim p As ClsProdutos = Produtos(Amb)
            Assert.Equal(9, p.ProdutosNumero)
            ' CAFE keeps its stored price, while PMC and PUC are still filled in.
            Assert.Equal(0.7D, Produto(p, "CAFE").Pvp1)
            Assert.Equal(0.74D, Produto(p, "CAFE").PMC)
            Assert.Equal(0.37D, Produto(p, "CAFE").PUC)
            Assert.Equal(11.3D, Produto(p, "BIFE").Pvp1)
            ' For BIFE the Pvp3 level differs from Pvp1 (13.56 against 11.30), where the test name
            ' says VAT is added because that price does not include it.
            Assert.Equal(13.56D, Produto(p, "BIFE").Pvp3)
            ' Product options are joined with ";" in list order; a product without options gives
            ' an empty string.
            Assert.Equal("Sem sal;Com pao", Produto(p, "SOPA").ListaOpcoes)
            Assert.Equal("", Produto(p, "CAFE").ListaOpcoes)
            Assert.Equal(1, Produto(p, "BOLO").Local_1)
            Assert.Equal(2, Produto(p, "BOLO").Local_2)
            ' BEBIDAS 4 on page 1, PRATOS 3 on page 2, SOBREMESAS on page 3
            Assert.Equal(3, p.PaginasNumero)
            Assert.Equal("SOBREMESAS", p.GetGrupo(3).Nome)
            ' Item numbers count across groups: 4 drinks and 3 dishes take items 1 to 7, so
            ' SOBREMESAS starts at item 8.
            Assert.Equal(8, p(3).PrimeiroItem)
        End Using
    End Sub

    <Fact>
    Public Sub Produtos_FiltrosST1EST2()
        Using Amb As New Ambiente()
            ' With VISTO_1 alone, CERVEJA is filtered out, so the search returns the empty value.
            Assert.Null(Produto(Produtos(Amb, "VISTO_1=1"), "CERVEJA").Codigo)
            ' With both filters on, only two products remain and CERVEJA is the second of them.
            Dim SoST2 As ClsProdutos = Produtos(Amb, "VISTO_1=1", "VISTO_2=1")
            Assert.Equal(2, SoST2.ProdutosNumero)
            Assert.Equal("CERVEJA", SoST2.GetProduto(2).Codigo)
        End Using
    End Sub

    ''' <summary>Three juices for the bar, and an ice cream with no print location and no note.</summary>
    Private Shared Sub PorRegistar(ByVal c As ClsConta)
        ' LinhasConta is a structure, so the same variable is filled twice and each Add receives
        ' its own copy.
        Dim Linha As LinhasConta
        Linha.Produto = "SUMO" : Linha.Designacao = "SUMO" : Linha.Qt = 3 : Linha.Pvp = 2D : Linha.Local1 = 2
        c.Add(Linha)
        Linha.Produto = "GELADO" : Linha.Designacao = "GELADO" : Linha.Qt = 1 : Linha.Pvp = 2.8D : Linha.Local1 = 0
        c.Add(Linha)
    End Sub

    <Fact>
    Public Sub Conta_LeAContaDaMesaESomaAsLinhasPorRegistar()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim c As New ClsConta(Amb.Ligacao, "ANA", 1)
            ' LoadConta reads the lines already registered for M02; the lines added next are kept
            ' apart as pending lines.
            Assert.True(c.LoadConta("M02"))
            Assert.Equal(2, c.NumeroLinhasConta)
            Assert.Equal("Bife da Casa", c.GetItemConta(2).Designacao)
            PorRegistar(c)
            ' 1.40 + 11.30 registered, 6.00 + 2.80 pending
            Assert.Equal(21.5D, c.TotalConta())
            ' Pending lines count from 1 and close up after a removal: removing SUMO (3 x 2.00 =
            ' 6.00) makes GELADO item 1 and drops the total from 21.50 to 15.50.
            c.Remove(1)
            Assert.Equal("GELADO", c.GetItem(1).Produto)
            Assert.Equal(15.5D, c.TotalConta())
        End Using
    End Sub

    <Fact>
    Public Sub Conta_RegistarPedido_GravaCadaLinhaComOEstadoDeImpressao()
        Using Amb As New Ambiente(), d As New Dialogos
            Dim c As New ClsConta(Amb.Ligacao, "RUI", 4)
            c.LoadConta("M03")
            PorRegistar(c)
            ' Registering writes every pending line to MesaPedidoLinha and then empties the
            ' pending list.
            Assert.True(c.RegistarPedido())
            Assert.Equal(0, c.NumeroLinhas)
            Dim Linhas = Amb.Linhas("SELECT RefArtLinPM, StatusLinPM, OrigemLinPM, ControloUser, ObsLinPM FROM MesaPedidoLinha WHERE CodMesa = 'M03' ORDER BY IdLinPM")
            Assert.Equal(2, Linhas.Count)
            ' SUMO, which has print location 2, is saved with status 1; GELADO, which has none,
            ' gets -1. The origin is the device number 4 given to the constructor, the user is
            ' RUI, and an empty note is stored as NULL.
            Assert.Equal(1L, Convert.ToInt64(Linhas(0)(1)))
            Assert.Equal(-1L, Convert.ToInt64(Linhas(1)(1)))
            Assert.Equal(4L, Convert.ToInt64(Linhas(0)(2)))
            Assert.Equal("RUI", Linhas(0)(3))
            Assert.IsType(Of DBNull)(Linhas(1)(4))
        End Using
    End Sub

    <Fact>
    Public Sub Conta_ImprimirTicket_DeixaAMensagemTipo1()
        Using Amb As New Ambiente()
            Dim c As New ClsConta(Amb.Ligacao, "ANA", 1)
            c.LoadConta("M02")
            ' The arguments appear in the message row as device 5, user RUI and server S1, with
            ' the table M02 taken from the loaded bill, type 1 and status 0.
            Assert.True(c.ImprimirTicket(5, "RUI", "S1"))
            Dim Msg = Amb.Linhas("SELECT MesaMsg, UserMsg, TipoMsg, PdaMsg, StatusMsg, ServerMsg FROM MsgCmdTSS")
            Assert.Equal({"M02", "RUI", "1", "5", "0", "S1"}, Msg(0).Select(Function(v) Convert.ToString(v)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Utilizadores_SoOsPermitidosComASenhaDesencriptada()
        Using Amb As New Ambiente()
            ' MAU has every permission set but a password that does not decrypt. The list still
            ' holds only ANA and RUI, at indexes 0 and 1, and index 2 gives an empty string.
            Amb.Executar("INSERT INTO USERS (CODUSR, NomeUsr, CtrlUsr, PwdUsr, Permissoes) VALUES ('MAU', 'Mau', 'M1', 'danificada', '" & New String("1"c, 320) & "')")
            Dim u As New ClsGereUsers(Amb.Ligacao)
            Assert.True(u.Status)
            Assert.Equal(1, u.Count)
            Assert.Equal("ANA", u.CodigoUser(0))
            Assert.Equal("1234", u.SenhaUser(0))
            Assert.Equal("Rui Costa", u.NomeUser(1))
            Assert.Equal("", u.CodigoUser(2))
        End Using
    End Sub

    <Fact>
    Public Sub Licenca_SemRegistoOuDanificada_ERecusada()
        Using Amb As New Ambiente()
            ' With no Config row, opening the licence fails with error number 1.
            Dim Sem As New clsComandoPDA(Amb.Ligacao)
            Assert.False(Sem.AberturaLicenca())
            Assert.Equal(1, Sem.NumeroErro)
            ' A Config row whose fields do not form a licence is refused, and the error number is
            ' set.
            Amb.Executar("INSERT INTO Config (ID, NomeEmpresa, NumCtrEmpresa, NumSerieApp, Obs1, Obs2, Obs3) VALUES (2, 'x', 'y', 'z', 'a', 'b', 'c')")
            Dim Danificada As New clsComandoPDA(Amb.Ligacao)
            Assert.False(Danificada.AberturaLicenca())
            Assert.False(Danificada.Valida)
            Assert.NotEqual(0, Danificada.NumeroErro)
        End Using
    End Sub

    <Fact>
    Public Sub Licenca_OpcoesDaListaDeOpcoes()
        ' LoadDadosLicenca needs no connection: it only parses ListaOpcoes, where each character
        ' position turns one option on or off.
        Dim c As New clsComandoPDA()
        c.ListaOpcoes = "RSEETLSSP" & "  " & "NF" & "ZGA" & "N" & "  " & "rG"
        Assert.True(c.LoadDadosLicenca())
        Assert.True(c.Rede)
        Assert.Equal(ClsSSLicenca.MotorBDCyraren.SQL, c.MotorBD)
        Assert.True(c.Encomendas And c.Tesouraria And c.Profissional And c.PostoVenda And c.ToqueSeguro And c.CmdPDA And c.Assistencia)
        Assert.True(c.RecTempos And c.NumDocForn And c.Obras And c.Letras)
        Assert.False(c.ServerVendas)
        ' "?" at position 7 fails the load and turns the paid options off
        c.ListaOpcoes = "MAEET??"
        Assert.False(c.LoadDadosLicenca())
        Assert.False(c.Encomendas Or c.Tesouraria Or c.Profissional)
        Assert.Equal(ClsSSLicenca.MotorBDCyraren.Access, c.MotorBD)
    End Sub

    <Fact>
    Public Sub Posto_CodigoErradoRecusado_RegistadoEControlado()
        Using Amb As New Ambiente()
            Dim c As New clsComandoPDA(Amb.Ligacao)
            ' A wrong code is refused by both the check and the validation, which leave the
            ' unauthorised message and write nothing to PDA.
            Assert.False(c.ControlaPDA("000-000000", 3))
            Assert.False(c.ValidarPDA("000-000000", 3))
            Assert.Equal("Comando não autorizado.", c.Mensagem)
            Assert.Empty(Amb.Linhas("SELECT * FROM PDA"))
            ' After registering, the code is accepted only for device 3; the same code for device
            ' 4 is refused.
            Assert.True(c.RegistarPDA("111-222333", 3))
            Assert.True(c.ControlaPDA("111-222333", 3))
            Assert.False(c.ControlaPDA("111-222333", 4))
            ' Registering a second code for device 3 replaces the first, so the old code is
            ' refused from then on.
            Assert.True(c.RegistarPDA("444-555666", 3))
            Assert.False(c.ControlaPDA("111-222333", 3))
        End Using
    End Sub

    <Fact>
    Public Sub Ligacao_SenhaErradaDaBaseDeDados_DaOErroDeLoginDoSqlClient()
        ' The second argument puts a wrong password into Amb.Ligacao, so SqlClient itself rejects
        ' the login.
        Using Amb As New Ambiente(True, "errada"), Ligacao As New SqlClient.SqlConnection(Amb.Ligacao)
            Dim Erro As SqlClient.SqlException = Assert.Throws(Of SqlClient.SqlException)(Sub() Ligacao.Open())
            Assert.Contains("Login failed for user 'sa'", Erro.Message)
            ' The classes do not throw on a failed connection; each keeps its own wording of the
            ' failure in a message property.
            Dim c As New clsComandoPDA(Amb.Ligacao)
            Assert.Equal("Falha na abertura da ligação.", c.Mensagem)
            Assert.Equal("Falha ao abrir ligação.", New ClsGereUsers(Amb.Ligacao).Message)
        End Using
    End Sub

End Class
