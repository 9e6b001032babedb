' Loads a list of mesas from a fixed-width text file, looks each one up in SQL Server, and keeps
' only those whose location is active. The kept mesas are arranged into groups and pages of at
' most MesasPorPag items. The results are held in three parallel arrays: Mesas entries record
' their page number, Paginas entries point back to their first mesa and their group, and Grupos
' entries record the page where the group starts. CarregaInformacaoMesas must run before the Get*
' and PosicaoMesa accessors are used. MesaOcupada and MesaBloqueada check the live state of a
' loaded mesa on a connection the caller has opened.
Imports System.Data.SqlClient
Imports System.IO

Imports PridaLor.ComandosPDA

Public Class ClsMesas

    Public Event Executou(ByVal S As String)
    Public Event Leitura(ByVal x As Integer, ByVal S As String)

    ''' <summary>
    ''' Each array is created with only slot 0, which is never filled. Real entries run from 1 to
    ''' the upper bound, and the *Numero properties report that upper bound as the count.
    ''' </summary>
    Private Mesas() As ListaMesas
    Private Grupos() As ListasGrupos
    Private Paginas() As ListaPaginas
    ''' <summary>
    ''' This array stays Nothing until CarregaInformacaoMesas sizes it, so PosicaoMesa cannot be
    ''' used before a load.
    ''' </summary>
    Private Controlo() As ControloItens


    Private m_Ok As Boolean
    Private m_Message As String
    Private m_MaxMesasPag As Integer
    Private m_MesaActual As Integer
    Private m_PaginaActual As Integer
    Private m_sConnect As String
    Private m_Path As String
    Private m_Operacional As Boolean

    Public Sub New(ByVal sConnIni As String, ByVal AppPath As String)

        'Inicializar  Tabela Mesas
        Call Inicializa_Classe()
        ' These assignments come after Inicializa_Classe because it resets m_Path to an empty
        ' string.
        m_sConnect = sConnIni
        m_Path = AppPath

    End Sub
    Private Sub Inicializa_Classe()

        ReDim Mesas(0)
        ReDim Grupos(0)
        ReDim Paginas(0)

        m_Ok = False
        m_Message = ""
        m_MaxMesasPag = 0
        m_MesaActual = 0

        m_PaginaActual = 0
        m_Path = ""
        m_Operacional = True

    End Sub
    Public Property Operacional() As Boolean
        Get
            Operacional = m_Operacional
        End Get
        Set(ByVal Value As Boolean)
            m_Operacional = Value
        End Set
    End Property
    Public Property PaginaActual() As Integer
        Get
            PaginaActual = m_PaginaActual
        End Get
        Set(ByVal Value As Integer)
            m_PaginaActual = Value
        End Set
    End Property
    Public Property MesaActual() As Integer
        Get
            MesaActual = m_MesaActual
        End Get
        Set(ByVal Value As Integer)
            m_MesaActual = Value
        End Set
    End Property
    Public ReadOnly Property MaximoMesasPagina() As Integer
        Get
            MaximoMesasPagina = m_MaxMesasPag
        End Get
    End Property
    Public ReadOnly Property PaginasNumero() As Integer
        Get
            PaginasNumero = Paginas.GetUpperBound(0)
        End Get
    End Property
    Public ReadOnly Property MesasNumero() As Integer
        Get
            MesasNumero = Mesas.GetUpperBound(0)
        End Get
    End Property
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

    ''' <summary>
    ''' Loading does not reset the arrays, so each call appends after whatever an earlier call left.
    ''' The result comes from m_Ok: an empty file returns the value m_Ok already had, which is False
    ''' on a fresh instance.
    ''' </summary>
    Public Function CarregaInformacaoMesas(ByVal MesasPorPag As Integer, ByVal NomeCfg As String) As Boolean

        Dim oConn As New SqlConnection(m_sConnect)
        Dim NovaMesa As ListaMesas
        Dim GrupoAnterior As String
        Dim PrimeiraPassagem As Boolean
        Dim GrupoNovo As Boolean
        Dim NomeGrupo As String
        Dim fs As FileStream
        Dim NomeTabela As String
        Dim NumeroItens As Integer = 0
        Dim sCompleta As String
        Dim sr As StreamReader
        Dim NumeroLinha As Integer

        Dim NomeMesa As String
        Dim Preco As Integer
        Dim PaginaVirtual As Integer

        Try

            oConn.Open()

        Catch ex As Exception
            m_Message = "Falha ao abrir ligação."
            m_Ok = False
            Return False
        End Try

        Try
            m_MaxMesasPag = MesasPorPag
            ' Sizes the array to twice the page size plus one slot, giving indices 0 to
            ' 2*MesasPorPag.
            ReDim Controlo(MaximoMesasPagina * 2)

            fs = New FileStream(Path & "\" & NomeCfg, FileMode.Open, FileAccess.Read, FileShare.Read)
            sr = New StreamReader(fs)
            sr.BaseStream.Seek(0, SeekOrigin.Begin)
            GrupoAnterior = ""
            NumeroItens = 0
            GrupoNovo = False
            PrimeiraPassagem = True
            NumeroLinha = 0

            PaginaVirtual = 0

            While sr.Peek() > -1 And Not GrupoNovo
                sCompleta = sr.ReadLine

                ' Padding lets the fixed-column Substring calls below work on short or blank lines
                ' without throwing.
                sCompleta = sCompleta & Space(100)

                ' The columns are 0-19 group, 20-39 mesa code, 40-59 button text and 60 a
                ' one-character price.
                NomeGrupo = sCompleta.Substring(0, 20).Trim

                NomeTabela = sCompleta.Substring(20, 20).Trim
                NomeMesa = sCompleta.Substring(40, 20).Trim
                ' Val turns a blank or non-numeric character into 0.
                Preco = Val(sCompleta.Substring(60, 1).Trim)


                NovaMesa.Codigo = NomeTabela
                NovaMesa.NomeBotao = NomeMesa
                NovaMesa.Preco = Preco
                NovaMesa.Grupo = NomeGrupo

                ' The lookup also fills Descricao and Abreviatura into NovaMesa through ByRef
                ' before it is stored.
                If MesaExistetabela(NomeTabela, NovaMesa, oConn) Then
                    ReDim Preserve Mesas(MesasNumero + 1)

                    NovaMesa.Pagina = PaginaVirtual

                    Mesas(MesasNumero) = NovaMesa
                    NumeroLinha = NumeroLinha + 1

                    ' A new group always opens a new page. For example, with MesasPorPag = 3,
                    ' group A's first mesa gets page 1, group 1 and PrimeiroItem 1. When the first
                    ' mesa of group B arrives, it becomes page N+1 and group 2. PaginaVirtual and
                    ' the Paginas upper bound rise together, so a Pagina value is always an index
                    ' into Paginas.
                    If PrimeiraPassagem Or Not (GrupoAnterior = NomeGrupo) Then
                        PaginaVirtual = PaginaVirtual + 1
                        ReDim Preserve Grupos(GruposNumero + 1)
                        ReDim Preserve Paginas(PaginasNumero + 1)

                        With Grupos(GruposNumero)
                            .Nome = NomeGrupo
                            .Pagina = PaginaVirtual
                        End With

                        With Paginas(PaginasNumero)
                            .PrimeiroItem = MesasNumero
                            .IndiceGrupo = GruposNumero
                        End With

                        Mesas(MesasNumero).Pagina = PaginaVirtual
                        NumeroLinha = 1 : GrupoAnterior = NomeGrupo

                        PrimeiraPassagem = False
                    End If

                    ' Splits a group across pages. Continuing the example, group A's 4th mesa
                    ' makes NumeroLinha 4, which is more than 3. It moves to page 2 with
                    ' PrimeiroItem 4, and the count restarts at 1.
                    If NumeroLinha > MesasPorPag Then
                        PaginaVirtual = PaginaVirtual + 1
                        ReDim Preserve Paginas(PaginasNumero + 1)
                        With Paginas(PaginasNumero)
                            .PrimeiroItem = MesasNumero
                            .IndiceGrupo = GruposNumero
                        End With
                        Mesas(MesasNumero).Pagina = PaginaVirtual
                        NumeroLinha = 1
                    End If


                    NumeroItens = NumeroItens + 1
                Else
                    ' A mesa that is missing or inactive is skipped. Reading stops only when the
                    ' lookup left m_Ok False, meaning a SQL or data error.
                    GrupoNovo = Not m_Ok
                End If
                ' Raised for every line read, including skipped ones, with the count kept so far.
                RaiseEvent Leitura(NumeroItens, NomeTabela)

            End While

            CarregaInformacaoMesas = m_Ok

            sr.Close()

        Catch ex As Exception
            m_Message = ex.Message
            CarregaInformacaoMesas = False

        End Try
        If Not fs Is Nothing Then fs.Close()
        oConn.Close()

        ' Both success and failure from the catch are kept in m_Ok.
        m_Ok = CarregaInformacaoMesas

        Return CarregaInformacaoMesas

    End Function

    ''' <summary>
    ''' Returns True only when at least one row comes back and the last row read has LocalActivo =
    ''' 1. A missing Localizacao counts as active through ISNULL.
    ''' </summary>
    Private Function MesaExistetabela(ByVal Codigo As String, ByRef Item As ListaMesas, ByRef Conn As SqlConnection) As Boolean

        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        Dim StrSQL As String
        Dim exSql As SqlException
        Dim exDados As DataException
        Dim Retorno As Boolean

        ' The LEFT JOIN to MesaPedidoLinha can return several rows for one mesa. Each row
        ' overwrites Descricao and Abreviatura and raises Executou.
        StrSQL = " SELECT BM.AbrevMesa, BM.DescMesa, BM.BloqueadaMesa, BM.ImgMesa, ISNULL(MP.CodMesa,'') AS OcupadaMesa,  ISNULL(L.ActivaLocalizacao,1) AS LocalActivo" & _
                 " FROM Mesa AS BM " & _
                 " LEFT JOIN MesaPedidoLinha AS MP" & _
                 " On BM.CodMesa = MP.CodMesa  " & _
                 " LEFT JOIN Localizacao AS L" & _
                 " ON BM.IdLocalizacao = L.IdLocalizacao " & _
                 " WHERE  BM.CodMesa = @CodMesa"

        Retorno = False

        Try

            With cmd

                .Connection = Conn
                .CommandText = StrSQL
                .CommandType = CommandType.Text
                ' Appending "" turns a Nothing code into an empty string, so the parameter always
                ' has a value.
                .Parameters.Add(New SqlParameter("@CodMesa", Codigo & ""))

            End With

            dr = cmd.ExecuteReader

            Retorno = True

            m_Ok = True

        Catch exSql

            ' Only a SqlException is caught here. Any other exception from ExecuteReader reaches
            ' the caller's Catch.
            Retorno = False
            m_Message = "Pesquisa Mesa[" & Item.Codigo & "]" & exSql.Message
            m_Ok = False
            MsgBox(m_Message)

        End Try

        If Retorno Then

            Try

                Retorno = False

                While dr.Read

                    Retorno = (CInt(dr.GetValue(dr.GetOrdinal("LocalActivo"))) = 1)

                    Item.Descricao = CStr(dr.GetValue(dr.GetOrdinal("DescMesa")))
                    Item.Abreviatura = CStr(dr.GetValue(dr.GetOrdinal("AbrevMesa")))

                    RaiseEvent Executou(Codigo)
                End While

                dr.Close()

            Catch exDados

                m_Ok = False
                m_Message = "Ler Mesa[" & Item.Codigo & "]" & exDados.Message

                dr.Close()
            End Try

        End If

        MesaExistetabela = Retorno

    End Function
    Default Public ReadOnly Property GetPagina(ByVal Index As Integer) As ListaPaginas
        Get
            ' This is the class's default property. Valid indexes are 1 to PaginasNumero, because
            ' index 0 holds an empty entry.
            GetPagina = Paginas(Index)
        End Get
    End Property
    Public ReadOnly Property GetGrupo(ByVal Index As Integer) As ListasGrupos
        Get
            GetGrupo = Grupos(Index)
        End Get
    End Property

    Public ReadOnly Property GetMesa(ByVal Index As Integer) As ListaMesas
        Get
            GetMesa = Mesas(Index)
        End Get
    End Property
    ''' <summary>
    ''' The index range is 0 to 2*MaximoMesasPagina, as sized during loading.
    ''' </summary>
    Public Property PosicaoMesa(ByVal Index As Integer) As ControloItens
        Get
            PosicaoMesa = Controlo(Index)
        End Get

        Set(ByVal Value As ControloItens)
            Controlo(Index) = Value
        End Set
    End Property
    ''' <summary>
    ''' Index is a position in Mesas. The UPDATE writes CodMesa onto itself and changes nothing. Its
    ''' affected-row count shows whether any MesaPedidoLinha rows reference this mesa, and more than
    ''' 0 means occupied. oConn must already be open.
    ''' </summary>
    Public Function MesaOcupada(ByVal Index As Integer, ByRef oConn As SqlConnection) As Boolean

        Dim cmdUpdSQLCmd As SqlCommand
        Dim StrSQL As String
        Dim exSql As SqlException
        Dim Codigo As String


        Codigo = GetMesa(Index).Codigo

        StrSQL = "UPDATE MesaPedidoLinha SET CodMesa = CodMesa " & _
                 " WHERE CodMesa = @CodMesa"


        cmdUpdSQLCmd = New SqlCommand(StrSQL, oConn)
        cmdUpdSQLCmd.Parameters.Add(New SqlParameter("@CodMesa", Codigo & ""))

        Try

            MesaOcupada = (cmdUpdSQLCmd.ExecuteNonQuery > 0)

        Catch exSql
            MsgBox("Mesa Ocupada:" & exSql.Message)
            ' A SQL error is reported as occupied.
            MesaOcupada = True
        End Try

    End Function
    ''' <summary>
    ''' Uses the same self-assigning UPDATE on Mesa. It counts a row only when the mesa has
    ''' BloqueadaMesa = 1.
    ''' </summary>
    Public Function MesaBloqueada(ByVal Index As Integer, ByVal oConn As SqlConnection) As Boolean

        Dim cmdUpdSQLCmd As SqlCommand
        Dim StrSQL As String
        Dim exSql As SqlException
        Dim Codigo As String
        Codigo = GetMesa(Index).Codigo

        StrSQL = "UPDATE Mesa SET CodMesa = CodMesa " & _
                 " WHERE CodMesa = @CodMesa" & _
                 " AND BloqueadaMesa = 1 "


        cmdUpdSQLCmd = New SqlCommand(StrSQL, oConn)
        cmdUpdSQLCmd.Parameters.Add(New SqlParameter("@CodMesa", Codigo & ""))

        Try

            MesaBloqueada = (cmdUpdSQLCmd.ExecuteNonQuery > 0)

        Catch exSql
            MsgBox("Mesa Bloqueada:" & exSql.Message)
            ' Unlike MesaOcupada, a SQL error here is reported as not blocked.
            MesaBloqueada = False
        End Try

    End Function


End Class
