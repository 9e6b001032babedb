' Reads a fixed-width ASCII product file, checks each code against the Produto table over SQL, and
' builds three 1-based arrays of products, groups and pages. Create the object with the connection
' string and folder, then call CarregaInformacao with the app settings and file name before
' reading counts or indexers. CarregaInformacao calls ProdutoExisteTabela for each line, which
' fills prices from the database and sets m_Ok and m_Message. A change of group starts a new group
' and page, and a page that overflows starts another page in the same group. The events report
' progress.
Imports PridaLor.ComandosPDA
Imports System.Data.SqlClient

Public Class ClsProdutos

#Region "   - Segundo Plano -   Declarações"
    ''' <summary>
    ''' Index 0 is the empty slot left by Inicializa_Classe, so loaded products run from 1 to
    ''' ProdutosNumero.
    ''' </summary>
    Private Produtos() As PridaLor.ComandosPDA.ListaProdutos
    ''' <summary>
    ''' Groups and pages use the same layout; each page stores the index of its first product and of
    ''' its group.
    ''' </summary>
    Private Grupos() As PridaLor.ComandosPDA.ListasGrupos
    Private Paginas() As PridaLor.ComandosPDA.ListaPaginas

    'propriedades do tipo Matriz
    Private m_Ok As Boolean
    Private m_Message As String
    Private m_MaxProdutosPag As Integer ' Número máximo de produtos por página
    ''' <summary>
    ''' The current product and page are only stored and returned here; nothing in this class reads
    ''' them.
    ''' </summary>
    Private M_ProdutoActual As Integer
    Private M_PaginaActual As Integer
    Private InfoApp As PridaLor.ComandosPDA.clsDadosApp
    ''' <summary>
    ''' Only allocated in CarregaInformacao, so PosicaoItem needs a successful load first.
    ''' </summary>
    Private Itens() As PridaLor.ComandosPDA.ControloItens
    Private m_sConnect As String
    Private m_Path As String
    Private m_Operacional As Boolean

#End Region

#Region "   - Eventos Expostos -   Montagens de Menus"
    ' Declaração do Evento
    Public Event Executou(ByVal S As String)
    ''' <summary>
    ''' x is the count of products accepted so far. The suffix on S marks the stage: (O) before
    ''' parsing, bare after parsing, (R) once found in the table, (V) after page assignment.
    ''' </summary>
    Public Event Leitura(ByVal x As Integer, ByVal S As String)
#End Region

    'Inicializacao 
    'ConIni Connection String fixa em ficheiro de Ini
    'Path do Ficheiro Ini
    Public Sub New(ByVal sConnIni As String, ByVal AppPath As String)
        ' The arrays are reset before the path and connection string are stored.
        Inicializa_Classe()
        m_Path = AppPath
        Me.m_sConnect = sConnIni
    End Sub

    'Inicializar a estrutura 
    'método para a inicialização da estrutura com uma lista de elementos
    Public Sub Inicializa_Classe()
        ' ReDim to 0 keeps one empty slot so each count, read as the upper bound, starts at zero.
        ReDim Produtos(0)
        ReDim Grupos(0)
        ReDim Paginas(0)
        m_Ok = False
        m_Message = ""
        m_MaxProdutosPag = 0
        M_ProdutoActual = 0
        M_PaginaActual = 0
        ' Nothing in this class reads this flag.
        m_Operacional = True
    End Sub

#Region "   - Propriedades -   Variáveis Publicas"
    '   propriedades do tipo Matriz
    Public Property Operacional() As Boolean
        Get
            Operacional = m_Operacional
        End Get
        Set(ByVal Value As Boolean)
            m_Operacional = Value
        End Set
    End Property

    ' Página actual
    Public Property PaginaActual() As Integer
        Get
            PaginaActual = M_PaginaActual
        End Get
        Set(ByVal Value As Integer)
            M_PaginaActual = Value
        End Set
    End Property

    'Produtos Actuais
    Public Property ProdutoActual() As Integer
        Get
            ProdutoActual = M_ProdutoActual
        End Get
        Set(ByVal Value As Integer)
            M_ProdutoActual = Value
        End Set
    End Property

    ' Produtos Numero por pagina
    Public ReadOnly Property MaximoProdutosPagina() As Integer
        Get
            MaximoProdutosPagina = m_MaxProdutosPag
        End Get
    End Property

    'Paginas Numero
    Public ReadOnly Property PaginasNumero() As Integer
        Get
            ' Since slot 0 is unused, the upper bound equals the count: three loaded pages give an
            ' upper bound of 3.
            PaginasNumero = Paginas.GetUpperBound(0)
        End Get
    End Property

    'Produtos Numero de produtos carregados de ficheiro
    Public ReadOnly Property ProdutosNumero() As Integer
        Get
            ProdutosNumero = Produtos.GetUpperBound(0)
        End Get
    End Property

    '   Grupos
    Public ReadOnly Property GruposNumero() As Integer
        Get
            GruposNumero = Grupos.GetUpperBound(0)
        End Get
    End Property

    Public ReadOnly Property Ok() As Boolean
        Get
            Ok = m_Ok
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Message = m_Message
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            Path = m_Path
        End Get
    End Property

#End Region

    ' Carrega informação da Base de dados para uma lista
    Public Function CarregaInformacao(ByVal AppInfo As PridaLor.ComandosPDA.clsDadosApp, ByVal NomeCfg As String) As Boolean

        ' The connection is opened first, and on failure the method returns False without touching
        ' the file. The arrays are appended to and not reset, so a reload needs Inicializa_Classe
        ' first.
        Dim PROBLEM As Boolean
        Dim ProdutoVar As ListaProdutos
        Dim fsDadosProduto As System.IO.FileStream
        Dim Entrada As String
        Dim sGrupo As String
        Dim PaginaDados As System.IO.StreamReader
        Dim I As Integer
        Dim oConn As SqlConnection
        Dim PaginaCounter As Integer
        'Abrir ligação 
        oConn = New SqlConnection(Me.m_sConnect)

        Try
            oConn.Open()
            m_Ok = True
            m_Message = ""

        Catch ex As Exception
            m_Ok = False
            m_Message = "Falha ao abrir Ligação."
            CarregaInformacao = False
            Exit Function
        End Try

        Try
            ' Page capacity is columns times rows: 4 columns and 5 rows give 20 products per page.
            m_MaxProdutosPag = AppInfo.ProdutoCol * AppInfo.ProdutoLin
            'definir numero de itens em buffer
            ReDim Itens(MaximoProdutosPagina * 2)
            InfoApp = AppInfo
            'abrir ficheiro para leitura com TextStream
            fsDadosProduto = New System.IO.FileStream(Path & "\" & NomeCfg, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            PaginaDados = New System.IO.StreamReader(fsDadosProduto, System.Text.Encoding.ASCII)

            'Colocar no Principio do ficheiro;
            PaginaDados.BaseStream.Seek(0, IO.SeekOrigin.Begin)

            'Enquanto não chegar ao fim do ficheiro ou sair por erro
            PROBLEM = False
            I = 0
            sGrupo = ""
            PaginaCounter = 0
            Dim FirstGroupItem As Boolean = True
            Dim GrupoItems As Integer = 0

            ' The loop stops at end of file or once a lookup sets m_Ok to False. A code that is
            ' simply not found leaves m_Ok True and only skips that line.
            While ((PaginaDados.Peek > -1) And (PROBLEM = False))
                Entrada = PaginaDados.ReadLine()
                ' na leitura dos campos não dá conta dos que nào vieram 
                Entrada = Entrada & Space(200)
                ' ProdutoVar still holds the previous line's product here, because it is refilled
                ' only below.
                RaiseEvent Leitura(i, ProdutoVar.Codigo & "(O)")

                'dados vindos de Ficheiro AS(ASCII)
                '-- * bytes 0-19 Grupo, 20-39 Código, 40-59 Nome, 60-61 Preço

                Dim NomeGrupo As String
                'Organiza dados de um produto
                NomeGrupo = "" & Entrada.Substring(0, 20).Trim()
                ' A blank group name becomes "<>", so those products still get a group and page.
                If (NomeGrupo.Length = 0) Then NomeGrupo = "<>"

                With ProdutoVar
                    .Codigo = "" & Entrada.Substring(20, 20).Trim()
                    .NomeBotao = "" & Entrada.Substring(40, 20).Trim()
                    .Preco = Val("" & Entrada.Substring(60, 2).Trim())
                    ' Local_1 is taken from columns 62-63 and Local_2 from 64-66.
                    .Local_1 = Val("" & Entrada.Substring(62, 2).Trim())
                    .Local_2 = Val("" & Entrada.Substring(64, 3).Trim())
                End With

                RaiseEvent Leitura(i, ProdutoVar.Codigo)
                ' ProdutoVar is passed ByRef, so the lookup fills description, prices and options
                ' before the copy into the array.
                If ProdutoExisteTabela(ProdutoVar, oConn) Then
                    RaiseEvent Leitura(i, ProdutoVar.Codigo & "(R)")
                    ' Adiciona um registo à coleção de produtos
                    ReDim Preserve Produtos(ProdutosNumero + 1)

                    ' Faz a copia do produto
                    ProdutoVar.Pagina = PaginaCounter
                    Produtos(ProdutosNumero) = ProdutoVar

                    GrupoItems = GrupoItems + 1

                    ' For the first product, in group A, PaginaCounter goes from 0 to 1. Grupos(1)
                    ' becomes A with page 1, Paginas(1) gets first item 1 and group 1, and the
                    ' product gets page 1.
                    If FirstGroupItem Or sGrupo <> NomeGrupo Then
                        PaginaCounter = PaginaCounter + 1
                        ReDim Preserve Grupos(GruposNumero + 1)
                        ReDim Preserve Paginas(PaginasNumero + 1)
                        With Grupos(GruposNumero)
                            .Nome = NomeGrupo
                            .Pagina = PaginaCounter
                        End With
                        With Paginas(PaginasNumero)
                            .PrimeiroItem = ProdutosNumero
                            .IndiceGrupo = GruposNumero
                        End With

                        Produtos(ProdutosNumero).Pagina = PaginaCounter
                        GrupoItems = 1
                        sGrupo = NomeGrupo
                        FirstGroupItem = False
                    End If

                    RaiseEvent Leitura(i, ProdutoVar.Codigo & "(V)")
                    ' With 20 per page, the 21st product of a group opens page n+1. That page
                    ' starts at this product under the same group index, and the count restarts at
                    ' 1. The group keeps the number of its first page.
                    If (GrupoItems > MaximoProdutosPagina) Then
                        PaginaCounter = PaginaCounter + 1
                        ReDim Preserve Paginas(PaginasNumero + 1)
                        With Paginas(PaginasNumero)
                            .PrimeiroItem = ProdutosNumero
                            .IndiceGrupo = GruposNumero
                        End With
                        Produtos(ProdutosNumero).Pagina = PaginaCounter
                        GrupoItems = 1
                    End If
                    I = I + 1
                Else
                    ' A not-found product keeps m_Ok True and is skipped; only a failed lookup
                    ' sets PROBLEM.
                    PROBLEM = Not (m_Ok)
                End If
            End While
            ' The result is the m_Ok left by the last lookup.
            CarregaInformacao = m_Ok
            PaginaDados.Close()

        Catch FErr As System.FormatException
            m_Message = FErr.Message
            ' The offending line is shown with the message.
            MsgBox("INTERNO PRODUTOS:" & m_Message & "(" & Entrada & ")")
            CarregaInformacao = False

        Catch err As System.Exception
            m_Message = err.Message
            MsgBox("ERRO FICHEIRO PRODUTOS:" & m_Message)
            CarregaInformacao = False

        End Try
        ' The file and connection are closed after the Try on every path except a failed open, and
        ' m_Ok ends equal to the result.
        If Not fsDadosProduto Is Nothing Then fsDadosProduto.Close()
        oConn.Close()
        m_Ok = CarregaInformacao
        Exit Function
    End Function

    ''' <summary>
    ''' Looks up an active product by reference and returns True only if the query runs and returns
    ''' at least one row. Each row overwrites Item's fields, so the last row wins. Prices flagged as
    ''' excluding VAT are converted to include it.
    ''' </summary>
    Private Function ProdutoExisteTabela(ByRef Item As ListaProdutos,
                                         ByVal Conn As SqlConnection) As Boolean
        Dim Cmdr As New SqlCommand
        Dim strSQL As String
        Dim Criterio As String
        Dim dr As SqlDataReader
        Dim Res(4) As Boolean
        Criterio = ""

        If InfoApp.ProdutoVisto1 Then Criterio = " AND ST1Produto = 1 "
        ' If both flags are set, this assignment replaces the first, so only the ST2Produto filter
        ' applies.
        If InfoApp.ProdutoVisto2 Then Criterio = " AND ST2Produto = 1 "

        strSQL = " SELECT RefProduto, IdProduto, DescProduto, " _
            & " PvpIvaInc, PvpIvaInc1, PvpIvaInc2, PvpIvaInc3, " _
            & " InopProduto, TIVAProduto, " _
            & " PvpProduto, Pvp1Produto, Pvp2Produto, Pvp3Produto, " _
            & " PUCProduto, PMCProduto, ObsProduto " _
            & " FROM Produto " _
            & " WHERE ActivoProduto = 1 " & Criterio _
            & " AND RefProduto = @RefProduto"

        ProdutoExisteTabela = False
        Try
            With Cmdr
                .Connection = Conn
                .CommandText = strSQL
                .CommandType = CommandType.Text
                .Parameters.AddWithValue("@RefProduto", Item.Codigo)
            End With
            dr = Cmdr.ExecuteReader()
            ' True here only means the query ran; it is reset below and set again only by a row.
            ProdutoExisteTabela = True
            m_Ok = True
        Catch oException As System.Data.SqlClient.SqlException
            ProdutoExisteTabela = False
            m_Message = "Pesquisa " & Item.Codigo & ":" & oException.Message
            m_Ok = False
            MsgBox(m_Message)
        End Try

        If ProdutoExisteTabela Then
            Try
                ProdutoExisteTabela = False
                While dr.Read()
                    ProdutoExisteTabela = True
                    Item.Descricao = "" & dr.GetValue(dr.GetOrdinal("DescProduto"))

                    Dim sNota As String
                    ' Options come only from notes starting with ">": ">A;B" gives "A;B", and any
                    ' other note gives an empty list.
                    sNota = Trim("" & dr.GetValue(dr.GetOrdinal("ObsProduto")))
                    If (sNota.Length > 0) Then
                        If (sNota.Substring(0, 1) = ">") Then
                            sNota = sNota.Substring(1)
                        Else
                            sNota = ""
                        End If
                    Else
                        sNota = ""
                    End If
                    Item.ListaOpcoes = sNota

                    Item.PUC = dr.GetValue(dr.GetOrdinal("PUCProduto"))
                    Item.PMC = dr.GetValue(dr.GetOrdinal("PMCProduto"))
                    ' Only Pvp1 is read with GetDecimal; the other prices are read as objects and
                    ' converted on assignment.
                    Item.Pvp1 = dr.GetDecimal(dr.GetOrdinal("PvpProduto"))
                    RaiseEvent Executou(Item.Codigo & ":" & Item.Pvp1.ToString)
                    Item.Pvp2 = dr.GetValue(dr.GetOrdinal("Pvp1Produto"))
                    Item.Pvp3 = dr.GetValue(dr.GetOrdinal("Pvp2Produto"))
                    Item.Pvp4 = dr.GetValue(dr.GetOrdinal("Pvp3Produto"))
                    Item.TxIVA = dr.GetValue(dr.GetOrdinal("TIVAProduto"))

                    'Alterações
                    Res(1) = CInt(dr.GetValue(dr.GetOrdinal("PvpIvaInc"))) = 1
                    Res(2) = CInt(dr.GetValue(dr.GetOrdinal("PvpIvaInc1"))) = 1
                    Res(3) = CInt(dr.GetValue(dr.GetOrdinal("PvpIvaInc2"))) = 1
                    Res(4) = CInt(dr.GetValue(dr.GetOrdinal("PvpIvaInc3"))) = 1

                    If Not Res(1) Then
                        ' TxIVA is a percentage passed as a fraction, so 23 becomes 0.23. The
                        ' amount CalculoIva returns is added to the price, and the sum is rounded
                        ' to 2 decimals.
                        Item.Pvp1 = Math.Round((Item.Pvp1 + PridaLor.Cyraren.RotinasBase.GlobaisGerais.CalculoIva(False, Item.Pvp1, Item.TxIVA * 0.01, 2)), 2)
                    End If

                    If Not Res(2) Then
                        Item.Pvp2 = Math.Round((Item.Pvp2 + PridaLor.Cyraren.RotinasBase.GlobaisGerais.CalculoIva(False, Item.Pvp2, Item.TxIVA * 0.01, 2)), 2)
                    End If

                    If Not Res(3) Then
                        Item.Pvp3 = Math.Round((Item.Pvp3 + PridaLor.Cyraren.RotinasBase.GlobaisGerais.CalculoIva(False, Item.Pvp3, Item.TxIVA * 0.01, 2)), 2)
                    End If

                    If Not Res(4) Then
                        Item.Pvp4 = Math.Round((Item.Pvp4 + PridaLor.Cyraren.RotinasBase.GlobaisGerais.CalculoIva(False, Item.Pvp4, Item.TxIVA * 0.01, 2)), 2)
                    End If

                    ' PMC and PUC get VAT added on every row, whatever the flags say.
                    Item.PMC = Math.Round((Item.PMC + PridaLor.Cyraren.RotinasBase.GlobaisGerais.CalculoIva(False, Item.PMC, Item.TxIVA * 0.01, 2)), 2)
                    Item.PUC = Math.Round((Item.PUC + PridaLor.Cyraren.RotinasBase.GlobaisGerais.CalculoIva(False, Item.PUC, Item.TxIVA * 0.01, 2)), 2)
                    RaiseEvent Executou(Item.Codigo & ":" & Item.Pvp1.ToString)
                    RaiseEvent Executou(Item.Codigo)

                End While
                dr.Close()

            Catch FErr As System.FormatException
                ' Setting m_Ok to False here also ends the loading loop in CarregaInformacao.
                m_Ok = False
                m_Message = "Formato Produto [" & Item.Codigo & "] :" & FErr.Message
                dr.Close()
                ProdutoExisteTabela = False


            Catch dataError As System.Data.DataException
                m_Ok = False
                m_Message = "Ler Produto [" & Item.Codigo & "] :" & dataError.Message
                dr.Close()
                ProdutoExisteTabela = False

            End Try
        End If

    End Function


    ''' <summary>
    ''' This is the default indexer over pages. Valid indices are 1 to PaginasNumero, and 0 is the
    ''' empty slot.
    ''' </summary>
    Default Public ReadOnly Property GetPagina(ByVal Index As Integer) As PridaLor.ComandosPDA.ListaPaginas
        Get
            GetPagina = Paginas(Index)
        End Get
    End Property

    Public ReadOnly Property GetGrupo(ByVal Index As Integer) As PridaLor.ComandosPDA.ListasGrupos
        Get
            GetGrupo = Grupos(Index)
        End Get
    End Property

    Public ReadOnly Property GetProduto(ByVal Index As Integer) As PridaLor.ComandosPDA.ListaProdutos
        Get
            GetProduto = Produtos(Index)
        End Get
    End Property

    ''' <summary>
    ''' Gives read and write access to the Itens buffer, indices 0 to twice MaximoProdutosPagina.
    ''' </summary>
    Public Property PosicaoItem(ByVal Index As Integer) As PridaLor.ComandosPDA.ControloItens
        Get
            PosicaoItem = Itens(Index)
        End Get
        Set(ByVal Value As PridaLor.ComandosPDA.ControloItens)
            Itens(Index) = Value
        End Set
    End Property

End Class
