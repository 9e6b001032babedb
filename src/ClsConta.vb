' ClsConta keeps two 1-based lists of order lines for one table code. Lines loaded from
' MesaPedidoLinha by LoadConta are kept apart from new lines added by the caller. RegistarPedido
' inserts the new lines and then empties that list, and ImprimirTicket queues a row in MsgCmdTSS.
' Each database method opens and closes its own SqlConnection from the stored connection string,
' and reports failure by message box plus a False result. LoadConta is the only code that sets the
' table code, so it must run before RegistarPedido or ImprimirTicket. ClsCfg separately loads the
' trimmed lines of CFG.TXT from an install folder into a 1-based list.
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports PridaLor.ComandosPDA
Imports PridaLor.Cyraren.RotinasBase

Public Class ClsConta
    ''' <summary>
    ''' New lines waiting to be inserted by RegistarPedido. Slot 0 is never used, so the upper bound
    ''' equals the line count.
    ''' </summary>
    Private Linhas() As LinhasConta
    ''' <summary>
    ''' Lines read from MesaPedidoLinha by LoadConta, indexed from 1 like Linhas.
    ''' </summary>
    Private Dados() As LinhasConta
    Private m_Ok As Boolean
    Private m_Message As String
    Private m_sConnect As String
    ''' <summary>
    ''' Table code set only by LoadConta and sent as the table value by both insert methods.
    ''' </summary>
    Private m_Mesa As String
    Private m_Operacional As Boolean
    Private m_JaMostrou As Boolean
    Private M_PdaID As Int64
    Private m_UserCodigo As String
    Public Event GravarLinha(ByVal Linha As Integer)
    Public Event PedirTicket()
    Public Sub New(ByVal sConnIni As String, ByVal User As String, ByVal PDA As Int64)
        MyBase.New()
        Inicializar()
        m_UserCodigo = User
        M_PdaID = PDA
        m_sConnect = sConnIni
    End Sub
    ''' <summary>
    ''' Empties both lists by shrinking them to the unused slot 0 and clears the flags; the table
    ''' code, connection string, user and PDA are kept.
    ''' </summary>
    Public Sub Inicializar()
        ReDim Linhas(0)
        ReDim Dados(0)
        m_Ok = False
        m_Message = ""
        m_Operacional = False
        m_JaMostrou = False
    End Sub
    Public Property UserCodigo() As String
        Get
            Return m_UserCodigo
        End Get
        Set(ByVal Value As String)
            m_UserCodigo = Value
        End Set
    End Property
    Public ReadOnly Property Mensagem() As String
        Get
            Return m_Message
        End Get
    End Property
    Public Property PdaID() As Int64
        Get
            Return M_PdaID
        End Get
        Set(ByVal Value As Int64)
            M_PdaID = Value
        End Set
    End Property
    Public Property JaMostrou() As Boolean
        Get
            Return m_JaMostrou
        End Get
        Set(ByVal Value As Boolean)
            m_JaMostrou = Value
        End Set
    End Property
    Public Property Operacional() As Boolean
        Get
            Return m_Operacional
        End Get
        Set(ByVal Value As Boolean)
            m_Operacional = Value
        End Set
    End Property
    ''' <summary>
    ''' Upper bound of Linhas, which is the number of stored lines because index 0 is unused.
    ''' </summary>
    Public ReadOnly Property NumeroLinhas() As Integer
        Get
            Return Linhas.GetUpperBound(0)
        End Get
    End Property
    Public ReadOnly Property NumeroLinhasConta() As Integer
        Get
            Return Dados.GetUpperBound(0)
        End Get
    End Property
    Public ReadOnly Property Mesa() As String
        Get
            Return m_Mesa
        End Get
    End Property
    ''' <summary>
    ''' Maps Nothing to DBNull.Value so the parameter sends SQL NULL; an empty string is not Nothing
    ''' and is sent as an empty string.
    ''' </summary>
    Private Shared Function ValorSQL(ByVal Valor As Object) As Object
        If Valor Is Nothing Then Return DBNull.Value
        Return Valor
    End Function
    ''' <summary>
    ''' Grows the array by one and stores the item in the new last slot: with two lines the bound
    ''' goes from 2 to 3, and NumeroLinhas, read again after the ReDim, places Item at index 3.
    ''' Always returns True.
    ''' </summary>
    Public Function Add(ByVal Item As LinhasConta) As Boolean
        ReDim Preserve Linhas(NumeroLinhas + 1)
        Linhas(NumeroLinhas) = Item
        Add = True
    End Function
    Public Function Remove(ByVal Index As Integer) As Boolean
        Remove = False
        If Index > 0 And Index <= NumeroLinhas Then
            For i As Integer = Index To NumeroLinhas - 1
                Linhas(i) = Linhas(i + 1)
            Next
            ReDim Preserve Linhas(NumeroLinhas - 1)
            Remove = True
        End If
    End Function
    ''' <summary>
    ''' Returns line Index, or for an out-of-range index a default line whose Produto is the empty
    ''' string, which callers can test instead of catching an exception.
    ''' </summary>
    Public Function GetItem(ByVal Index As Integer) As LinhasConta
        Dim A As LinhasConta
        A.Produto = ""
        If Index > 0 And Index <= NumeroLinhas Then
            A = Linhas(Index)
        End If
        GetItem = A
    End Function
    Public Function GetItemConta(ByVal Index As Integer) As LinhasConta
        Dim A As LinhasConta
        A.Produto = ""
        If Index > 0 And Index <= NumeroLinhasConta Then
            A = Dados(Index)
        End If
        GetItemConta = A
    End Function
    ''' <summary>
    ''' Adds the Total of the pending lines and of the loaded lines, so the sum covers both what is
    ''' stored for the table and what has not yet been sent.
    ''' </summary>
    Public Function TotalConta() As Decimal
        Dim I As Integer
        TotalConta = 0
        For I = 1 To NumeroLinhas
            TotalConta = TotalConta + GetItem(I).Total
        Next
        For I = 1 To NumeroLinhasConta
            TotalConta = TotalConta + GetItemConta(I).Total
        Next
    End Function
    ''' <summary>
    ''' Same growth scheme as Add, applied to the loaded lines.
    ''' </summary>
    Public Function AddConta(ByVal Item As LinhasConta) As Boolean
        ReDim Preserve Dados(NumeroLinhasConta + 1)
        Dados(NumeroLinhasConta) = Item
        AddConta = True
    End Function
    Public Function RemoveConta(ByVal Index As Integer) As Boolean
        RemoveConta = False
        If Index > 0 And Index <= NumeroLinhasConta Then
            For i As Integer = Index To NumeroLinhasConta - 1
                Dados(i) = Dados(i + 1)
            Next
            ReDim Preserve Dados(NumeroLinhasConta - 1)
            RemoveConta = True
        End If
    End Function
    ''' <summary>
    ''' Replaces the loaded lines with the rows of MesaPedidoLinha whose CodMesa equals MesaActual,
    ''' ordered by IdLinPM, and returns whether every row was read.
    ''' </summary>
    Public Function LoadConta(ByVal MesaActual As String) As Boolean
        Dim Linha As LinhasConta
        Dim rsConta As SqlDataReader
        Dim Command As New SqlCommand
        Dim bOk As Boolean
        Dim SQl As String

        Dim Cnn As New SqlConnection(m_sConnect)
        Try
            Cnn.Open()
        Catch Ex As SqlException
            m_Message = "Falha na Abertura da Ligação."
            LoadConta = False
            MsgBox(m_Message)
            Exit Function
        End Try
        ' Set before the query runs, so it changes even if the read then fails; a failed open
        ' leaves the previous table code in place.
        m_Mesa = MesaActual

        SQl = "SELECT IdLinPM, CodMesa, RefArtLinPM, " & _
            " QtArtLinPM, PvpArtLinPM, StatusLinPM, " & _
            " L1ImpLinPM, L2ImpLinPM, DescLinPM, ISNULL(ObsLinPM,'') AS ObsLinPM " & _
            " FROM MesaPedidoLinha AS PM " & _
            " WHERE CodMesa = @CodMesa" & _
            " ORDER BY IdLinPM"

        ' Discards lines from any earlier load so that repeated calls do not accumulate.
        ReDim Dados(0)
        Try
            With Command
                .CommandType = CommandType.Text
                .CommandText = SQl
                .Connection = Cnn
                .Parameters.Add("@CodMesa", ValorSQL(MesaActual))
            End With
            rsConta = Command.ExecuteReader
            bOk = True
        Catch exSql As SqlException
            bOk = False
            m_Message = "Falha ao Ler Conta:" & exSql.Message
        End Try

        If bOk Then
            ' And evaluates both sides, so Read advances once more before a failure in the
            ' previous row stops the loop.
            Do While rsConta.Read And bOk
                Try
                    ' Concatenating with an empty string turns a DBNull column into an empty
                    ' string before it is assigned.
                    Linha.IdLinha = "" & rsConta.GetValue(rsConta.GetOrdinal("IdLinPM"))
                    Linha.Produto = ("" & rsConta.GetValue(rsConta.GetOrdinal("RefArtLinPM"))).Trim
                    Linha.Designacao = ("" & rsConta.GetValue(rsConta.GetOrdinal("DescLinPM"))).Trim
                    Linha.Observacoes = ("" & rsConta.GetValue(rsConta.GetOrdinal("ObsLinPM"))).Trim
                    Linha.Pvp = "" & rsConta.GetValue(rsConta.GetOrdinal("PvpArtLinPM"))
                    Linha.Qt = "" & rsConta.GetValue(rsConta.GetOrdinal("QtArtLinPM"))
                    AddConta(Linha)
                Catch exd As DataException
                    bOk = False
                    m_Message = "Ler Conta:" & exd.Message
                End Try
            Loop
        End If
        ' A failure is shown here; the reader is closed only on the success path.
        If Not bOk Then
            MsgBox(m_Message)
        Else
            rsConta.Close()
        End If
        Try
            Cnn.Close()
            Cnn = Nothing
        Catch ex As Exception
        End Try
        ' Set whether or not the load succeeded.
        JaMostrou = True
        Return bOk
    End Function
    ''' <summary>
    ''' Inserts every pending line as a new MesaPedidoLinha row for the current table, then empties
    ''' the pending list. With no pending lines it only opens and closes the connection and returns
    ''' True.
    ''' </summary>
    Public Function RegistarPedido() As Boolean
        Dim Command As New SqlCommand
        Dim i As Integer = 1
        Dim A As LinhasConta
        Dim SQl As String
        Dim Cnn As New SqlConnection(m_sConnect)
        Try
            Cnn.Open()
        Catch Ex As SqlException
            m_Message = "Falha na Abertura da Ligação."
            RegistarPedido = False
            MsgBox(m_Message)
            Exit Function
        End Try

        Try
            Command.Connection = Cnn
            For i = 1 To NumeroLinhas
                A = GetItem(i)
                SQl = "INSERT INTO MesaPedidoLinha " & _
                    "( CodMesa, RefArtLinPM, QtArtLinPM, " & _
                    " PvpArtLinPM, DescLinPM, ObsLinPM, L1ImpLinPM, L2ImpLinPM, StatusLinPM, " & _
                    " StContaLinPM, OrigemLinPM, Registo, ControloUser, ControloData " & _
                    " ) " & _
                    " VALUES ( "
                SQl &= "@CodMesa, "
                SQl &= "@RefArt, "
                SQl &= "@Qt, "
                SQl &= "@Pvp, "
                SQl &= "@Desc, "
                SQl &= "@Obs, "
                SQl &= "@L1Imp, "
                SQl &= "@L2Imp, "
                SQl &= "@Status, "
                SQl &= "@StConta, "
                SQl &= "@Origem, "
                SQl &= "@Registo, "
                SQl &= "@User, "
                SQl &= "@Data) "
                ' The command object is reused for every line, so the previous line's parameters
                ' must be cleared before the same names are added again.
                Command.Parameters.Clear()
                Command.Parameters.Add("@CodMesa", ValorSQL(Mesa))
                Command.Parameters.Add("@RefArt", ValorSQL(A.Produto))
                Command.Parameters.Add("@Qt", ValorSQL(A.Qt))
                Command.Parameters.Add("@Pvp", ValorSQL(A.Pvp))
                Command.Parameters.Add("@Desc", ValorSQL(A.Designacao))
                Command.Parameters.Add("@Obs", ValorSQL(A.Observacoes))
                Command.Parameters.Add("@L1Imp", ValorSQL(A.Local1))
                Command.Parameters.Add("@L2Imp", ValorSQL(A.Local2))
                Command.Parameters.Add("@Status", ValorSQL(A.StatusImp))
                ' Every inserted row starts with StContaLinPM 0 and OrigemLinPM set to this
                ' instance's PdaID.
                Command.Parameters.Add("@StConta", ValorSQL(0))
                Command.Parameters.Add("@Origem", ValorSQL(PdaID))
                ' Time and date are sent as text in the formats HH:mm and yyyy-MM-dd; for example,
                ' five past two in the afternoon becomes 14:05.
                Command.Parameters.Add("@Registo", ValorSQL(Date.Now.ToString("HH:mm")))
                Command.Parameters.Add("@User", ValorSQL(UserCodigo))
                Command.Parameters.Add("@Data", ValorSQL(Date.Today.ToString("yyyy-MM-dd")))
                Command.CommandText = SQl
                Command.CommandType = CommandType.Text
                Command.ExecuteNonQuery()
                ' Raised after each successful insert with the 1-based line number, letting a
                ' listener follow progress.
                RaiseEvent GravarLinha(i)
            Next
            ' Removing the last line each time avoids the shifting loop in Remove. This runs only
            ' after every insert has succeeded.
            While NumeroLinhas > 0
                Remove(NumeroLinhas)
            End While
            Cnn.Close()
            RegistarPedido = True
        Catch ex As SqlException
            Cnn.Close()
            MsgBox("Falha ao registar pedido:" & ex.Message)
            RegistarPedido = False
            Exit Function
        End Try

    End Function
    ''' <summary>
    ''' Queues one MsgCmdTSS row for the current table with TipoMsg 1 and StatusMsg 0, then raises
    ''' PedirTicket. The PdaID argument, not the PdaID property, supplies PdaMsg.
    ''' </summary>
    Public Function ImprimirTicket(ByVal PdaID As Int64, ByVal CodUser As String, ByVal CodigoServer As String) As Boolean
        Dim Command As New SqlCommand
        Dim SQl As String
        Dim Cnn As New SqlConnection(m_sConnect)
        Try
            Cnn.Open()
        Catch Ex As SqlException
            m_Message = "Falha na Abertura da Ligação."
            ImprimirTicket = False
            MsgBox(m_Message)
            Exit Function
        End Try

        Try
            Command.Connection = Cnn
            SQl = "INSERT INTO MsgCmdTSS " & _
                "( MesaMsg, UserMsg, TipoMsg, PdaMsg, StatusMsg, ServerMsg " & _
                " ) " & _
                " VALUES ( "
            SQl &= "@Mesa"
            SQl &= ", @User"
            SQl &= ", 1 "
            ' PdaID is an Int64, so its text is only digits and an optional minus sign; it is
            ' written directly into the SQL text rather than passed as a parameter.
            SQl &= ", " & PdaID.ToString
            SQl &= ", 0"
            SQl &= ", @Server"
            SQl &= ") "
            Command.Parameters.Add("@Mesa", ValorSQL(Mesa))
            Command.Parameters.Add("@User", ValorSQL(CodUser))
            Command.Parameters.Add("@Server", ValorSQL(CodigoServer))
            Command.CommandText = SQl
            Command.CommandType = CommandType.Text
            Command.ExecuteNonQuery()

            ' Raised only after the insert has succeeded.
            RaiseEvent PedirTicket()
            Cnn.Close()
            ImprimirTicket = True
        Catch ex As SqlException
            Cnn.Close()
            MsgBox("Falha ao registar pedido:" & ex.Message)
            ImprimirTicket = False
            Exit Function
        End Try
    End Function
