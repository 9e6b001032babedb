Imports PridaLor.Cyraren.RotinasBase
Imports PridaLor.Cyraren.SSCriptar

''' <summary>The encryption that the licence, the users' passwords and InstSS.txt rest on.</summary>
Public Class CriptarTests

    <Fact>
    Public Sub Encriptar_DevolveOTextoComAMesmaChave_EmTextoQueCabeNoCampo()
        ' Leading and trailing spaces, accented letters, a "]" and 52 padding characters check
        ' that the round trip keeps every character and that a long text still fits 150
        ' characters.
        Dim Texto As String = "  Licença de Instalação SS] " & New String("x"c, 52)
        Dim c As New clsSSCriptar
        c.DoEncrypta(Texto, "TCAF")
        Dim Encriptado As String = c.Texto
        ' The result has at most 150 characters, no space at either end or inside, and no single
        ' quote, so it can be stored as a trimmed field and placed inside quoted SQL text.
        Assert.True(Encriptado.Length <= 150)
        Assert.Equal(Encriptado.Trim(), Encriptado)
        Assert.DoesNotContain("'", Encriptado)
        Assert.DoesNotContain(" ", Encriptado)
        c.DoDescrypta(Encriptado, "TCAF")
        Assert.True(c.Valido)
        Assert.Equal(Texto, c.Texto)
    End Sub

    <Fact>
    Public Sub Desencriptar_ComChaveErradaOuTextoDanificado_NaoEValido()
        Dim c As New clsSSCriptar
        c.DoEncrypta("1234", "ANAA1")
        Dim Encriptado As String = c.Texto
        ' The wrong key leaves Valido False and Texto empty, instead of returning scrambled text.
        c.DoDescrypta(Encriptado, "ANAA2")
        Assert.False(c.Valido)
        Assert.Equal("", c.Texto)
        ' Changing only the first character is enough to make the check fail.
        c.DoDescrypta("X" & Encriptado.Substring(1), "ANAA1")
        Assert.False(c.Valido)
        ' Input that is not in the encoded form and an empty string are both reported through
        ' Valido, with no exception.
        c.DoDescrypta("não é base64", "ANAA1")
        Assert.False(c.Valido)
        c.DoDescrypta("", "ANAA1")
        Assert.False(c.Valido)
    End Sub

    <Fact>
    Public Sub CodigoSeguranca_TemAFormaDosCodigosEDependeDoTextoEDaChave()
        Dim c As New clsSSCriptar
        ' The text is six digits followed by ten zeros; the security code must still have the
        ' ddd-dddddd form.
        c.DoEncrypta("000001" & "0000000000", "1")
        Dim Codigo As String = c.CodigoSeguranca
        Assert.Matches("^\d{3}-\d{6}$", Codigo)
        c.DoEncrypta("000001" & "0000000000", "2")
        ' Changing only the key, or only the text, changes the code.
        Assert.NotEqual(Codigo, c.CodigoSeguranca)
        c.DoEncrypta("000002" & "0000000000", "1")
        Assert.NotEqual(Codigo, c.CodigoSeguranca)
    End Sub

    <Fact>
    Public Sub DescodificarSenha_SenhaSSDaBaseDeDados_DaOTextoClaro()
        ' "10" makes the shift 10 Mod 7 = 3; the last two characters are dropped
        Dim Guardado As String = "10" & String.Concat("Exemplo.2026".Select(Function(ch) Chr(Asc(ch) - 3))) & "zz"
        Dim c As New Cls2001Criptar
        c.DoEncrypta(Guardado, "sa")
        Assert.Equal("Exemplo.2026", GlobaisGerais.DescodificarSenha("[SS]" & c.Texto))
        ' With the [SS] marker, a payload that does not decrypt gives an empty string; without the
        ' marker, the value is returned as it is.
        Assert.Equal("", GlobaisGerais.DescodificarSenha("[SS]danificada"))
        Assert.Equal("simples", GlobaisGerais.DescodificarSenha("simples"))
    End Sub

End Class
