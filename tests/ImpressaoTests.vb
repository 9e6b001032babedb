Imports PridaLor

''' <summary>
''' Jobs 12 and 14 through the printing classes as frmConta calls them, and the rules of the
''' printer models and .pcf layouts.
''' </summary>
Public Class ImpressaoTests

    Private Shared Function Mesa(ByVal Amb As Ambiente, ByVal Codigo As String) As ListaMesas
        Dim Mesas As New ClsMesas(Amb.Ligacao, Amb.Pasta)
        Mesas.CarregaInformacaoMesas(6, "CFGME.txt")
        For i As Integer = 1 To Mesas.MesasNumero
            If Mesas.GetMesa(i).Codigo = Codigo Then Return Mesas.GetMesa(i)
        Next
        Throw New ArgumentException(Codigo)
    End Function

    Private Shared Function Comando(ByVal Amb As Ambiente) As clsComandoPDA
        Dim c As New clsComandoPDA(Amb.Ligacao)
        c.UserCodigo = "RUI"
        c.UserNome = "Rui Costa"
        Return c
    End Function

    Private Shared Function Escrever(ByVal Amb As Ambiente, ByVal Nome As String, ByVal ParamArray Linhas() As String) As String
        File.WriteAllLines(Path.Combine(Amb.Pasta, Nome), Linhas)
        Return Nome
    End Function

    Private Shared Function Imprimir(ByVal Amb As Ambiente, ByVal CodMesa As String) As String
        Dim Conta As New clsImpContaDos(Amb.Pasta)
        Conta.AppUso = Comando(Amb)
        Assert.True(Conta.ImprimirConta(Amb.Ligacao, Mesa(Amb, CodMesa), "TESTE"), Conta.Message)
        Return File.ReadAllText(Path.Combine(Amb.Pasta, "Teste.prn"))
    End Function

    <Fact>
    Public Sub ImprimePedido_UmProduto_EscolheAsLinhasDoTipoEMarcaALinhaEnviada()
        Using Amb As New Ambiente(), d As New Dialogos
            Amb.Executar("INSERT INTO MesaPedidoLinha (CodMesa, RefArtLinPM, QtArtLinPM, PvpArtLinPM, DescLinPM, L1ImpLinPM, StatusLinPM) VALUES ('M05', 'SOPA', 1, 2.50, 'Sopa', 1, 1)")
            Dim Id As Integer = CInt(Amb.Linhas("SELECT MAX(IdLinPM) FROM MesaPedidoLinha")(0)(0))
            Dim Pedido As New clsImpPedidoDos(Amb.Ligacao, Amb.Pasta)
            Pedido.AppUso = Comando(Amb)
            Pedido.ImprimePedido("COZINHA", 1, "SOPA", "Sopa do Dia", "Sem sal", Mesa(Amb, "M05"), 2, Id)
            Assert.Empty(d.Mensagens)
            Dim Talao As String = File.ReadAllText(Path.Combine(Amb.Pasta, "Cozinha.prn"))
            Assert.Contains("ANULAR Mesa 5", Talao)
            Assert.DoesNotContain("PEDIDO", Talao)
            Assert.Contains("     2 Sopa do Dia", Talao)
            Assert.Contains("Sem sal", Talao)
            Assert.Equal(0L, Convert.ToInt64(Amb.Linhas("SELECT StatusLinPM FROM MesaPedidoLinha WHERE IdLinPM = " & Id)(0)(0)))
            Pedido.ImprimePedido("COZINHA", 0, "SOPA", "Sopa do Dia", "", Mesa(Amb, "M05"), 1, 0)
            Assert.Contains("PEDIDO Mesa 5", File.ReadAllText(Path.Combine(Amb.Pasta, "Cozinha.prn")))
        End Using
    End Sub

End Class
