Imports PridaLor

''' <summary>The start, the station, the terminal's settings and the import.</summary>
Public Class ArranqueTests

    ''' <summary>
    ''' Shows the main window over the test folder, then pumps the message queue once so that work
    ''' queued on showing has run before the caller reads LblEstado. Answers for any dialog the
    ''' start opens, such as the station list, must already be queued on the Dialogos before this
    ''' call.
    ''' </summary>
    Private Shared Function Abrir(ByVal Amb As Ambiente, ByVal d As Dialogos) As frmMain
        Dim Janela As New frmMain(Amb.Pasta)
        Janela.Show()
        Application.DoEvents()
        Return Janela
    End Function

    <Fact>
    Public Sub Arranque_SemBaseDeDados_MostraAFalhaNaJanela()
        ' Ambiente(False) is the case this test names as having no database: the start must report
        ' the failed connection and the NÃO OPERACIONAL marker.
        Using Amb As New Ambiente(False), d As New Dialogos
            ' Pressing select with no index set accepts the list's default entry, so the start
            ' goes on to the database step.
            d.Responder(Of frmListaCfg)(Sub(f) f.Botao_Sel.PerformClick())
            Dim Janela As frmMain = Abrir(Amb, d)
            Assert.Contains("Falha na abertura da ligação.", Janela.LblEstado.Text)
            Assert.Contains("NÃO OPERACIONAL", Janela.LblEstado.Text)
            ' The connection failure is reported only in the status label; an empty Mensagens
            ' shows no message box was raised for it.
            Assert.Empty(d.Mensagens)
            Janela.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Arranque_ComOsDadosDeExemplo_RecusaALicencaESemLicencaNaoEOperacional()
        ' The default Ambiente carries the sample rows, which open the connection but give no
        ' valid licence, so the status shows the licence refusal and the unauthorised command
        ' together.
        Using Amb As New Ambiente(), d As New Dialogos
            d.Responder(Of frmListaCfg)(Sub(f) f.Botao_Sel.PerformClick())
            Dim Janela As frmMain = Abrir(Amb, d)
            Assert.Contains("Licença não foi aberta.", Janela.LblEstado.Text)
            Assert.Contains("Comando não autorizado.", Janela.LblEstado.Text)
            Assert.Contains("NÃO OPERACIONAL", Janela.LblEstado.Text)
            ' These counts come from the sample rows: the 2 allowed users and the 10 tables that
            ' the table tests also find.
            Assert.Contains("UTILIZADORES: 2  MESAS: 10", Janela.LblEstado.Text)
            Janela.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Arranque_SemInstSS_CriaOFicheiroComOsValoresDeOrigem()
        Using Amb As New Ambiente(False), d As New Dialogos
            ' With InstSS.txt removed, the start has to write a fresh one before it can read the
            ' settings.
            File.Delete(Path.Combine(Amb.Pasta, "InstSS.txt"))
            ' Exit on the station list ends the start after the settings step, which is all this
            ' test needs.
            d.Responder(Of frmListaCfg)(Sub(f) f.Botao_sair.PerformClick())
            Dim Janela As frmMain = Abrir(Amb, d)
            Assert.Contains("Foi criado um novo ficheiro", Janela.LblEstado.Text)
            ' The only message box raised is the notice about the new file; the status label
            ' carries the same notice.
            Assert.Single(d.Mensagens)
            ' The file is read back from disk, so the default access code must be in the written
            ' file, not only held in memory.
            Assert.Contains("CODG=999-999999", File.ReadAllText(Path.Combine(Amb.Pasta, "InstSS.txt")))
            Janela.Close()
        End Using
    End Sub

    <Fact>
    Public Sub EscolherPosto_OSegundoPosto_UsaOsFicheirosComSufixo01()
        Using Amb As New Ambiente(), d As New Dialogos
            d.Responder(Of frmListaCfg)(Sub(f)
                                            ' Index 1 is the second entry of CFG.txt; its files
                                            ' carry the suffix 01, while the first entry's files
                                            ' have none.
                                            f.ListaCfgs.SelectedIndex = 1
                                            f.Botao_Sel.PerformClick()
                                        End Sub)
            Dim Janela As frmMain = Abrir(Amb, d)
            ' station 1 (CFGME01, CFGTX01): the two counter tables and the four drinks
            Assert.Contains("POSTO: POSTO 1 - BAR", Janela.LblEstado.Text)
            ' Two tables and four products can only come from CFGME01 and CFGTX01, because the
            ' unsuffixed files of the sample give 10 tables.
            Assert.Contains("MESAS: 2  PRODUTOS: 4", Janela.LblEstado.Text)
            Janela.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Configurar_GravaInstSSETestaALigacaoGravada()
        Using Amb As New Ambiente(), d As New Dialogos
            ' Only ID and the ticket box change; every other field keeps what the form loaded from
            ' InstSS.txt. The Registo tab is selected before btGrava is pressed, as a user would
            ' have it, and Close ends the modal dialog.
            d.Responder(Of frmCfg)(Sub(f)
                                       f.EcrID.Text = "7"
                                       f.chkTicket.Checked = False
                                       f.TabControl1.SelectedTab = f.Registo
                                       f.btGrava.PerformClick()
                                       f.Close()
                                   End Sub)
            ' ShowDialog blocks until the queued response has pressed save and closed the form.
            Dim Janela As New frmCfg(Amb.Pasta)
            Janela.ShowDialog()
            ' Saving also opens a connection with the saved values, and the operational message
            ' shows that check succeeded.
            Assert.Contains("LIGAÇÃO ESTÁ OPERACIONAL", d.Mensagens)
            ' A new reader loads the file from disk, so the asserts see what was written rather
            ' than the form's own object.
            Dim Lido As New ClsGetConnection(Amb.Pasta)
            Lido.GetConnection("InstSS.txt")
            Assert.Equal(7, Lido.ID)
            Assert.False(Lido.BtTicket)
            ' COD_S was not touched on the form, so the value from the sample InstSS.txt must
            ' survive the rewrite.
            Assert.Equal("S1", Lido.CodServer)
        End Using
    End Sub

    <Fact>
    Public Sub Configurar_ComOServidorErrado_DizQueFalhou()
        Using Amb As New Ambiente(), d As New Dialogos
            d.Responder(Of frmCfg)(Sub(f)
                                       ' This server address is expected to refuse the connection,
                                       ' so the check that follows saving must fail.
                                       f.EcrServer.Text = "127.0.0.1,1"
                                       f.TabControl1.SelectedTab = f.Registo
                                       f.btGrava.PerformClick()
                                       f.Close()
                                   End Sub)
            Dim Janela As New frmCfg(Amb.Pasta)
            Janela.ShowDialog()
            ' The failure can be worded in either of two ways; the test accepts any message that
            ' starts with one of these prefixes.
            Assert.Contains(d.Mensagens, Function(m) m.StartsWith("VERIFIQUE LIGAÇÃO:") Or m.StartsWith("FALHA NA LIGAÇÃO:"))
        End Using
    End Sub

    ''' <summary>The program folder without its station files, and InstSS.txt read.</summary>
    Private Shared Function SemFicheirosDosPostos(ByVal Amb As Ambiente) As ClsGetConnection
        ' Removes every file in the program folder whose name starts with CFG, so any such file
        ' found afterwards must have come from the import.
        For Each f As String In Directory.GetFiles(Amb.Pasta, "CFG*")
            File.Delete(f)
        Next
        Dim Cfg As New ClsGetConnection(Amb.Pasta)
        ' Reading InstSS.txt first sets the import type and other settings that CopiarCfg uses.
        Cfg.GetConnection("InstSS.txt")
        Return Cfg
    End Function

    <Fact>
    Public Sub Importar_CopiaCfgEOsFicheirosDeCadaPosto()
        Using Amb As New Ambiente(False)
            ' Adding a CHA line to the copy in Rede makes the imported CFGTX01.txt differ from any
            ' earlier copy, so the final check proves the file really came from Rede.
            File.AppendAllText(Path.Combine(Amb.Pasta, "Rede", "CFGTX01.txt"), "BEBIDAS             CHA                 CHA                 0 2 " & vbCrLf)
            Dim Cfg As ClsGetConnection = SemFicheirosDosPostos(Amb)
            ' For the two stations in CFG.txt, the copy yields CFG.txt plus CFGPOSTO, CFGME and
            ' CFGTX for each station: without a suffix for the first, with 01 for the second,
            ' seven files in all.
            Assert.True(Cfg.CopiarCfg(Amb.Pasta))
            For Each Nome As String In {"CFG.txt", "CFGPOSTO.txt", "CFGME.txt", "CFGTX.txt", "CFGPOSTO01.txt", "CFGME01.txt", "CFGTX01.txt"}
                Assert.True(File.Exists(Path.Combine(Amb.Pasta, Nome)), Nome)
            Next
            Assert.Contains("CHA", File.ReadAllText(Path.Combine(Amb.Pasta, "CFGTX01.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub Importar_PorTipo_SoCopiaOsFicheirosDoTipo()
        Using Amb As New Ambiente(False)
            ' TIP_I 1: CFGPOSTO and CFGTX; 2: CFGPOSTO and CFGME
            Amb.Definir("TIP_I", "1")
            Dim Cfg As ClsGetConnection = SemFicheirosDosPostos(Amb)
            Assert.True(Cfg.CopiarCfg(Amb.Pasta))
            ' Type 1 brings CFGTX but not CFGME, for both the suffixed and the unsuffixed station.
            Assert.True(File.Exists(Path.Combine(Amb.Pasta, "CFGTX01.txt")))
            Assert.False(File.Exists(Path.Combine(Amb.Pasta, "CFGME01.txt")))
            Assert.False(File.Exists(Path.Combine(Amb.Pasta, "CFGME.txt")))
            ' Switching to type 2 and copying only the line with suffix 01 must now bring CFGME01.
            Cfg.TipoImportacao = 2
            Assert.True(Cfg.CopiarLinhaCFG(Amb.Pasta, "01"))
            Assert.True(File.Exists(Path.Combine(Amb.Pasta, "CFGME01.txt")))
        End Using
    End Sub

End Class
