' Stand-in for Microsoft SQL Server's database engine: every statement goes to an SQLite database
' file through Mono.Data.Sqlite, which does the real work. Only the T-SQL that the program uses and
' SQLite lacks is rewritten: ISNULL, and IDENTITY in the schema.
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServer

    Public Enum TipoColuna
        Inteiro
        Numerico
        Real
        Texto
    End Enum

    ''' <summary>
    ''' One column of a result: its name and the SQL Server type it is sent as.
    ''' </summary>
    Public Class Coluna
        Public Nome As String
        Public Tipo As TipoColuna
        Public Tamanho As Integer = 4
        Public Precisao As Integer = 18
        Public Escala As Integer = 0
    End Class

    ''' <summary>
    ''' One statement's answer: the columns and rows of a query, or the rows that an INSERT,
    ''' UPDATE or DELETE touched (Comando names which, as TDS's CurCmd).
    ''' </summary>
    Public Class Resultado
        Public Colunas As New List(Of Coluna)
        Public Linhas As New List(Of Object())
        Public Afectadas As Integer
        Public Comando As Integer
    End Class

    Public Class BaseDados
        Private m_Ligacao As SqliteConnection
        Private ReadOnly m_Bloqueio As New Object

        ''' <summary>
        ''' Opens the database file; a file that does not exist yet is created and the scripts are
        ''' run on it in order (schema, then rows).
        ''' </summary>
        Public Sub New(ByVal Ficheiro As String, ByVal ParamArray Scripts() As String)
            Dim Nova As Boolean = Not File.Exists(Ficheiro)
            m_Ligacao = New SqliteConnection("Data Source=" & Ficheiro & ";Version=3")
            m_Ligacao.Open()
            If Nova Then
                For Each Script As String In Scripts
                    Using Cmd As New SqliteCommand(Traduzir(File.ReadAllText(Script)), m_Ligacao)
                        Cmd.ExecuteNonQuery()
                    End Using
                Next
            End If
        End Sub

        Public Sub Fechar()
            m_Ligacao.Close()
        End Sub

        Public Shared Function Traduzir(ByVal Sql As String) As String
            Sql = Regex.Replace(Sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
            Return Regex.Replace(Sql, "\b\w+\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?", _
                                 "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>
        ''' Runs one statement with its named parameters; the database is used by one caller at a
        ''' time. A failing statement throws SqliteException with SQLite's message.
        ''' </summary>
        Public Function Executar(ByVal Sql As String, ByVal Parametros As Dictionary(Of String, Object)) As List(Of Resultado)
            Dim Resultados As New List(Of Resultado)
            SyncLock m_Bloqueio
                Using Cmd As New SqliteCommand(Traduzir(Sql), m_Ligacao)
                    For Each p As KeyValuePair(Of String, Object) In Parametros
                        Cmd.Parameters.AddWithValue(p.Key, ValorSqlite(p.Value))
                    Next
                    Using Leitor As SqliteDataReader = Cmd.ExecuteReader()
                        Do
                            If Leitor.FieldCount > 0 Then Resultados.Add(LerResultado(Leitor))
                        Loop While Leitor.NextResult()
                        Dim Comando As Integer = CodigoComando(Sql)
                        If Comando <> 0 Then
                            Dim Contagem As New Resultado
                            Contagem.Afectadas = Leitor.RecordsAffected
                            Contagem.Comando = Comando
                            Resultados.Add(Contagem)
                        End If
                    End Using
                End Using
            End SyncLock
            Return Resultados
        End Function

        Private Shared Function ValorSqlite(ByVal Valor As Object) As Object
            If TypeOf Valor Is Decimal Then Return CDbl(Valor)
            If TypeOf Valor Is Boolean Then Return If(CBool(Valor), 1L, 0L)
            Return Valor
        End Function

        Private Shared Function CodigoComando(ByVal Sql As String) As Integer
            Select Case UCase(Sql.TrimStart().Split(" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)(0))
                Case "INSERT" : Return &HC3
                Case "DELETE" : Return &HC4
                Case "UPDATE" : Return &HC5
                Case Else : Return 0
            End Select
        End Function

        ''' <summary>
        ''' Types each column from its declared type (DECIMAL, NUMERIC and MONEY as decimal, INT
        ''' and BIT as integers, text as nvarchar); a computed column is typed from its values.
        ''' </summary>
        Private Shared Function LerResultado(ByVal Leitor As SqliteDataReader) As Resultado
            Dim R As New Resultado
            Dim Declarados As New List(Of String)
            For i As Integer = 0 To Leitor.FieldCount - 1
                Dim C As New Coluna
                C.Nome = Leitor.GetName(i)
                R.Colunas.Add(C)
                Declarados.Add(UCase("" & Leitor.GetDataTypeName(i)))
            Next
            While Leitor.Read()
                Dim Linha(Leitor.FieldCount - 1) As Object
                Leitor.GetValues(Linha)
                R.Linhas.Add(Linha)
            End While
            For i As Integer = 0 To R.Colunas.Count - 1
                TipoDeclarado(R.Colunas(i), Declarados(i), R.Linhas, i)
            Next
            Return R
        End Function

        Private Shared Sub TipoDeclarado(ByVal C As Coluna, ByVal Declarado As String, ByVal Linhas As List(Of Object()), ByVal i As Integer)
            Dim Medida As Match = Regex.Match(Declarado, "\(\s*(\d+)\s*(,\s*(\d+))?")
            If Declarado.Contains("DEC") Or Declarado.Contains("NUMERIC") Or Declarado.Contains("MONEY") Then
                C.Tipo = TipoColuna.Numerico
                If Declarado.Contains("MONEY") Then C.Escala = 4 : C.Precisao = 19
                If Medida.Success Then
                    C.Precisao = CInt(Medida.Groups(1).Value)
                    If Medida.Groups(3).Success Then C.Escala = CInt(Medida.Groups(3).Value)
                End If
            ElseIf Declarado.Contains("INT") Or Declarado.Contains("BIT") Then
                C.Tipo = TipoColuna.Inteiro
                If Declarado.Contains("BIGINT") Then C.Tamanho = 8
            ElseIf Declarado.Contains("CHAR") Or Declarado.Contains("TEXT") Then
                C.Tipo = TipoColuna.Texto
            ElseIf Declarado.Contains("REAL") Or Declarado.Contains("FLOA") Or Declarado.Contains("DOUB") Then
                C.Tipo = TipoColuna.Real
            Else
                ' computed: the values decide
                C.Tipo = TipoColuna.Inteiro
                Dim Algum As Boolean = False
                For Each Linha As Object() In Linhas
                    Dim v As Object = Linha(i)
                    If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                    Algum = True
                    If TypeOf v Is String Or TypeOf v Is Byte() Then
                        C.Tipo = TipoColuna.Texto
                        Exit For
                    ElseIf TypeOf v Is Double Or TypeOf v Is Single Then
                        C.Tipo = TipoColuna.Real
                    ElseIf TypeOf v Is Decimal And C.Tipo = TipoColuna.Inteiro Then
                        C.Tipo = TipoColuna.Numerico
                        C.Precisao = 38
                        C.Escala = 6
                    ElseIf C.Tipo = TipoColuna.Inteiro AndAlso Math.Abs(Convert.ToInt64(v)) > Integer.MaxValue Then
                        C.Tamanho = 8
                    End If
                Next
                If Not Algum Then C.Tipo = TipoColuna.Texto
            End If
        End Sub

        Public Shared Function Texto(ByVal v As Object) As String
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
