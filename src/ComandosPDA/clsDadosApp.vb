' Holds the application's configuration and load status for the ComandosPDA screens. The
' constructor first fills every field with built-in defaults and stores the folder path.
' CarregaConfiguracao then reads a key=value file from that folder and overwrites the matching
' fields. Ok and Message report how that load went. The grid-size getters pick a value in layers:
' a nonzero value set through the property wins, then a nonzero value from the file, then a fixed
' fallback. Callers should construct the object, call CarregaConfiguracao, and only then read the
' properties.
Imports System.IO


Namespace ComandosPDA

    Public Class clsDadosApp
        ''' <summary>
        ''' m_Path is the folder that CarregaConfiguracao joins with the file name. m_versao gets a
        ''' default during initialisation, but the constructor argument replaces it.
        ''' </summary>
        Private m_Path, m_versao, m_ConnectionString As String
        Private m_ModeloConta As String
        Private m_ProdutoLin, m_ProdutoCol As Integer
        Private m_MesaLin, m_MesaCol As Integer
        ''' <summary>
        ''' These *Cfg fields change only through the grid property setters, and they start at 0. A
        ''' nonzero value here takes priority over what the file supplied.
        ''' </summary>
        Private m_ProdutoLinCfg, m_ProdutoColCfg As Integer
        Private m_MesaLinCfg, m_MesaColCfg As Integer
        Private m_LetraSizeMesa As Integer
        Private m_LetraSizeProd As Integer
        ''' <summary>
        ''' Ten slots filled from the keys LOCAL1 to LOCAL10. Callers read them 1-based through
        ''' ModeloLocal.
        ''' </summary>
        Private m_ModeloLocal(9) As String
        Private m_ProdutoVisto1, m_ProdutoVisto2 As Boolean , m_MostraPrecos As Boolean
        Private m_MesaAuto, m_PedidosManuais, m_PedidosControlo As Boolean
        Private m_TipoPreco As TiposPrecosToqueSeguro
        Private m_Mesa As String
        Private m_CorMesaOcupada, m_CorMesaLivre As System.Drawing.Color
        Private m_CorMesaActual, m_CorMesaBloqueada As System.Drawing.Color
        Private m_BtConta, m_BtTicket, m_ImpServer As Boolean
        Private m_TipoImportacao As Integer
        Private m_CodServer As String
        '---------------- Estado --------------------------
        Private m_Ok As Boolean
        ''' <summary>
        ''' Starts with a "not loaded" text and is replaced only when loading throws. A successful
        ''' load leaves the old text in place, so check Ok before showing Message.
        ''' </summary>
        Private m_Message As String
        Private m_Codigo As String
        Private m_ID As Integer
        Private m_Chave As String
        '-------------------------------------------------------------------------
        '----------------------  Propriedades: Dados -----------------------
        Public Property ID() As Integer
            Get
                Return m_ID
            End Get
            Set(ByVal Value As Integer)
                m_ID = Value
            End Set
        End Property

        Public Property Chave() As String
            Get
                Return m_Chave
            End Get
            Set(ByVal Value As String)
                m_Chave = Value
            End Set
        End Property

        Public Property Codigo() As String
            Get
                Return m_Codigo
            End Get
            Set(ByVal Value As String)
                m_Codigo = Value
            End Set
        End Property

        ''' <summary>
        ''' Can be set directly, but a PRECO key read later by CarregaConfiguracao overwrites it.
        ''' </summary>
        Public Property PrecoTipo() As TiposPrecosToqueSeguro
            Get
                Return m_TipoPreco
            End Get
            Set(ByVal Value As TiposPrecosToqueSeguro)
                m_TipoPreco = Value
            End Set
        End Property
        Public Property Mesa() As String
            Get
                Return m_Mesa
            End Get
            Set(value As String)
                m_Mesa = value
            End Set
        End Property
        ''' <summary>
        ''' Read-only and fixed at red; no setter or field can change it.
        ''' </summary>
        Public ReadOnly Property CorMesaBloqueada() As System.Drawing.Color
            Get
                Return Drawing.Color.Red
            End Get


        End Property
        Public ReadOnly Property CorMesaActual() As System.Drawing.Color
            Get
                Return Drawing.Color.White
            End Get


        End Property

        Public Property CorMesaLivre() As System.Drawing.Color
            Get
                Return m_CorMesaLivre
            End Get
            Set(value As System.Drawing.Color)
                m_CorMesaLivre = value
            End Set
        End Property

        Public ReadOnly Property CorMesaOcupada() As System.Drawing.Color
            Get
                Return Drawing.Color.Blue
            End Get

        End Property

        Public ReadOnly Property Message() As String
            Get
                Return m_Message
            End Get

        End Property

        Public ReadOnly Property Ok() As Boolean
            Get
                Return m_Ok
            End Get

        End Property

        Public ReadOnly Property PedidosControlo() As Boolean
            Get
                Return m_PedidosControlo
            End Get

        End Property
        Public ReadOnly Property PedidosManuais() As Boolean
            Get
                Return m_PedidosManuais
            End Get

        End Property
        Public ReadOnly Property MesaAuto() As Boolean
            Get
                Return m_MesaAuto
            End Get

        End Property
        Public ReadOnly Property MostraPrecos() As Boolean
            Get
                Return m_MostraPrecos
            End Get

        End Property
        Public ReadOnly Property ProdutoVisto2() As Boolean
            Get
                Return m_ProdutoVisto2
            End Get

        End Property
        Public ReadOnly Property ProdutoVisto1() As Boolean
            Get
                Return m_ProdutoVisto1
            End Get

        End Property
        ''' <summary>
        ''' Example: with no override, ME_COL=4 in the file gives 4. If the key is absent after a
        ''' load, the field was zeroed, so the result is 3. If no load ever ran, the constructor
        ''' default 2 is returned.
        ''' </summary>
        Public Property MesaCol() As Integer
            Get
                Dim value As Integer
                value = m_MesaColCfg
                If value = 0 Then
                    value = m_MesaCol
                    If value = 0 Then value = 3
                End If
                Return value
            End Get
            Set(value As Integer)
                ' Storing 0 clears the override, so the getter falls back to the file value again.
                m_MesaColCfg = value
            End Set
        End Property
        ''' <summary>
        ''' Same layering as MesaCol, with 6 as the last fallback and 5 as the constructor default.
        ''' </summary>
        Public Property MesaLin() As Integer
            Get
                Dim value As Integer
                value = m_MesaLinCfg
                If value = 0 Then
                    value = m_MesaLin
                    If value = 0 Then value = 6
                End If
                Return value
            End Get
            Set(value As Integer)
                m_MesaLinCfg = value
            End Set
        End Property
        ''' <summary>
        ''' Same layering as MesaCol: override, then PR_COL, then 3.
        ''' </summary>
        Public Property ProdutoCol() As Integer
            Get
                Dim value As Integer
                value = m_ProdutoColCfg
                If value = 0 Then
                    value = m_ProdutoCol
                    If value = 0 Then value = 3
                End If
                Return value
            End Get
            Set(value As Integer)
                m_ProdutoColCfg = value
            End Set
        End Property
        ''' <summary>
        ''' Same layering as MesaCol: override, then PR_LIN, then 6.
        ''' </summary>
        Public Property ProdutoLin() As Integer
            Get
                Dim value As Integer
                value = m_ProdutoLinCfg
                If value = 0 Then
                    value = m_ProdutoLin
                    If value = 0 Then value = 6
                End If
                Return value
            End Get
            Set(value As Integer)
                m_ProdutoLinCfg = value
            End Set
        End Property
        Public Property LetraSizeProd() As Integer
            Get
                ' A 0 is replaced by 8 and stored, so setting 0 makes the next read return 8.
                ' Negative values are returned unchanged.
                If m_LetraSizeProd = 0 Then m_LetraSizeProd = 8
                Return m_LetraSizeProd
            End Get
            Set(value As Integer)
                m_LetraSizeProd = value
            End Set
        End Property
        Public Property LetraSizeMesa() As Integer
            Get
                ' Same lazy default of 8 as LetraSizeProd.
                If m_LetraSizeMesa = 0 Then m_LetraSizeMesa = 8
                Return m_LetraSizeMesa
            End Get
            Set(value As Integer)
                m_LetraSizeMesa = value
            End Set
        End Property
        Public ReadOnly Property ModeloConta() As String
            Get
                Return m_ModeloConta
            End Get

        End Property
        Public ReadOnly Property Path() As String
            Get
                Return m_Path
            End Get

        End Property
        Public ReadOnly Property Versao() As String
            Get
                Return m_versao
            End Get

        End Property
        Public Property ConnectionString() As String
            Get
                Return Me.m_ConnectionString
            End Get
            Set(ByVal Value As String)
                Me.m_ConnectionString = Value
            End Set
        End Property

        ''' <summary>
        ''' Order matters here: initialisation writes "1.1.0" into m_versao, and only then is it
        ''' overwritten by the Versao argument.
        ''' </summary>
        Public Sub New(ByVal CfgPath As String, ByVal Versao As String)
            Inicializa_Propriedades(CfgPath)
            m_versao = Versao
        End Sub

        ''' <summary>
        ''' Called from the constructor, and its return value is not used. m_ImpServer,
        ''' m_TipoImportacao and m_CodServer are not set here, so they keep their type defaults:
        ''' False, 0 and Nothing.
        ''' </summary>
        Private Function Inicializa_Propriedades(ByVal CfgPath As String)
            Me.m_Path = ""
            Me.m_versao = "1.1.0"
            Me.m_ConnectionString = ""
            Me.m_ModeloConta = "CONTA"
            Me.m_ProdutoCol = 2
            Me.m_ProdutoLin = 5
            Me.m_MesaCol = 2
            Me.m_MesaLin = 5
            m_LetraSizeMesa = 0
            m_LetraSizeProd = 0

            For i As Integer = 0 To 9
                Me.m_ModeloLocal(i) = ""
            Next
            Me.m_ProdutoVisto1 = False
            Me.m_ProdutoVisto2 = False
            Me.m_MostraPrecos = False
            Me.m_MesaAuto = False
            ' Manual orders are the one flag that defaults to True. A PEDIDOS_MAN key with any
            ' value other than 1 turns it off.
            Me.m_PedidosManuais = True
            Me.m_PedidosControlo = False
            Me.m_Ok = False
            Me.m_TipoPreco = TiposPrecosToqueSeguro.Pvp1
            Me.m_Message = "Configurações não carregadas"
            Me.m_Path = CfgPath
            Me.m_Codigo = "000-000000"
            Me.m_ID = 0
            Me.m_Chave = ""
            Me.m_BtConta = True
            Me.m_BtTicket = False
        End Function

        Public Function ModeloLocal(ByVal Index As Integer) As String
            ' Takes a 1-based index. Anything outside 1 to 10 returns an empty string instead of
            ' throwing. ModeloLocal(1) reads slot 0.
            If Index < 1 Or Index > 10 Then
                Return ""
            Else
                Return m_ModeloLocal(Index - 1)
            End If

        End Function

        Private Function PathApp() As String
            Dim s As String = ""
            Dim l As Integer = s.Length - 1
            While l >= 0
                If "\" = s.Chars(l) Then Exit While
                l -= 1
            End While
            If l > 0 Then Return s.Substring(0, l)
            Return Nothing
        End Function

     
        Public Property BtConta() As Boolean
            Get
                Return m_BtConta
            End Get
            Set(ByVal Value As Boolean)
                m_BtConta = Value
            End Set
        End Property

        Public Property BtTicket() As Boolean
            Get
                Return m_BtTicket
            End Get
            Set(ByVal Value As Boolean)
                m_BtTicket = Value
            End Set
        End Property

        Public Property ImpServer() As Boolean
            Get
                Return m_ImpServer
            End Get
            Set(ByVal Value As Boolean)
                m_ImpServer = Value
            End Set
        End Property
        ''' <summary>
        ''' Stays Nothing until a caller sets it, because neither initialisation nor the file loader
        ''' touches it.
        ''' </summary>
        Public Property CodServer() As String
            Get
                Return m_CodServer
            End Get
            Set(value As String)
                m_CodServer = value
            End Set
        End Property

        ''' <summary>
        ''' Only changes through this setter; no file key maps to it.
        ''' </summary>
        Public Property TipoImportacao() As Integer
            Get
                Return Me.m_TipoImportacao
            End Get
            Set(ByVal Value As Integer)
                Me.m_TipoImportacao = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns True when the whole file was read. The key is the text before the first "=",
        ''' upper-cased but not trimmed, so "PR_LIN = 5" has the key "PR_LIN " and is ignored. Lines
        ''' without "=", or starting with it, are skipped. Unknown keys are ignored, and a repeated
        ''' key keeps its last value.
        ''' </summary>
        Public Function CarregaConfiguracao(FileCfg As String) As Boolean
            Dim R As FileStream
            Dim p As Integer
            Dim S As String
            Dim Sr As StreamReader
            Try
                ' Zeroing these means a key missing from the file falls through to the getters'
                ' fixed fallbacks (3/6), not the constructor's 2/5. They stay zero even if opening
                ' the file then fails.
                Me.m_ProdutoCol = 0
                Me.m_ProdutoLin = 0
                Me.m_MesaLin = 0
                Me.m_MesaCol = 0
                ' The file opens read-only and allows other readers while it is in use. A missing
                ' file throws here, before R is assigned.
                R = New FileStream(Path & "\" & FileCfg, FileMode.Open, FileAccess.Read, FileShare.Read)
                Sr = New StreamReader(R)
                Sr.BaseStream.Seek(0, SeekOrigin.Begin)
                While (Sr.Peek() > -1)
                    S = Sr.ReadLine()
                    ' The padding is removed again by the Trim applied to each value, so it never
                    ' reaches the stored strings.
                    S = S + Space(20)
                    p = S.IndexOf("=")
                    If p > 0 Then
                        Select Case UCase(S.Substring(0, p))
                            Case "MODELO3"
                                Me.m_ModeloConta = "" & S.Substring(p + 1).Trim
                            Case "PR_LIN"
                                ' Val reads the leading number, so "5 linhas" gives 5 and text
                                ' like "abc" gives 0, which the getters then treat as absent.
                                Me.m_ProdutoLin = Val("" & S.Substring(p + 1).Trim)
                            Case "PR_COL"
                                Me.m_ProdutoCol = Val("" & S.Substring(p + 1).Trim)
                            Case "ME_LIN"
                                Me.m_MesaLin = Val("" & S.Substring(p + 1).Trim)
                            Case "ME_COL"
                                Me.m_MesaCol = Val("" & S.Substring(p + 1).Trim)
                            Case "LOCAL1"
                                ' The value keeps its original case; only the key is upper-cased.
                                Me.m_ModeloLocal(0) = "" & S.Substring(p + 1).Trim
                            Case "LOCAL2"
                                Me.m_ModeloLocal(1) = "" & S.Substring(p + 1).Trim
                            Case "LOCAL3"
                                Me.m_ModeloLocal(2) = "" & S.Substring(p + 1).Trim
                            Case "LOCAL4"
                                Me.m_ModeloLocal(3) = "" & S.Substring(p + 1).Trim
                            Case "LOCAL5"
                                Me.m_ModeloLocal(4) = "" & S.Substring(p + 1).Trim
                            Case "LOCAL6"
                                Me.m_ModeloLocal(5) = "" & S.Substring(p + 1).Trim
                            Case "LOCAL7"
                                Me.m_ModeloLocal(6) = "" & S.Substring(p + 1).Trim
                            Case "LOCAL8"
                                Me.m_ModeloLocal(7) = "" & S.Substring(p + 1).Trim
                            Case "LOCAL9"
                                Me.m_ModeloLocal(8) = "" & S.Substring(p + 1).Trim
                            Case "LOCAL10"
                                Me.m_ModeloLocal(9) = "" & S.Substring(p + 1).Trim
                            Case "VISTO_1"
                                ' Only a value that converts to exactly 1 gives True. "2", "0" or
                                ' "sim" all give False.
                                Me.m_ProdutoVisto1 = (CInt(Val("" & S.Substring(p + 1).Trim)) = 1)
                            Case "VISTO_2"
                                Me.m_ProdutoVisto2 = (CInt(Val("" & S.Substring(p + 1).Trim)) = 1)
                            Case "VER_PRECOS"
                                Me.m_MostraPrecos = (CInt(Val("" & S.Substring(p + 1).Trim)) = 1)
                            Case "AUTO_MESA"
                                Me.m_MesaAuto = (CInt(Val("" & S.Substring(p + 1).Trim)) = 1)
                            Case "PEDIDOS_MAN"
                                Me.m_PedidosManuais = (CInt(Val("" & S.Substring(p + 1).Trim)) = 1)
                            Case "PEDIDOS_CTR"
                                Me.m_PedidosControlo = (CInt(Val("" & S.Substring(p + 1).Trim)) = 1)
                            Case "PRECO"
                                ' The file number is shifted up by one, so PRECO=0 stores enum
                                ' value 1 and PRECO=2 stores 3. There is no range check on the
                                ' result.
                                Me.m_TipoPreco = CInt(Val("" & S.Substring(p + 1).Trim)) + 1
                        End Select
                    End If
                End While
                ' Closing the reader also closes the FileStream underneath it.
                Sr.Close()
                Me.m_Ok = True
            Catch EX As Exception
                ' Values parsed before the failure stay applied, so a read error part-way through
                ' leaves a mix of file values and defaults.
                m_Message = "CONFIGURAÇÕES:" & EX.Message
                ' R is Nothing when the FileStream constructor itself threw, for example when the
                ' file is missing. That is why it is checked before closing.
                If Not R Is Nothing Then R.Close()
                Me.m_Ok = False
            End Try
            ' The same result stays available afterwards through the Ok property.
            Return Me.m_Ok
        End Function
    End Class

End Namespace
