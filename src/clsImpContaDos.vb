' Prints a table's bill. It reads the table's order lines from MesaPedidoLinha joined to Produto,
' fills each line of a text template loaded from a ".pcf" file, writes the result to a temporary
' file, copies that file to the printer and then marks the table's lines as billed. Each template
' placeholder passes from PreencherLinhaDocumento to CarregarValorCampo, which parses its layout,
' and then to ValorCampo, which picks the value. AppUso and Path must be set before ImprimirConta
' runs. The class's state holds the template arrays and the current copy number and total.
' EnviarMsgImprimirConta only queues a print request row in MsgCmdTSS.
Option Strict Off
Option Explicit On 
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data
Imports PridaLor.Cyraren.RotinasBase
Imports PridaLor.ComandosPDA

Friend Class clsImpContaDos

	''' <summary>
	''' Template lines for the header, the order lines and the footer. Index 0 is never filled;
	''' entries start at 1 and each array grows by ReDim Preserve as the .pcf file is read.
	''' </summary>
	Dim arCab() As CfgLinha
	Dim arLin() As CfgLinha
	Dim arFim() As CfgLinha
	
	''' <summary>
	''' Number of entries used in arCab, arLin and arFim. Each loop runs from 1 to its count, so 0
	''' means that section prints nothing.
	''' </summary>
	Dim nLinCab As Short
	Dim nLinLin As Short
	Dim nLinFim As Short
	
	'Variaveis related to the printed Document
	Dim mvarModelo As String 'document model code to load the print configuration
	Dim mvarMesa As String 'code of the mesa to print the Doc
	Dim mvarMesaNome As String 'name of the Mesa to print the doc
	Dim mvarMesaGrupo As String 'mesa Grupo to print the doc
	Dim mvarNumVia As Integer 'Document Print numCopy
	Dim mvarTotalDoc As Decimal 'Document total value
	Dim mvarPath As String 'Applicaton Path used to load file and memory print
	Dim mvarImpressora As clsCtrImp 'printer class to control the print

    Private m_Ok As Boolean
    Private m_Conn As SqlConnection
    Private m_Message As String
	''' <summary>
	''' Writer for the temporary print file. It is opened in ImprimirConta and shared with the
	''' header, line and footer writers, so it must be open before they run.
	''' </summary>
	Dim m_LinhaPrint As StreamWriter
	''' <summary>
	''' Supplies company data and the user code and name to ValorCampo and EnviarMsgImprimirConta.
	''' It must be assigned before either is used.
	''' </summary>
	Dim m_AppUso As ComandosPDA.clsComandoPDA
	
	''' <summary>
	''' Holds one row of the order-line query in the form the template fields read it.
	''' </summary>
	Private Structure LinhaPedido
		Dim RefProduto As String
		Dim DescProduto As String 
		Dim UnidProduto As String
		Dim ObsLinha as String
		Dim TextoLinha As String
		Dim Qt As Decimal
		Dim Pvp As Decimal
		Dim TxIva As Decimal
		
		Public Function Total() As Decimal
            ' Rounds to 2 decimals with Decimal's default midpoint-to-even rule. For example, Pvp
            ' 1.25 and Qt 3 give 3.75, and Pvp 0.125 and Qt 1 give 0.12.
            Total = System.Math.Round(Pvp * Qt, 2)
		End Function
	End Structure
	
	Private Structure CfgLinha
		Dim Linha As String
		''' <summary>
		''' Only status 0 lines are written out. Lines with status 1 or 2 are stored but produce no
		''' output here.
		''' </summary>
		Dim Status As Integer 'status da linha: 0-calculada; 1-vazio; 2-fixa
	End Structure
	
	''' <summary>
	''' A field value tagged with its type. Only the member that matches Tipo is filled; the others
	''' keep their defaults.
	''' </summary>
	Private Structure ItemCampo
		Dim Inteiro As Integer
		Dim Palavra As String 
		Dim Data As Date
		Dim Valor As Decimal
		Dim Tipo As TiposCampos
	End Structure
	
	''' <summary>
	''' Inteiro is the first member, so an ItemCampo whose Tipo is never set reads as Inteiro with
	''' value 0.
	''' </summary>
	Private Enum TiposCampos
		Inteiro
		Palavra 
		Data
		Valor
	End Enum

	Public Sub New(ByVal AppPath As String)
		' Inicializar_Classe clears mvarPath, so the path must be assigned after this call; in the
		' other order the path would end up empty.
		Inicializar_Classe(AppPath)
		mvarPath = AppPath
	End Sub

	Private Sub Inicializar_Classe(ByVal AppPath As String)
		mvarImpressora = New clsCtrImp(AppPath)
		m_Ok = False
		m_Message = ""
		mvarPath = ""
	End Sub
	
	Public Property AppUso() As ComandosPDA.clsComandoPDA
		Get
			AppUso = m_AppUso
		End Get
		Set(ByVal Value As ComandosPDA.clsComandoPDA)
			m_AppUso = Value
		End Set
	End Property
	
	Public Property Ok() As Boolean
		Get
            Return m_Ok
		End Get
		Set(ByVal Valor As Boolean)
            m_Ok = Valor
		End Set
	End Property

    Public Property Message() As String
        Get
            Return m_Message
        End Get
        Set(ByVal value As String)
            m_Message = value
        End Set
    End Property
	
	''' <summary>
	''' ImprimirConta sets m_Conn directly and then runs its queries through this property.
	''' </summary>
	Public Property Conn() As SQLConnection 
		Get
	            conn = m_Conn
		End Get
		Set(ByVal Value As SqlConnection)
	            m_Conn = Value
		End Set
	End Property
	
	
	Public Property Path() As String 
		Get
			Path = mvarPath
		End Get
		Set(ByVal Value As String)
			mvarPath = Value
		End Set
	End Property
	
	Public Property TotalDoc() As Decimal
		Get
			TotalDoc = mvarTotalDoc
		End Get
		Set(ByVal Value As Decimal)
			mvarTotalDoc = Value
		End Set
	End Property
	
	Public Property NumVia() As Integer
		Get
			NumVia = mvarNumVia
		End Get
		Set(ByVal Value As Integer)
			mvarNumVia = Value
		End Set
	End Property
	
	Public Property Mesa() As String 
		Get
			Mesa = mvarMesa
		End Get
		Set(ByVal Value As String)
			mvarMesa = Value
		End Set
	End Property
	
	Public Property MesaGrupo() As String
		Get
			MesaGrupo = mvarMesaGrupo
		End Get
		Set(ByVal Value As String)
			mvarMesaGrupo = Value
		End Set
	End Property
	
	Public Property MesaNome() As String
		Get
			MesaNome = mvarMesaNome
		End Get
		Set(ByVal Value As String)
			mvarMesaNome = Value
		End Set
	End Property
	
	Public Property Modelo() As String 
		Get
			Modelo = mvarModelo
		End Get
		Set(ByVal Value As String)
			mvarModelo = Value
		End Set
	End Property
	
	''' <summary>
	''' The printer object is created once in the constructor. ImprimirConta loads its settings for
	''' each model.
	''' </summary>
	Public ReadOnly Property Impressora() As clsCtrImp
		Get
			Impressora = mvarImpressora
		End Get
	End Property
	
    ''' <summary>
    ''' Opens its own connection from sConnect and inserts one request row for the table with fixed
    ''' TipoMsg 2 and StatusMsg 0. It returns True on success. On failure it returns False and
    ''' leaves the reason in m_Message.
    ''' </summary>
    Public Function EnviarMsgImprimirConta(ByVal sConnect As String, ByVal MesaEntrada As String, ByVal PdaID As Long, ByVal CodigoServer As String)
        Dim comm As New SqlCommand
        Dim strSQL As String
        ' A local connection that hides the Conn property inside this method, so m_Conn is not
        ' touched.
        Dim Conn As New SqlClient.SqlConnection(sConnect)

        Try
            Conn.Open()
        Catch oExept2 As SQlclient.SQLException
            m_Message = "Falha na Abertura da Ligação."
            EnviarMsgImprimirConta = False
            Exit Function
        End Try

        Try
            comm.Connection = Conn

            ' The ServerMsg column is included only when a non-blank server code is given.
            ' Otherwise the row is inserted without it.
            If CodigoServer.Trim.Length > 0 Then

                strSQL = "INSERT INTO MsgCmdTSS (" & _
                " MesaMsg, UserMsg, TipoMsg, PdaMsg, StatusMsg, ServerMsg " & _
                " ) " & _
                " VALUES ( "
                strSQL = strSQL & CVTextoSQL(MesaEntrada)
                strSQL = strSQL & ", " & CVTextoSQL(AppUso.UserCodigo)
                strSQL = strSQL & ", 2 "
                strSQL = strSQL & ", " & PdaID
                strSQL = strSQL & ", 0"
                strSQL = strSQL & ", " & CVTextoSQL(CodigoServer)
                strSQL = strSQL & ") "
            Else
                strSQL = "INSERT INTO MsgCmdTSS (" & _
                " MesaMsg, UserMsg, TipoMsg, PdaMsg, StatusMsg " & _
                " ) " & _
                " VALUES ( "
                strSQL = strSQL & CVTextoSQL(MesaEntrada)
                strSQL = strSQL & ", " & CVTextoSQL(AppUso.UserCodigo)
                strSQL = strSQL & ", 2 "
                strSQL = strSQL & ", " & PdaID
                strSQL = strSQL & ", 0"
                strSQL = strSQL & ") "
            End If

            With comm
                .CommandText = strSQL
                .CommandType = CommandType.Text
                .ExecuteNonQuery()
            End With
            Conn.Close()
            EnviarMsgImprimirConta = True

        Catch oExept2 As SQlclient.SQLException
            Conn.Close()
            m_Message = "Falha ao registar pedido:" & oExept2.Message
            EnviarMsgImprimirConta = False
            Exit Function
        End Try
    End Function
	
	Public Function ImprimirConta( ByVal sConnect As String, ByVal Item As PridaLor.ComandosPDA.ListaMesas, ByVal Modelo As String) As Boolean

        Dim comm As New SqlCommand
        Dim Counter As Integer
        Dim strSQL As String
        Dim nQt As Integer
        Dim Rs As SqlDataReader
        Dim LinhaCFG As String
        Dim LinhaPFG As String
        Dim strTMP As String
        Dim DadosLinha As LinhaPedido

        Try
            ' The opened connection is kept in m_Conn. The later "Conn" references read this
            ' through the property. It is closed before every return.
            m_Conn = New SqlClient.SqlConnection(sConnect)
            m_Conn.Open()
        Catch oExept2 As SqlClient.SqlException
            m_Message = "Falha ao abrir Ligacao." & oExept2.Message
            Return False
        End Try

        ' The trimmed model name sets both the printer settings file and the template file name
        ' used below.
        Me.Modelo = Trim(Modelo)

        ' These values are kept in fields because the C01, C04 and C05 template fields read them
        ' through ValorCampo.
        Mesa = Item.Codigo
        MesaNome = Item.Descricao
        MesaGrupo = Item.Grupo

        With Impressora
            .Path = Path
            ' The printer needs Path before LoadImpressora, because the model's settings are found
            ' relative to it.
            If Not .LoadImpressora(Me.Modelo) Then
                m_Conn.Close()
                Return False
            End If

        End With

        ImprimirConta = True
        ' Default number of copies. It is used when the template has no #V0: line.
        nQt = 1

        nLinCab = 0
        nLinFim = 0
        nLinLin = 0
        ' Resets the counts and arrays, so a second call does not add to the previous model's
        ' template.
        ReDim arCab(1)
        ReDim arLin(1)
        ReDim arFim(1)

        'carrega o ficheiro de configuração
        '---- Ficheiro de CFG ----
        Dim Stream As StreamReader
        Try
            ' The template file is Path\<Modelo>.pcf, read with the system default encoding.
            LinhaCFG = Path & "\" & Me.Modelo & ".pcf"
            Stream = New IO.StreamReader(LinhaCFG, System.Text.Encoding.Default)
        Catch oExcept As IO.IOException
            ImprimirConta = False
            m_Message = "Falha ao Abrir Ficheiro de Configuração:" & oExcept.Message
        End Try

        ' ImprimirConta is still True unless opening the template failed; the function's own
        ' return value doubles as the error flag.
        If Not ImprimirConta Then
            m_Conn.Close()
            Return False
        End If

        Do
            Try
                LinhaPFG = Stream.ReadLine
                If Not (LinhaPFG Is Nothing) Then
                    LinhaPFG = "" & LinhaPFG
                    ' Each template line is sorted by its first four characters, upper-cased, so
                    ' "#c0:" matches "#C0:". Lines with any other prefix are ignored.
                    strTMP = UCase(Mid(LinhaPFG, 1, 4))
                    Select Case strTMP
                        Case "#V0:" 'numero de vias
                            ' The text after "#V0:" becomes the copy count through the implicit
                            ' conversion allowed by Option Strict Off. For example, "#V0:2" prints
                            ' two copies.
                            nQt = "" & Mid(LinhaPFG, 5)
                        Case "#C0:", "#C1:", "#C2:" 'linhas do cabecalho do projecto
                            nLinCab = nLinCab + 1
                            ReDim Preserve arCab(nLinCab)
                            With arCab(nLinCab)
                                ' Substring(4) keeps everything after the prefix, spaces included,
                                ' because the template text is printed as it stands.
                                .Linha = LinhaPFG.Substring(4)
                                ' The third prefix character is the digit 0, 1 or 2, converted to
                                ' the Integer status.
                                .Status = Mid(strTMP, 3, 1)
                            End With
                        Case "#L0:", "#L1:", "#L2:" 'linhas do pedido
                            nLinLin = nLinLin + 1
                            ReDim Preserve arLin(nLinLin)
                            With arLin(nLinLin)
                                .Linha = LinhaPFG.Substring(4)
                                .Status = Mid(strTMP, 3, 1)
                            End With
                        Case "#R0:", "#R1:", "#R2:" 'rodape do projecto
                            nLinFim = nLinFim + 1
                            ReDim Preserve arFim(nLinFim)
                            With arFim(nLinFim)
                                .Linha = LinhaPFG.Substring(4)
                                .Status = Mid(strTMP, 3, 1)
                            End With
                    End Select
                End If
            Catch oExcept As IO.IOException
                ImprimirConta = False
                m_Message = "Falha ao ler configuração do modelo:" & oExcept.Message
            End Try
        Loop Until ((LinhaPFG Is Nothing) Or Not ImprimirConta)
        Stream.Close()

        If Not ImprimirConta Then

            m_Conn.Close()
            Return False
        End If

        ' A zero or negative #V0: value still prints one copy.
        If nQt <= 0 Then nQt = 1

        Try
            ' The temporary file name comes from the printer settings. Passing False as the append
            ' flag overwrites any earlier print.
            LinhaCFG = Path & "\" & Impressora.TmpPrint
            m_LinhaPrint = New IO.StreamWriter(LinhaCFG, False, System.Text.Encoding.Default)
        Catch oExcep As System.IO.IOException
            m_Message = "Falha ao criar Ficheiro de saída:" & oExcep.Message
            m_Conn.Close()
            Return False
        End Try

        NumVia = 1


        ' Each copy runs the query again and writes the header, lines and footer again. NumVia
        ' tells ValorCampo which copy label to print.
        While NumVia <= nQt And ImprimirConta

            ' In summary mode, lines with the same product and price become one row. Quantities
            ' are summed, the largest note is kept, and rows are ordered by each group's first
            ' line id.
            If Impressora.Resumo Then
                strSQL = "SELECT P.RefProduto, P.DescProduto, P.TIVAProduto, P.UnidProduto,  " & _
              " ML.RefArtLinPM, SUM(ML.QtArtLinPM) as QtArtLinPM, ML.PvpArtLinPM, " & _
              " MAX(ML.ObsLinPM) as ObsLinPM " & _
              " FROM  MesaPedidoLinha  AS ML " & _
              " INNER JOIN Produto AS P ON  P.REFPRODUTO = ML.RefArtLinPM " & _
              " GROUP BY ML.CodMesa, P.RefProduto, P.DescProduto, P.TIVAProduto, P.UnidProduto, " & _
              "  ML.RefArtLinPM, ML.PvpArtLinPM " & _
              " HAVING ML.CodMesa = " & CVTextoSQL(Mesa) & _
              " ORDER BY MIN(IdLinPM) "
            Else
                strSQL = "SELECT P.RefProduto, P.DescProduto, P.TIVAProduto, P.UnidProduto,  " & _
             " ML.RefArtLinPM, ML.QtArtLinPM, ML.PvpArtLinPM, " & _
             " ML.ObsLinPM " & _
             " FROM  MesaPedidoLinha  AS ML " & _
             " INNER JOIN Produto AS P ON  P.REFPRODUTO = ML.RefArtLinPM " & _
             " WHERE ML.CodMesa = " & CVTextoSQL(Mesa) & _
             " ORDER BY IdLinPM "
            End If

            Try
                With comm
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = Conn
                End With

                RS = comm.ExecuteReader
            Catch oExcept As System.Exception
                ImprimirConta = False
                m_Message = "Falha no Comando de Pesquisa:" & oExcept.Message
                m_LinhaPrint.Close()
                m_Conn.Close()
                Return False
            End Try
            ' The total restarts for each copy. The header is written right after this, so a T01
            ' field in the header prints 0, while in the footer it prints the full sum.
            TotalDoc = 0
            ' For the first copy the header receives an empty line structure. For later copies it
            ' receives the last line of the previous copy.
            ImprimeCabPedido(DadosLinha)
            While RS.Read


                Try
                    ' Concatenating with "" turns a database NULL into an empty string before
                    ' Trim.
                    DadosLinha.RefProduto = ("" & RS.GetValue(RS.GetOrdinal("RefProduto"))).Trim
                    DadosLinha.DescProduto = ("" & RS.GetValue(RS.GetOrdinal("DescProduto"))).Trim
                    DadosLinha.UnidProduto = ("" & RS.GetValue(RS.GetOrdinal("UnidProduto"))).Trim
                    DadosLinha.ObsLinha = ("" & RS.GetValue(RS.GetOrdinal("ObsLinPM"))).Trim
                    If DadosLinha.ObsLinha.Length > 0 Then
                        ' A line with a note prints as "description/note"; for example, "Soup"
                        ' with note "no salt" gives "Soup/no salt".
                        DadosLinha.TextoLinha = DadosLinha.DescProduto & "/" & DadosLinha.ObsLinha
                    Else
                        DadosLinha.TextoLinha = DadosLinha.DescProduto
                    End If
                    ' These numeric columns are converted from their string form into Decimal by
                    ' Option Strict Off conversions.
                    DadosLinha.Qt = "" & RS.GetValue(RS.GetOrdinal("QtArtLinPM"))
                    DadosLinha.Pvp = "" & RS.GetValue(RS.GetOrdinal("PvpArtLinPM"))
                    DadosLinha.TxIva = "" & RS.GetValue(RS.GetOrdinal("TIVAProduto"))
                    ' Adds each line's rounded total, so the document total is the sum of rounded
                    ' line values.
                    TotalDoc = TotalDoc + DadosLinha.Total
                Catch oExc As DataException
                    m_Message = "Falha Ler Linha:" & oExc.Message
                    ImprimirConta = False

                    m_LinhaPrint.Close()
                    m_Conn.Close()
                    Return False
                End Try

                ' Every status 0 "#L" template line is written once for each order line, filled
                ' with that line's data.
                For Counter = 1 To nLinLin
                    Select Case arLin(Counter).Status
                        Case 0
                            m_LinhaPrint.WriteLine(PreencherLinhaDocumento(arLin(Counter).Linha, DadosLinha))
                    End Select

                Next

            End While
            RS.Close()

            'imprime o rodape
            Call ImprimeRodapePedido(DadosLinha)
            NumVia = NumVia + 1
        End While


        ' fecha o ficheiro de impressao
        m_LinhaPrint.Close()


            With Impressora
                ' copia o ficheiro para a impressora
                Try

                    ' Copies the finished file onto the printer destination named in the printer
                    ' settings, overwriting it.
                    File.Copy(Path & "\" & .TmpPrint, .Printer, True)

                    ImprimirConta = True
                Catch oExcep As IO.IOException
                    m_Message = "Falha ao enviar impressão:" & oExcep.Message
                    ImprimirConta = False
                End Try
                If ImprimirConta Then
                    ' The success message box is shown unless the printer settings set CancelMsg.
                    If Not .CancelMsg Then MsgBox("IMPRESSÃO DE CONTA CONCLUÍDA COM SUCESSO")

                    Try

                        ' Marks every line of the table as billed. If this fails, the user sees a
                        ' message, but the function still returns True, because the print itself
                        ' succeeded.
                        strSQL = "UPDATE MesaPedidoLinha SET StContaLinPM = 1 " & _
                                 " WHERE CodMesa = " & CVTextoSQL(Mesa)
                        With comm
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Connection = Conn
                            .ExecuteNonQuery()
                        End With

                    Catch oExcept As Exception
                        MsgBox("Falha ao registar impressão da conta.")

                    End Try

                End If
            End With

        m_Conn.Close()
        Return ImprimirConta

    End Function

	Private Function ImprimeCabPedido(ByVal RS As LinhaPedido) As Boolean
		
		Dim Counter As Short
		
		Try
				ImprimeCabPedido = True
            ' Writes Val(Topo) blank lines before the header; a Topo that is not numeric gives 0
            ' lines.
            For Counter = 1 To Val(Impressora.Topo)
                m_LinhaPrint.WriteLine()
            Next Counter
            For Counter = 1 To nLinCab
                Select Case arCab(Counter).Status
                    Case 0
                        m_LinhaPrint.WriteLine(PreencherLinhaDocumento(arCab(Counter).Linha, RS))
                End Select
            Next Counter
        Catch oExcept As IO.IOException
            MsgBox("FALHA NO CABEÇALHO:" & oExcept.Message)
            ImprimeCabPedido = False
        End Try
	End Function
	
	''' <summary>
	''' Writes the footer's status 0 lines, filled with the given line data.
	''' </summary>
	Private Function ImprimeRodapePedido(ByRef RS As LinhaPedido) As Boolean
		
		Dim nLinha As Short
		
      
        For nLinha = 1 To nLinFim
            Select Case arFim(nLinha).Status
                Case 0
                    m_LinhaPrint.WriteLine(PreencherLinhaDocumento(arFim(nLinha).Linha, RS))
            End Select
        Next nLinha
	End Function
	
	''' <summary>
	''' Replaces each «code» in a template line with its field value and copies the other text
	''' unchanged. For example, "Mesa «C01:E:6» ok" gives "Mesa " followed by the padded table code
	''' and " ok". A « with no closing » after it is left in the output together with the rest of
	''' the line.
	''' </summary>
	Private Function PreencherLinhaDocumento(ByVal slinha As String, ByVal RS As LinhaPedido) As String
		
		Dim k As Short
		Dim j As Short
		Dim i As Short
		Dim CadeiaFinal As String 
		Dim CadeiaCodigo As String

        Try
            CadeiaFinal = ""
            j = 1
            k = 1
            ' j is the search position and k is the start of text not yet copied. The loop ends
            ' when no more « is found or j passes the end of the line.
            While j > 0 And j <= Len(slinha)
                j = InStr(j, slinha, "«")
                If j > 0 Then
                    'copia a parte anterior
                    CadeiaFinal = CadeiaFinal & Mid(slinha, k, j - k)
                    i = InStr(j + 1, slinha, "»")
                    If i = 0 Then
                        'copia a parte restante (after the loop, from k)
                        k = j
                        j = 0
                    Else
                        ' The text between the markers is the field code. For example, for
                        ' "«V03:D:10:0.00»" the code is "V03:D:10:0.00".
                        CadeiaCodigo = Mid(slinha, j + 1, i - j - 1)
                        CadeiaFinal = CadeiaFinal & CarregarValorCampo(CadeiaCodigo, RS)
                        j = i + 1
                        k = j
                    End If

                End If
            End While

            ' Adds the text after the last placeholder, or the rest of the line when the last «
            ' had no closing ».
            CadeiaFinal = CadeiaFinal & Mid(slinha, k)

        Catch oExcept As Exception
            ' Any error replaces the whole line with "ERRO" and the message, so printing
            ' continues.
            CadeiaFinal = "ERRO" & oExcept.Message
            MsgBox(oExcept.Message)
        End Try
		
		PreencherLinhaDocumento = CadeiaFinal
		
	End Function
	
	''' <summary>
	''' Parses "name:align:width:format". "V03:D:10:0.00" gives variable V03, alignment D, width 10
	''' and format "0.00". A code starting with "[" is a printer command instead.
	''' </summary>
	Private Function CarregarValorCampo( ByVal sCampo As String, ByVal RS As LinhaPedido) As String
		
		Dim strFormatoCampo As String
		Dim nFixComp As Short
		Dim nSep As Short
		Dim nSep2 As Short
		Dim strVarCampo As String
		Dim strTipoAlinha As String
		
		
		Dim valCampo As ItemCampo
		
        On Error GoTo ErrorHandler
		
        CarregarValorCampo = ""

        If Mid(sCampo, 1, 1) = "[" Then
            ' e' um comando de impressora
            strFormatoCampo = Mid(sCampo, 2, Len(sCampo) - 2)
            CarregarValorCampo = Impressora.SequenciaEscape(strFormatoCampo)
            Exit Function
        End If

        strVarCampo = ""
        strTipoAlinha = ""
        ' Width 40 is used whenever the code gives no width.
        nFixComp = 40
        strFormatoCampo = ""

        'separador campo
        nSep = InStr(1, sCampo, ":")
        If nSep > 0 Then
            strVarCampo = Mid(sCampo, 1, nSep - 1) 'nome da variavel
            strTipoAlinha = Mid(sCampo, nSep + 1, 1) 'tipo de alinhamento
            nSep = nSep + 1
            nSep = InStr(nSep, sCampo, ":")
            If nSep > 0 Then 'tem coprimento e formato
                nSep = nSep + 1
                nSep2 = InStr(nSep, sCampo, ":")
                If nSep2 > 0 Then
                    ' Val reads the leading number, so a width such as "10x" gives 10 and a width
                    ' that is not numeric gives 0.
                    nFixComp = Val(Mid(sCampo, nSep, nSep2 - nSep))
                    strFormatoCampo = Mid(sCampo, nSep2 + 1)
                Else
                    nFixComp = Val(Mid(sCampo, nSep))
                End If
            End If
        End If

        valCampo = ValorCampo( strVarCampo, RS)

        ' The format string is applied only to dates, integers and decimals; text fields ignore
        ' it.
        If Len(strFormatoCampo) > 0 Then
            Select Case valCampo.Tipo
                Case TiposCampos.Data
                    CarregarValorCampo = valCampo.Data.ToString(strFormatoCampo)
                Case TiposCampos.Inteiro
                    CarregarValorCampo = valCampo.Inteiro.ToString(strFormatoCampo)
                Case TiposCampos.Valor
                    CarregarValorCampo = valCampo.Valor.ToString(strFormatoCampo)
                Case Else
                    CarregarValorCampo = valCampo.Palavra
            End Select
        Else
            Select Case valCampo.Tipo
                Case TiposCampos.Data
                    CarregarValorCampo = valCampo.Data.ToString
                Case TiposCampos.Inteiro
                    CarregarValorCampo = valCampo.Inteiro.ToString
                Case TiposCampos.Valor
                    CarregarValorCampo = valCampo.Valor.ToString
                Case Else
                    CarregarValorCampo = valCampo.Palavra
            End Select
        End If
        ' A width of 0 or less is reset to 40, so the padding below always gets a positive width.
        If nFixComp <= 0 Then
            'funcao de tamanho fixo será feita no cliente windows
            nFixComp = 40
        End If

        ' Alignment is the single character after the first colon. D and C choose right and
        ' centre; anything else, including none, gives left.
        Select Case UCase(strTipoAlinha)
            Case "D" 'right alinha
                CarregarValorCampo = RightPad(CarregarValorCampo, nFixComp)
            Case "C" 'centra
                CarregarValorCampo = CenterPad(CarregarValorCampo, nFixComp)
            Case Else 'default a esquerda
                CarregarValorCampo = LeftPad(CarregarValorCampo, nFixComp)
        End Select
        Exit Function