End Class
''' <summary>
''' Holds the lines of a configuration text file as a 1-based array, plus three default file names
''' that this class only stores and returns.
''' </summary>
Public Class ClsCfg
    Private m_Linhas() As String
    Private m_FileMesas As String
    Private m_FileProdutos As String
    Private m_FileConfigurar As String
    ''' <summary>
    ''' Count of loaded lines, kept apart from the array bound; TextoConfiguracao relies on it for
    ''' its range check.
    ''' </summary>
    Private m_NumeroLinhas As Integer
    Private m_LinhaSel As Integer
    Private m_PathInstall As String

    Public Sub New(ByVal PathInstall As String)
        MyBase.New()
        m_PathInstall = PathInstall
        Inicializar()
    End Sub
    ''' <summary>
    ''' Resets the line list and restores the default file names, so reloading the configuration
    ''' also discards any names set through the properties.
    ''' </summary>
    Private Sub Inicializar()
        ReDim m_Linhas(0)
        m_Linhas(0) = ""
        m_NumeroLinhas = 0
        m_LinhaSel = 0
        m_FileMesas = "CFGME.txt"
        m_FileProdutos = "CFGTX.txt"
        m_FileConfigurar = "CFGPOSTO.txt"
    End Sub
    Public Property FileMesas() As String
        Get
            Return m_FileMesas
        End Get
        Set(ByVal Value As String)
            m_FileMesas = Value
        End Set
    End Property
    Public Property FileProdutos() As String
        Get
            Return m_FileProdutos
        End Get
        Set(ByVal Value As String)
            m_FileProdutos = Value
        End Set
    End Property
    Public Property FileConfigurar() As String
        Get
            Return m_FileConfigurar
        End Get
        Set(ByVal Value As String)
            m_FileConfigurar = Value
        End Set
    End Property
    Public Property NumeroLinhas() As Integer
        Get
            Return m_NumeroLinhas
        End Get
        Set(ByVal Value As Integer)
            m_NumeroLinhas = Value
        End Set
    End Property
    Public Property LinhaSel() As Integer
        Get
            Return m_LinhaSel
        End Get
        Set(ByVal Value As Integer)
            m_LinhaSel = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns line i of the loaded file, or the marker #N/D# when i lies outside 1 to
    ''' NumeroLinhas.
    ''' </summary>
    Public Function TextoConfiguracao(ByVal i As Integer) As String
        TextoConfiguracao = "#N/D#"
        If i > 0 And i <= NumeroLinhas Then
            TextoConfiguracao = m_Linhas(i)
        End If
    End Function
    ''' <summary>
    ''' Reads CFG.TXT from the install folder line by line, storing each trimmed line at the next
    ''' index. On any exception it returns False and sets the count to zero.
    ''' </summary>
    Public Function CarregaConfiguracoes() As Boolean
        Dim Fich As System.IO.FileStream
        Dim Rd As System.IO.StreamReader
        Dim linha As String
        Try
            Fich = New System.IO.FileStream(m_PathInstall + "\CFG.TXT", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Rd = New System.IO.StreamReader(Fich)

            Rd.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            CarregaConfiguracoes = True
            ' Called only after the file has opened, so a missing file keeps the previous array.
            ' The Catch still sets the count to zero, which makes TextoConfiguracao return #N/D#
            ' for every index.
            Inicializar()
            Do While Rd.Peek() > -1
                linha = Rd.ReadLine()
                NumeroLinhas = NumeroLinhas + 1
                ' Grows the array by one for each line; for example, the third line read lands in
                ' m_Linhas(3).
                ReDim Preserve m_Linhas(NumeroLinhas)
                m_Linhas(NumeroLinhas) = Trim("" & linha)
            Loop
            Rd.Close()
        Catch ex As Exception
            CarregaConfiguracoes = False
            NumeroLinhas = 0
        End Try
    End Function
End Class
