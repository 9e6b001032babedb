Imports PridaLor
Imports PridaLor.Cyraren.SSCriptar

''' <summary>The settings files: InstSS.txt, the station's CFGPOSTO, CFG.TXT and the printer models.</summary>
Public Class ConfiguracaoTests

    <Fact>
    Public Sub InstSS_LidoGravadoELidoOutraVez_MantemOsValoresEMontaALigacao()
        Using Amb As New Ambiente(False)
            Dim Senha As New Cls2001Criptar
            ' The stored password is built the same way as in the password test: a digit prefix,
            ' "abc" shifted down by three, two trailing characters, all encrypted with key "sa".
            ' The expected PWD=abc shows the [SS] marker makes the reader decode it.
            Senha.DoEncrypta("10" & String.Concat("abc".Select(Function(ch) Chr(Asc(ch) - 3))) & "zz", "sa")
            ' The file mixes key cases ("server"), a space before "=", a non-numeric tail on ID
            ' and a line without "=". The expected connection string shows DATABASE is fixed at
            ' TOQUESS whatever the file says, and ID=12abc yields 12.
            File.WriteAllLines(Path.Combine(Amb.Pasta, "InstSS.txt"), {"server=srv,1500", "DATABASE =ignorada", "PWD=[SS]" & Senha.Texto, _
                "ID=12abc", "CODG=123-456789", "BT_C=2", "BT_T=1", "IMP_G=1", "TIP_I=2", "LT_MESA=0", "COD_S=S9", "semigual"})
            Dim Cfg As New ClsGetConnection(Amb.Pasta)
            Assert.True(Cfg.GetConnection("InstSS.txt"))
            Assert.Equal("SERVER=srv,1500;DATABASE=TOQUESS;User ID=sa;PWD=abc;CONNECT TIMEOUT=15;TRUSTED_CONNECTION=No;", Cfg.ConnectionString)
            Assert.Equal(12, Cfg.ID)
            ' BT_C=2 reads as False while BT_T=1 reads as True.
            Assert.False(Cfg.BtConta)
            Assert.True(Cfg.BtTicket)
            ' LT_MESA=0 gives a font size of 8, so zero is replaced by that value.
            Assert.Equal(8, Cfg.LetraSizeMesa)
            ' Changing a value before writing proves the write saves the object's current state,
            ' not the lines that were read.
            Cfg.BtLinMesa = 4
            Assert.True(Cfg.GravarFicheiro("InstSS.txt"))
            Dim Lido As New ClsGetConnection(Amb.Pasta)
            Lido.GetConnection("InstSS.txt")
            Assert.Equal(Cfg.ConnectionString, Lido.ConnectionString)
            Assert.Equal("123-456789", Lido.CodigoAcesso)
            Assert.Equal(12, Lido.ID)
            Assert.Equal(4, Lido.BtLinMesa)
            Assert.True(Lido.ImpGlobal)
            Assert.Equal(2, Lido.TipoImportacao)
            Assert.Equal("S9", Lido.CodServer)
            Assert.False(Lido.BtConta)
        End Using
    End Sub

    <Fact>
    Public Sub CfgPosto_PrecoLocaisVistosEGrelhas()
        Using Amb As New Ambiente(False)
            ' PRECO=2 selects Pvp3, so the level counts from 0 for Pvp1. Both "LOCAL1" and
            ' "local10" are read, so key case does not matter and locations go up to 10.
            File.WriteAllLines(Path.Combine(Amb.Pasta, "P.txt"), {"PRECO=2", "LOCAL1=COZINHA", "local10=BAR", "VISTO_1=1", "VISTO_2=2", "ME_LIN=0", "PR_COL=4", "MODELO3=CONTA2"})
            Dim Dados As New clsDadosApp(Amb.Pasta, "1.0")
            Assert.True(Dados.CarregaConfiguracao("P.txt"))
            Assert.Equal(TiposPrecosToqueSeguro.Pvp3, Dados.PrecoTipo)
            Assert.Equal("COZINHA", Dados.ModeloLocal(1))
            Assert.Equal("BAR", Dados.ModeloLocal(10))
            ' Location 11 is past the range and returns an empty string rather than failing.
            Assert.Equal("", Dados.ModeloLocal(11))
            Assert.True(Dados.ProdutoVisto1)
            ' VISTO_2=2 reads as False; only VISTO_1=1 turns its flag on here.
            Assert.False(Dados.ProdutoVisto2)
            Assert.Equal("CONTA2", Dados.ModeloConta)
            ' missing or 0 in the file: 6 rows and 3 columns; a value set by InstSS.txt comes first
            Assert.Equal(6, Dados.MesaLin)
            Assert.Equal(3, Dados.MesaCol)
            Assert.Equal(4, Dados.ProdutoCol)
            ' A value set on the object replaces the default of 6 rows.
            Dados.MesaLin = 2
            Assert.Equal(2, Dados.MesaLin)
            ' A missing file makes the load return False and leaves a message that starts with the
            ' CONFIGURAÇÕES: prefix.
            Assert.False(Dados.CarregaConfiguracao("falta.txt"))
            Assert.StartsWith("CONFIGURAÇÕES:", Dados.Message)
        End Using
    End Sub

    <Fact>
    Public Sub CfgTxt_UmaLinhaPorPosto_ForaDosLimitesDaND()
        Using Amb As New Ambiente(False)
            ' CFG.txt comes from the environment and holds one line per station.
            Dim Cfg As New ClsCfg(Amb.Pasta)
            Assert.True(Cfg.CarregaConfiguracoes())
            Assert.Equal(2, Cfg.NumeroLinhas)
            ' TextoConfiguracao counts from 1, so index 2 is the second station; index 3, past the
            ' two lines, gives the #N/D# marker instead of failing.
            Assert.Equal("POSTO 1 - BAR", Cfg.TextoConfiguracao(2))
            Assert.Equal("#N/D#", Cfg.TextoConfiguracao(3))
            ' CFGPOSTO.txt is the settings file of the first, unsuffixed station.
            Assert.Equal("CFGPOSTO.txt", Cfg.FileConfigurar)
            File.Delete(Path.Combine(Amb.Pasta, "CFG.txt"))
            ' Without CFG.txt the load fails and the line count drops back to 0.
            Assert.False(Cfg.CarregaConfiguracoes())
            Assert.Equal(0, Cfg.NumeroLinhas)
        End Using
    End Sub

    <Fact>
    Public Sub ModeloImpressora_LeSequenciasMargemEOpcoes()
        Using Amb As New Ambiente(False)
            ' Sequences are written as three-digit character codes separated by spaces, as "027
            ' 064 018" becoming Chr(27) & "@" & Chr(18). Keys may be lower case and have spaces
            ' around "=".
            File.WriteAllLines(Path.Combine(Amb.Pasta, "IMP.txt"), {"RESET=027 064 018", "cond = 015", "ESQ=3", "TOPO=2", "PRINTER=saida.prn", "CANCELMSG=1"})
            Dim Imp As New clsCtrImp(Amb.Pasta)
            ' The model name is passed without ".txt"; the file read is IMP.txt in the folder.
            Assert.True(Imp.LoadImpressora("IMP"))
            Assert.Equal(Chr(27) & "@" & Chr(18), Imp.Reset)
            ' The lookup trims the key and ignores its case, so " Cond " finds the line written as
            ' "cond".
            Assert.Equal(Chr(15), Imp.SequenciaEscape(" Cond "))
            ' ESQ=3 becomes a left margin of three spaces, while TOPO is kept as text.
            Assert.Equal("   ", Imp.MargemEsq)
            Assert.Equal("2", Imp.Topo)
            Assert.Equal("saida.prn", Imp.Printer)
            Assert.True(Imp.CancelMsg)
            ' PRINTER is an option, not a sequence, so SequenciaEscape returns an empty string for
            ' it.
            Assert.Equal("", Imp.SequenciaEscape("PRINTER"))
            Assert.False(Imp.LoadImpressora("FALTA"))
            ' A missing model file returns False with a message that starts with the LER CFG'S:
            ' prefix.
            Assert.StartsWith("LER CFG'S:", Imp.Message)
        End Using
    End Sub

End Class