' Any runtime error in this method returns the error text as the field value, so it appears on the
' printed line.
ErrorHandler: 
        CarregarValorCampo = "Erro:" & Err.Description & "/" & Err.Source
	End Function
	
	''' <summary>
	''' The first character of the code picks the source group and the next two characters pick the
	''' item. An unknown item leaves the member empty while Tipo is still set by the group.
	''' </summary>
	Private Function ValorCampo( ByVal Cod As String, ByVal ItemValor As LinhaPedido) As ItemCampo
		Dim Grupo As String
		Dim ValCod As Short
		
		Grupo = Mid(Cod, 1, 1)
        ' Only two digits are read, so "L05" and "L5" both give 5, and "L123" gives 12.
        ValCod = Val(Mid(Cod, 2, 2))

        Select Case UCase(Grupo)

            Case "E" ' empresa
                ValorCampo.Tipo = TiposCampos.Palavra
                Select Case ValCod
                    Case 1
                        ValorCampo.Palavra = AppUso.AppEmpresa
                    Case 2
                        ValorCampo.Palavra = AppUso.AppEmpObs
                    Case 3
                        ValorCampo.Palavra = AppUso.AppEmpMorada
                    Case 4
                        ValorCampo.Palavra = AppUso.AppEmpLocal
                    Case 5
                        ValorCampo.Palavra = AppUso.AppEmpCPostal
                    Case 6
                        ValorCampo.Palavra = AppUso.AppEmpTelefone
                    Case 7
                        ValorCampo.Palavra = AppUso.AppEmpCapitalSocial
                    Case 8
                        ValorCampo.Palavra = AppUso.AppEmpConservatoria
                    Case 9
                        ValorCampo.Palavra = AppUso.AppEmpNCtr

                End Select
            Case "C" 'documento
                ValorCampo.Tipo = TiposCampos.Palavra
                Select Case ValCod
                    Case 1 'id da mesa
                        ValorCampo.Palavra = Mesa
                    Case 2 'nome do user
                        ValorCampo.Palavra = AppUso.UserCodigo
                    Case 3
                        ' The copy label depends on NumVia, the current copy: 1, 2 and 3 have
                        ' their own names and any later copy prints "COPIA".
                        Select Case NumVia
                            Case 1
                                ValorCampo.Palavra = "Original"
                            Case 2
                                ValorCampo.Palavra = "Duplicado"
                            Case 3
                                ValorCampo.Palavra = "Triplicado"
                            Case Else
                                ValorCampo.Palavra = "COPIA"
                        End Select
                    Case 4
                        ValorCampo.Palavra = MesaNome
                    Case 5
                        ValorCampo.Palavra = MesaGrupo
                    Case 6
                        ValorCampo.Palavra = AppUso.UserNome
                End Select

            Case "T" 'total documento
                ValorCampo.Tipo = TiposCampos.Valor
                ' Only item 1 is defined here. Any other item returns the Valor type with 0.
                Select Case (ValCod)
                    Case 1
                        ValorCampo.Valor = TotalDoc
                    Case Else
                End Select

            Case "L" 'texto
                ValorCampo.Tipo = TiposCampos.Palavra
                Select Case ValCod
                    Case 1
                        ValorCampo.Palavra = Trim("" & ItemValor.RefProduto)
                    Case 2
                        ValorCampo.Palavra = Trim("" & ItemValor.DescProduto)
                    Case 3
                        ValorCampo.Palavra = Trim("" & ItemValor.UnidProduto)
                    Case 4
                        ValorCampo.Palavra = Trim("" & ItemValor.ObsLinha)
                    Case 5
                        ValorCampo.Palavra = Trim("" & ItemValor.TextoLinha)
                End Select
            Case "V" 'valor numerico real
                ValorCampo.Tipo = TiposCampos.Valor
                Select Case ValCod
                    Case 1
                        ValorCampo.Valor = ItemValor.Qt
                    Case 2
                        ValorCampo.Valor = ItemValor.Pvp
                    Case 3
                        ValorCampo.Valor = ItemValor.Total
                    Case 4
                        ValorCampo.Valor = ItemValor.TxIva
                End Select


            Case "D" 'data
                ValorCampo.Tipo = TiposCampos.Data
                Select Case ValCod
                    Case 1
                        ValorCampo.Data = Today
                End Select
            Case "H"
                ValorCampo.Tipo = TiposCampos.Palavra
                Select Case ValCod
                    Case 1
                        ' The first five characters of TimeString give hours and minutes, for
                        ' example "14:05".
                        ValorCampo.Palavra = Mid(TimeString, 1, 5)
                End Select
        End Select
	End Function
End Class
