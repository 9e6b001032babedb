''' <summary>
''' Prints order slips from text templates and records order messages in the database. A template
''' file named after a printer model is read into three arrays: header lines marked #C, item lines
''' marked #L and footer lines marked #R. The digit after the letter decides whether a line prints
''' for Tipo 0, for Tipo 1 or for both. Fields in «» are filled from a LinhaPedido, the table
''' properties and AppUso, written to the Impressora.TmpPrint spool file, and copied to
''' Impressora.Printer. ImprimePedido prints one product, and ImprimePedidoGlobal prints one slip
''' per print location for a table's pending lines and then marks those lines as sent.
''' EnviarMsgPedidoGlobal inserts a message row. All of these share the template arrays, the spool
''' writer and the table fields, and AppUso and AppInfo must be assigned before use.
''' </summary>
Friend Class clsImpPedidoDos
    '------------------------------------------------------------------------------
    ' PEDIDO GLOBAL
    '------------------------------------------------------------------------------

    '------------------------------------------------------------------------------
    'OBJECTOS
    Private Structure CfgLinha
        ''' <summary>
        ''' Holds the template text after the 4-character prefix. Status is the prefix digit: 0
        ''' always prints, 1 prints only when Tipo is 0, and 2 prints only when Tipo is 1.
        ''' </summary>
        Public Linha As String
        Public Status As Short
    End Structure
    ''' <summary>
    ''' The arrays are used from index 1. Element 0 is never read, and the matching nLin* count is
    ''' the last filled index that the print loops run to.
    ''' </summary>
    Private arCab() As CfgLinha
    Private arLin() As CfgLinha
    Private arFim() As CfgLinha
    Private nLinCab As Short
    Private nLinLin As Short
    Private nLinFim As Short
    '-
    Private mvarModelo As String
    Private mvarMesa As String
    Private mvarMesaNome As String
    Private mvarMesaGrupo As String
    Private mvarTipo As Integer
    ''' <summary>
    ''' Created in Inicializar_Classe; LoadImpressora on it must succeed before TmpPrint, Printer,
    ''' Topo or SequenciaEscape are used for a model.
    ''' </summary>
    Private mvarImpressora As clsCtrImp
    ''' <summary>
    ''' The folder where both the .pcf template and the spool file are resolved.
    ''' </summary>
    Private mvarPath As String
    '-
    Private m_sConnect As String
    ''' <summary>
    ''' Set by ImprimePedido to its own result, and set False by its error handler; the other public
    ''' methods do not touch it.
    ''' </summary>
    Private m_Ok As Boolean
    Private m_Message As String
    '------------------------------------------------------------------------------
    Private m_LinhaPrint As System.IO.StreamWriter
    '------------------------------------------------------------------------------

    '------------------------------------------------------------------------------
    Private m_AppUso As PridaLor.ComandosPDA.clsComandoPDA
    ''' <summary>
    ''' Supplies AppInfo.ID for EnviarMsgPedidoGlobal and ModeloLocal for ImprimePedidoGlobal, so it
    ''' must be set first, as must AppUso for the E, C02 and C05 fields.
    ''' </summary>
    Private m_AppInfo As PridaLor.ComandosPDA.clsDadosApp

    ''' <summary>
    ''' Only stores the connection string; each public method opens and closes its own connection.
    ''' </summary>
    Public Sub New(ByVal sConnect As String, ByVal AppPath As String)
        Inicializar_Classe(AppPath)
        '-
        m_sConnect = sConnect

    End Sub

    Private Sub Inicializar_Classe(ByVal AppPath As String)

        ' The printer controller receives the same AppPath that becomes Path, so model settings
        ' and templates come from one folder.
        mvarImpressora = New clsCtrImp(AppPath)
        m_Message = ""
        m_Ok = False
        mvarMesa = ""
        mvarMesaGrupo = ""
        mvarMesaNome = ""
        mvarModelo = ""
        mvarPath = AppPath
        mvarTipo = 0

    End Sub
#Region "PROPRIEDADES"
    '------------------------------------------------------------------------------
    'PROPRIEDADES - PRIDALOR - App
    Public Property AppInfo() As PridaLor.ComandosPDA.clsDadosApp
        Get
            AppInfo = m_AppInfo
        End Get
        Set(ByVal Value As PridaLor.ComandosPDA.clsDadosApp)
            m_AppInfo = Value
        End Set
    End Property
    Public Property AppUso() As PridaLor.ComandosPDA.clsComandoPDA
        Get
            AppUso = m_AppUso
        End Get
        Set(ByVal Value As PridaLor.ComandosPDA.clsComandoPDA)
            m_AppUso = Value
        End Set
    End Property
    '------------------------------------------------------------------------------

    '------------------------------------------------------------------------------
    'PROPRIEDADES - Estado da Operação
    Public Property Ok() As Boolean
        Get
            Ok = m_Ok
        End Get
        Set(ByVal value As Boolean)
            m_Ok = value
        End Set
    End Property
    Public Property Message() As String
        Get
            Message = m_Message
        End Get
        Set(ByVal Value As String)
            m_Message = Value
        End Set
    End Property
    Public Property Path() As String
        Get
            Path = mvarPath
        End Get
        Set(ByVal value As String)
            mvarPath = value
        End Set
    End Property
    ''' <summary>
    ''' Only 0 and 1 select the conditional template lines; any other value prints just the Status 0
    ''' lines.
    ''' </summary>
    Public Property Tipo() As Integer
        Get
            Tipo = mvarTipo
        End Get
        Set(ByVal Value As Integer)
            mvarTipo = Value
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
    Public Property MesaNome() As String
        Get
            MesaNome = mvarMesaNome
        End Get
        Set(ByVal Value As String)
            mvarMesaNome = Value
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
    Public Property Modelo() As String
        Get
            Modelo = mvarModelo
        End Get
        Set(ByVal Value As String)
            mvarModelo = Value
        End Set
    End Property

    Public Property Impressora() As clsCtrImp
        Get
            Impressora = mvarImpressora
        End Get
        Set(ByVal Value As clsCtrImp)
            mvarImpressora = Value
        End Set
    End Property
#End Region

    '------------------------------------------------------------------------------
    Public Function ImprimePedido( _
        ByVal ModeloImp As String, _
        ByVal TipoPedido As Short, _
        ByVal CodProduto As String, _
        ByVal DescLinha As String, _
        ByVal ObsLinha As String, _
        ByVal ItemMesa As PridaLor.ComandosPDA.ListaMesas, _
        ByVal Quantidade As Decimal, _
        ByVal IDLinha As Integer) As Boolean

        ' Any runtime error jumps to TrataErro, which leaves the result False and copies
        ' Err.Description into m_Message. The flow is: load the model, read its template, open the
        ' spool file, then read the Produto rows for CodProduto. Each row gets a header, item
        ' lines and footer, and the file is copied to the printer once at the end.
        On Error GoTo TrataErro

        Dim cmd As New SqlClient.SqlCommand
        Dim SQL As String
        Dim rs As SqlClient.SqlDataReader
        Dim linPrint As String
        Dim wsObj As System.IO.StreamReader
        Dim Linha As String
        Dim Ind As String
        Dim i As Integer
        Dim lin As LinhaPedido

        'Cria ligação
        Dim db As New SqlClient.SqlConnection(m_sConnect)
        ' The connection opens before the model check and is closed at the end even when
        ' LoadImpressora fails; in that case the result is False and m_Message is unchanged.
        db.Open()

        'Parametros de Inicializacao
        Modelo = Trim(ModeloImp)
        Tipo = TipoPedido
        Mesa = ItemMesa.Codigo
        MesaGrupo = ItemMesa.Grupo
        MesaNome = ItemMesa.Descricao

        'Carregar o Modelo
        If Impressora.LoadImpressora(Modelo) Then

            nLinCab = 0
            nLinFim = 0
            nLinLin = 0

            ' Discards the previous model's lines; the counts reset above make the loops ignore
            ' anything left over.
            ReDim arCab(1)
            ReDim arLin(1)
            ReDim arFim(1)
            'Guardar todas as linhas do ficheiro de configuração
            linPrint = Path & "\" & Modelo & ".pcf"
            ' Encoding.Default is the system ANSI code page, the same one used for the spool
            ' writer, so template text is written back in that code page.
            wsObj = New System.IO.StreamReader(linPrint, System.Text.Encoding.Default)
            Do
                Linha = wsObj.ReadLine
                If Not Linha Is Nothing Then
                    ' The prefix is uppercased, so "#l1:" is accepted. For "#L1:Qt «V01:D:8»", Ind
                    ' is "#L1:", Status is Val("1") = 1, and Linha becomes "Qt «V01:D:8»". A line
                    ' with any other prefix is skipped.
                    Ind = UCase(Microsoft.VisualBasic.Mid(Linha, 1, 4))
                    Select Case Ind
                        Case "#C0:", "#C1:", "#C2:"
                            nLinCab = nLinCab + 1
                            ReDim Preserve arCab(nLinCab)
                            With arCab(nLinCab)
                                .Linha = Microsoft.VisualBasic.Mid(Linha, 5)
                                .Status = Val(Microsoft.VisualBasic.Mid(Ind, 3, 1))
                            End With
                        Case "#L0:", "#L1:", "#L2:"
                            nLinLin = nLinLin + 1
                            ReDim Preserve arLin(nLinLin)
                            With arLin(nLinLin)
                                .Linha = Microsoft.VisualBasic.Mid(Linha, 5)
                                .Status = Val(Microsoft.VisualBasic.Mid(Ind, 3, 1))
                            End With
                        Case "#R0:", "#R1:", "#R2:"
                            nLinFim = nLinFim + 1
                            ReDim Preserve arFim(nLinFim)
                            With arFim(nLinFim)
                                .Linha = Microsoft.VisualBasic.Mid(Linha, 5)
                                .Status = Val(Microsoft.VisualBasic.Mid(Ind, 3, 1))
                            End With
                    End Select
                End If
            Loop Until Linha Is Nothing
            wsObj.Close()

            'Ficheiro para ser utilizado no spool de impressão
            linPrint = Path & "\" & Impressora.TmpPrint
            ' Append is False, so each call overwrites the spool file left by a previous print.
            m_LinhaPrint = New System.IO.StreamWriter(linPrint, False, System.Text.Encoding.Default)

            'Preparar SQL - Produto do Pedido
            SQL = "SELECT * FROM Produto  " & _
                  " WHERE RefProduto = @RefProduto"

            'Ler Registo
            With cmd
                .CommandType = CommandType.Text
                .CommandText = SQL
                .Connection = db
                ' Prefixing "" turns a Nothing CodProduto into an empty string, so the parameter
                ' value is never Nothing.
                .Parameters.Add(New SqlClient.SqlParameter("@RefProduto", "" & CodProduto))
            End With
            rs = cmd.ExecuteReader()
            'Processar Linhas LINHAS
            While rs.Read
                lin.RefProduto = rs.GetValue(rs.GetOrdinal("RefProduto"))
                lin.DescProduto = "" & rs.GetValue(rs.GetOrdinal("DescProduto"))
                lin.UnidProduto = "" & rs.GetValue(rs.GetOrdinal("UnidProduto"))
                ' Only reference, description and unit come from Produto; quantity, line
                ' description and notes come from the caller.
                lin.Qt = Quantidade
                lin.DescLinha = DescLinha
                lin.ObsLinha = ObsLinha

                'Cabeçalho
                ImprimeCabPedido(lin)

                'Linhas do documento
                For i = 1 To nLinLin
                    ' Same Status and Tipo filter as the header and footer loops.
                    With arLin(i)
                        Select Case .Status
                            Case 0
                                m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, lin))
                            Case 1
                                If Tipo = 0 Then
                                    m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, lin))
                                End If
                            Case 2
                                If Tipo = 1 Then
                                    m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, lin))
                                End If
                        End Select
                    End With
                Next

                'Rodapé
                ImprimeRodapePedido(lin)

                'Marcar a linha como enviada 
                If IDLinha > 0 Then
                    ' Only a line still at StatusLinPM 1 is reset, and IDLinha of 0 or less skips
                    ' marking. The update runs inside the read loop, before the spool file is
                    ' copied at the end.
                    SQL = "UPDATE MesaPedidoLinha SET StatusLinPM = 0 " & _
                          " WHERE StatusLinPM = 1 AND IdLinPM = " & IDLinha
                    ' cmd's connection still holds the open reader rs, so the update goes on a
                    ' connection of its own.
                    With New SqlClient.SqlCommand(SQL, New SqlClient.SqlConnection(m_sConnect))
                        .Connection.Open()
                        .CommandText = SQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                        .Connection.Close()
                    End With
                End If

            End While


            'Imprimir Conteúdo
            m_LinhaPrint.Close()
            With Impressora
                ' Copying the spool file onto the Printer path delivers it. Overwrite True lets
                ' the copy replace an existing file at that destination.
                System.IO.File.Copy(Path & "\" & .TmpPrint, .Printer, True)
                ' CancelMsg set on the printer controller suppresses the confirmation box.
                If Not .CancelMsg Then
                    MsgBox("MENSAGEM ENVIDADA COM SUCESSO", MsgBoxStyle.OkOnly)
                End If
            End With
            ' Also reached when no Produto row matched; the empty spool file is still copied and
            ' the result is True.
            ImprimePedido = True

        End If
        db.Close()
        m_Ok = ImprimePedido

        ' Keeps the success path from running into the error handler.
        Exit Function

TrataErro:
        ' linPrint holds whichever path was assigned last (template or spool), or is empty if the
        ' error came before the first assignment.
        MsgBox("FALHA AO IMPRIMIR PEDIDO" & Chr(13) & "DESTINO: " & linPrint)
        If Not m_LinhaPrint Is Nothing Then m_LinhaPrint.Close()
        If Not db Is Nothing Then db.Close()
        m_Ok = False
        m_Message = Err.Description
    End Function

    'Imprimir Cabeçalho
    Private Function ImprimeCabPedido(ByVal RS As LinhaPedido) As Boolean

        Dim i As Integer

        'linhas iniciais em branco
        For i = 1 To Val(Impressora.Topo)
            ' Topo gives the number of blank lines before the header; Val turns a non-numeric
            ' value into 0, so no blank lines are written.
            m_LinhaPrint.WriteLine()
        Next

        ' The Boolean result is never assigned, so the function returns False; callers ignore it.
        For i = 1 To nLinCab
            With arCab(i)
                Select Case .Status
                    Case 0
                        m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, RS))
                    Case 1
                        If Tipo = 0 Then
                            m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, RS))
                        End If
                    Case 2
                        If Tipo = 1 Then
                            m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, RS))
                        End If
                End Select
            End With
        Next

    End Function

    'Imprimir Cabeçalho FIM
    Private Function ImprimeRodapePedido(ByVal RS As LinhaPedido) As Boolean

        ' The footer is filled from the line passed in. ImprimePedidoGlobal passes the last line
        ' printed for the location, so L fields in a footer show that line.
        Dim i As Short

        For i = 1 To nLinFim
            With arFim(i)
                Select Case .Status
                    Case 0
                        m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, RS))
                    Case 1
                        If Tipo = 0 Then
                            m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, RS))
                        End If
                    Case 2
                        If Tipo = 1 Then
                            m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, RS))
                        End If
                End Select
            End With
        Next

    End Function

    ''' <summary>
    ''' Tells CarregarValorCampo which ItemCampo member holds the value and which ToString to use.
    ''' </summary>
    Private Enum TiposCampos
        Inteiro = 0
        Palavra = 1
        Data = 2
        Valor = 3
    End Enum
    ''' <summary>
    ''' Only the member matching Tipo is set. An unrecognised code leaves Tipo at Inteiro and
    ''' Inteiro at 0, so such a field prints "0".
    ''' </summary>
    Private Structure ItemCampo
        Public Inteiro As Integer
        Public Palavra As String
        Public Data As Date
        Public Valor As Decimal
        Public Tipo As TiposCampos
    End Structure
    ''' <summary>
    ''' One order line's values, passed by value to the header, line and footer fillers.
    ''' </summary>
    Private Structure LinhaPedido
        Public RefProduto As String
        Public DescProduto As String
        Public UnidProduto As String
        Public DescLinha As String
        Public ObsLinha As String
        Public Qt As Decimal
    End Structure
    '

    Private Function PreencherLinhaDocumento(ByRef slinha As String, ByVal RS As LinhaPedido) As String

        Dim Separador1 As Short
        Dim Separador2 As Short
        Dim SeparadorUlt As Short
        Dim stextoantes As String
        Dim sCampo As String

        ' Separador1 is the search position and SeparadorUlt the start of text not yet copied. For
        ' "Qt «V01:E:5» un", « is at 4 and » at 12. "Qt " is appended, then the value of
        ' "V01:E:5", and the search resumes at 13. No further « gives 0, which ends the loop, and
        ' the tail " un" is added after it.
        Separador1 = 1
        SeparadorUlt = 1

        ' A » in the last position sets Separador1 to Len + 1, which ends the loop, and Mid past
        ' the end adds nothing.
        Do While Not (Separador1 <= 0 Or Separador1 > Len(slinha))
            stextoantes = ""
            Separador1 = InStr(Separador1, slinha, "«", CompareMethod.Binary)
            If Separador1 > 0 Then
                stextoantes = Mid(slinha, SeparadorUlt, Separador1 - SeparadorUlt)
                Separador2 = InStr(Separador1 + 1, slinha, "»", CompareMethod.Binary)
                ' Text before an unmatched « is still appended in this pass.
                If Separador2 = 0 Then
                    ' the rest, from the «, is appended after the loop
                    SeparadorUlt = Separador1
                    Separador1 = 0
                Else
                    sCampo = Mid(slinha, Separador1 + 1, Separador2 - Separador1 - 1)
                    stextoantes = stextoantes & CarregarValorCampo(sCampo, RS)
                    Separador1 = Separador2 + 1
                    SeparadorUlt = Separador1
                End If
            End If
            ' The function result starts as Nothing, which concatenates as an empty string, so a
            ' line without fields comes back unchanged through the final Mid.
            PreencherLinhaDocumento = PreencherLinhaDocumento & stextoantes
            stextoantes = ""
        Loop
        PreencherLinhaDocumento = PreencherLinhaDocumento & Mid(slinha, SeparadorUlt)

    End Function
    ''' <summary>
    ''' A field is either [text], whose inner text goes to Impressora.SequenciaEscape, or
    ''' code:justify:width:format. The code is read only before the first colon, so a field without
    ''' a colon leaves Tipo empty and prints "0". For "V01:D:8:0.00" with quantity 2.5, the value
    ''' becomes "2.50" and goes to RightPad with width 8.
    ''' </summary>
    Private Function CarregarValorCampo(ByVal sCampo As String, ByVal RS As LinhaPedido) As String

        'Tipo - Reservado
        Dim Tipo As String
        'Formatação
        Dim Lenght As Short
        Dim Just As String
        Dim Formato As String
        Dim Sep1 As Short
        Dim Sep2 As Short
        Dim Item As ItemCampo 'Item

        CarregarValorCampo = ""

        ' Mid(sCampo, 2, Len - 2) drops the first and last characters, so "[X]" passes "X".
        If Mid(sCampo, 1, 1) = "[" Then

            'Sequencia de escape
            CarregarValorCampo = Impressora.SequenciaEscape(Mid(sCampo, 2, Len(sCampo) - 2))

        Else

            'Carregar Campo
            Tipo = ""
            Lenght = 40
            Just = ""
            Formato = ""

            Sep1 = InStr(1, sCampo, ":", CompareMethod.Binary)
            If Sep1 > 0 Then
                Tipo = Mid(sCampo, 1, Sep1 - 1)     'tipo
                ' Only one character after the first colon is taken as the justification.
                Just = Mid(sCampo, Sep1 + 1, 1)     'Justificação
                Sep1 = Sep1 + 1
                Sep1 = InStr(Sep1, sCampo, ":", CompareMethod.Binary)
                If Sep1 > 0 Then
                    Sep1 = Sep1 + 1
                    Sep2 = InStr(Sep1, sCampo, ":", CompareMethod.Binary)
                    If Sep2 > 0 Then
                        ' A non-numeric width gives Val 0, which is replaced by 40 further down.
                        Lenght = Val(Mid(sCampo, Sep1, Sep2 - Sep1))
                        ' Everything after the third colon is the format, so the format may itself
                        ' contain colons.
                        Formato = Mid(sCampo, Sep2 + 1)
                    Else
                        Lenght = Val(Mid(sCampo, Sep1))
                    End If
                End If
            End If

            'Obeter Valor 
            Item = Me.ValorCampo(Tipo, RS)
            ' Formats apply only to numeric and date values; text fields ignore Formato.
            If Len(Formato) > 0 Then
                Select Case Item.Tipo
                    Case TiposCampos.Valor
                        CarregarValorCampo = Item.Valor.ToString(Formato)
                    Case TiposCampos.Inteiro
                        CarregarValorCampo = Item.Inteiro.ToString(Formato)
                    Case TiposCampos.Data
                        CarregarValorCampo = Item.Data.ToString(Formato)
                    Case Else
                        CarregarValorCampo = Item.Palavra
                End Select
            Else
                Select Case Item.Tipo
                    Case TiposCampos.Valor
                        CarregarValorCampo = Item.Valor.ToString()
                    Case TiposCampos.Inteiro
                        CarregarValorCampo = Item.Inteiro.ToString()
                    Case TiposCampos.Data
                        ' Without a format a date prints with its time part; D01 uses Today, whose
                        ' time is midnight.
                        CarregarValorCampo = Item.Data.ToString()
                    Case Else
                        CarregarValorCampo = Item.Palavra
                End Select
            End If

            'Justificar 
            If Lenght <= 0 Then Lenght = 40
            ' "D" selects RightPad, "C" selects CenterPad, and anything else, including no
            ' justification, selects LeftPad.
            Select Case UCase(Just)
                Case "D"
                    CarregarValorCampo = Cyraren.RotinasBase.GlobaisGerais.RightPad(CarregarValorCampo, Lenght)
                Case "C"
                    CarregarValorCampo = Cyraren.RotinasBase.GlobaisGerais.CenterPad(CarregarValorCampo, Lenght)
                Case Else
                    CarregarValorCampo = Cyraren.RotinasBase.GlobaisGerais.LeftPad(CarregarValorCampo, Lenght)
            End Select
        End If


    End Function
    'Linha do documento 
    Private Function ValorCampo( _
        ByVal Cod As String, _
        ByVal RS As LinhaPedido) As ItemCampo

        Dim Tipo As String
        Dim Campo As Short
        Dim Item As ItemCampo

        ' The first character picks the source and the next two the item, through Val. "L05" and
        ' "L5" both give 5, and in "L012" only "01" is read, giving 1. The letter is uppercased
        ' below, so lowercase codes work.
        Tipo = Mid(Cod, 1, 1)
        Campo = Val(Mid(Cod, 2, 2))

        'Tipo =  CodTipo - Codigo do Registo (campo da tabela deste registo)
        '       E - Empresa
        '       C - Mesa
        '       T - Tipo de Pré-Conta
        '       L - Linha do documento
        '       V - Valores 
        '       D - Data actual
        '       H - Hora actual

        Select Case UCase(Tipo)
            ' Reads from AppUso, which must be set or the property access raises an error that
            ' reaches the caller's error handler.
            Case "E" 'Empresa
                Item.Tipo = TiposCampos.Palavra
                Select Case Campo
                    Case 1
                        Item.Palavra = Me.AppUso.AppEmpresa
                    Case 2
                        Item.Palavra = Me.AppUso.AppEmpObs
                    Case 3
                        Item.Palavra = Me.AppUso.AppEmpMorada
                    Case 4
                        Item.Palavra = Me.AppUso.AppEmpLocal
                    Case 5
                        Item.Palavra = Me.AppUso.AppEmpCPostal
                    Case 6
                        Item.Palavra = Me.AppUso.AppEmpTelefone
                    Case 7
                        Item.Palavra = Me.AppUso.AppEmpCapitalSocial
                    Case 8
                        Item.Palavra = Me.AppUso.AppEmpConservatoria
                    Case 9
                        Item.Palavra = Me.AppUso.AppEmpNCtr
                End Select

            ' C02 and C05 come from AppUso; the others come from the table fields set at the start
            ' of each print.
            Case "C" 'Mesa 
                Item.Tipo = TiposCampos.Palavra
                Select Case Campo
                    Case 1
                        Item.Palavra = Me.Mesa
                    Case 2
                        Item.Palavra = Me.AppUso.UserCodigo
                    Case 3
                        Item.Palavra = Me.MesaNome
                    Case 4
                        Item.Palavra = Me.MesaGrupo
                    Case 5
                        Item.Palavra = Me.AppUso.UserNome
                End Select

            ' Returned as an integer, so a numeric format such as "00" applies.
            Case "T" 'Tipo de Pré-Conta  
                Item.Tipo = TiposCampos.Inteiro
                Select Case Campo
                    Case 1
                        Item.Inteiro = Me.Tipo
                End Select

            Case "L" 'Linha do Documento 
                Item.Tipo = TiposCampos.Palavra
                Select Case Campo
                    Case 1
                        Item.Palavra = RS.RefProduto
                    Case 2
                        Item.Palavra = RS.DescLinha
                    Case 3
                        Item.Palavra = RS.UnidProduto
                    Case 4
                        Item.Palavra = RS.ObsLinha
                    Case 5
                        Item.Palavra = RS.DescProduto
                End Select

            ' V01 is the quantity as a Decimal, so a decimal format such as "0.00" applies.
            Case "V" 'Quantidade
                Item.Tipo = TiposCampos.Valor
                Select Case Campo
                    Case 1
                        Item.Valor = RS.Qt
                End Select


            Case "D" 'Data do dia
                Item.Tipo = TiposCampos.Data
                Select Case Campo
                    Case 1
                        Item.Data = Today
                End Select

            Case "H" 'Hora do dia
                Item.Tipo = TiposCampos.Palavra
                Select Case Campo
                    Case 1
                        ' TimeString is "HH:mm:ss" in 24-hour form; the first 5 characters give
                        ' "HH:mm".
                        Item.Palavra = Mid(TimeString, 1, 5)
                End Select
        End Select

        ' A known letter with an unknown number keeps that letter's type but returns the default
        ' value, for example Palavra Nothing.
        Return Item

    End Function
    '------------------------------------------------------------------------------

    '------------------------------------------------------------------------------
    Public Function EnviarMsgPedidoGlobal( _
        ByVal ItemMesa As PridaLor.ComandosPDA.ListaMesas, _
        ByVal CodigoServer As String) As Boolean

        ' Inserts one MsgCmdTSS row with TipoMsg 3, StatusMsg 0, PdaMsg = AppInfo.ID, and the
        ' table and user codes. ServerMsg is filled only when CodigoServer is not blank.
        ' CodigoServer must not be Nothing, because Trim is called on it, and only SqlException is
        ' caught.
        Dim cmd As New SqlClient.SqlCommand
        Dim Sql As String
        'Cria ligação 
        Dim db As New SqlClient.SqlConnection(m_sConnect)

        'Para a Transacção
        Try
            db.Open()
        Catch sqlEx As SqlClient.SqlException
            ' m_Message explains the False result; m_Ok is not changed by this method.
            m_Message = "Falha na Abertura da Ligação."
            Return False
        End Try
        Try
            With cmd
                .Connection = db
                '------------------------------------------------------------------------------
                'MsgCmdTSS
                '------------------------------------------------------------------------------
                If CodigoServer.Trim.Length > 0 Then
                    Sql = "INSERT INTO MsgCmdTSS ( " & _
                          "MesaMsg, UserMsg, TipoMsg, PdaMsg, StatusMsg, ServerMsg " & _
                          " ) " & _
                          " VALUES ( @MesaMsg"
                    Sql = Sql & ", @UserMsg"
                    Sql = Sql & ", 3 "
                    ' AppInfo.ID is placed directly in the SQL text, so AppInfo must be assigned
                    ' beforehand.
                    Sql = Sql & ", " & Me.AppInfo.ID
                    Sql = Sql & ", 0"
                    Sql = Sql & ", @ServerMsg"
                    Sql = Sql & ") "
                    ' Added only in this branch, so the parameter exists exactly when the text
                    ' uses @ServerMsg.
                    .Parameters.Add(New SqlClient.SqlParameter("@ServerMsg", "" & CodigoServer))
                Else
                    Sql = "INSERT INTO MsgCmdTSS ( " & _
                          "MesaMsg, UserMsg, TipoMsg, PdaMsg, StatusMsg " & _
                          " ) " & _
                          " VALUES ( @MesaMsg"
                    Sql = Sql & ", @UserMsg"
                    Sql = Sql & ", 3 "
                    Sql = Sql & ", " & Me.AppInfo.ID
                    Sql = Sql & ", 0"
                    Sql = Sql & ") "
                End If
                .Parameters.Add(New SqlClient.SqlParameter("@MesaMsg", "" & ItemMesa.Codigo))
                .Parameters.Add(New SqlClient.SqlParameter("@UserMsg", "" & AppUso.UserCodigo))

                .CommandText = Sql
                .CommandType = CommandType.Text
                .ExecuteNonQuery()
            End With

            db.Close()
            EnviarMsgPedidoGlobal = True

        Catch sqlEx As SqlClient.SqlException
            db.Close()
            m_Message = "Falha ao registar pedido:" & sqlEx.Message
            EnviarMsgPedidoGlobal = False
        End Try

    End Function
    '------------------------------------------------------------------------------

    '------------------------------------------------------------------------------
    Public Function ImprimePedidoGlobal(ByVal ItemMesa As PridaLor.ComandosPDA.ListaMesas) As Boolean

        ' Errors, and a model that fails to load, jump to TrataErro, which shows a message and
        ' returns False without setting m_Ok or m_Message. Pending lines for the table are read
        ' grouped by print location. Each location gets its own model, spool file, header and
        ' footer and is copied to its printer, and only then are all lines marked sent.
        On Error GoTo TrataErro

        Dim cmd As New SqlClient.SqlCommand
        Dim SQL As String
        Dim CodMsgPedido As Integer
        Dim lin As LinhaPedido
        Dim Local As Integer
        Dim i As Short
        Dim rs As SqlClient.SqlDataReader
        Dim LocalAux As Integer
        Dim linAux As LinhaPedido
        Dim LstLinhas As String
        Dim linPrint As String

        'Cria ligação 
        Dim db As New SqlClient.SqlConnection(m_sConnect)
        db.Open()

        'Parametros de Inicializacao
        Tipo = 0
        Mesa = ItemMesa.Codigo
        MesaGrupo = ItemMesa.Grupo
        MesaNome = ItemMesa.Descricao


        'Executar o Pedido
        SQL = " SELECT IdLinPM, L1ImpLinPM as LocalImp, QtArtLinPM as Quantidade, " & _
              " P.Refproduto, P.DescProduto, P.UnidProduto, M.DescLinPM, M.ObsLinPM " & _
              " FROM MesaPedidoLinha AS M " & _
              " INNER JOIN Produto AS P ON M.RefArtLinPM = P.RefProduto " & _
              " WHERE CodMesa = @CodMesa AND StatusLinPM = 1 AND L1ImpLinPM > 0 "
        ' A line with both L1 and L2 locations appears once per location. When L1 and L2 are
        ' equal, the two rows are identical and UNION keeps just one.
        SQL = SQL & " UNION "
        SQL = SQL & " SELECT IdLinPM, L2ImpLinPM as LocalImp, QtArtLinPM as Quantidade, " & _
              " P.Refproduto, P.DescProduto, P.UnidProduto, M.DescLinPM, M.ObsLinPM " & _
              " FROM MesaPedidoLinha AS M " & _
              " INNER JOIN Produto AS P ON M.RefArtLinPM = P.RefProduto " & _
              " WHERE CodMesa = @CodMesa AND StatusLinPM = 1 AND L2ImpLinPM > 0 "
        ' Sorting by location keeps each location's lines together, which the change test in the
        ' loop relies on to open exactly one slip per location.
        SQL = SQL & " ORDER BY LocalImp "

        'Ler Registos
        With cmd
            .CommandType = CommandType.Text
            .CommandText = SQL
            .Connection = db
            .Parameters.Add(New SqlClient.SqlParameter("@CodMesa", "" & Me.Mesa))
        End With
        rs = cmd.ExecuteReader()
        ' Locations are always greater than 0 in the query, so -1 means no slip is open yet.
        LocalAux = -1
        LstLinhas = "" 'Lista de Linhas do pedido enviadas que é necessário alterar posteriomernete - marcar linhas de pedido como enviadas
        While rs.Read

            ' Rows whose id is 0 or less are skipped completely: they are not printed or marked.
            CodMsgPedido = Val("" & rs.GetValue(rs.GetOrdinal("IdLinPM")))
            If CodMsgPedido > 0 Then

                lin.RefProduto = "" & rs.GetValue(rs.GetOrdinal("RefProduto"))
                lin.DescProduto = "" & rs.GetValue(rs.GetOrdinal("DescProduto"))
                lin.UnidProduto = "" & rs.GetValue(rs.GetOrdinal("UnidProduto"))
                ' The column value is concatenated to a string and converted implicitly to Decimal
                ' using the current culture; Local below is converted to Integer the same way.
                lin.Qt = "" & rs.GetValue(rs.GetOrdinal("Quantidade"))
                lin.DescLinha = "" & rs.GetValue(rs.GetOrdinal("DescLinPM"))
                lin.ObsLinha = "" & rs.GetValue(rs.GetOrdinal("ObsLinPM"))

                Local = "" & rs.GetValue(rs.GetOrdinal("LocalImp"))
                ' When the location changes, the previous slip is finished with the footer for its
                ' last line (linAux) and copied out. The next location's model is then loaded, a
                ' fresh spool file is opened, and the header is filled from the group's first
                ' line.
                If Local <> LocalAux Then

                    'Novo Pedido - Local de impressão diferente 
                    If LocalAux <> -1 Then
                        'Imprimir Rodapé
                        ImprimeRodapePedido(linAux)

                        'Imprimir Conteúdo
                        m_LinhaPrint.Close()
                        With Impressora
                            System.IO.File.Copy(Path & "\" & .TmpPrint, .Printer, True)
                            If Not .CancelMsg Then
                                MsgBox("MENSAGEM ENVIADA COM SUCESSO PARA O LOCAL " & LocalAux, MsgBoxStyle.OkOnly)
                            End If
                        End With
                    End If

                    'Carregar Novo Modelo
                    Dim Modelo As String
                    ' This local Modelo hides the property of the same name; PrepararModelo sets
                    ' the property itself.
                    Modelo = Me.AppInfo.ModeloLocal(Local)
                    If Not Me.PrepararModelo(Modelo, Local) Then GoTo TrataErro

                    'Ficheiro para ser utilizado no spool de impressão
                    linPrint = Path & "\" & Impressora.TmpPrint
                    ' The same TmpPrint file is reused for every location; the previous slip was
                    ' already copied, so overwriting it is expected.
                    m_LinhaPrint = New System.IO.StreamWriter(linPrint, False, System.Text.Encoding.Default)

                    'Imprimir Cabeçalho
                    ImprimeCabPedido(lin)
                End If


                ' Remembered for the next row's comparison and as the data for this slip's footer.
                LocalAux = Local
                linAux = lin

                'Linhas do documento
                For i = 1 To nLinLin
                    With arLin(i)
                        Select Case .Status
                            Case 0
                                m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, lin))
                            Case 1
                                If Tipo = 0 Then
                                    m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, lin))
                                End If
                            Case 2
                                If Tipo = 1 Then
                                    m_LinhaPrint.WriteLine(Me.PreencherLinhaDocumento(.Linha, lin))
                                End If
                        End Select
                    End With
                Next
                ' For ids 12 and 15 this builds ", 12, 15". An id listed under two locations
                ' appears twice, which the IN list accepts.
                LstLinhas = LstLinhas & ", " & CodMsgPedido.ToString("0")
            End If

        End While
        ' The reader must be closed before cmd runs the UPDATE on the same connection.
        rs.Close()

        'Finalizar Pedido
        If LocalAux <> -1 Then
            'Imprimir Rodapé
            ImprimeRodapePedido(lin)

            'Imprimir Conteúdo
            m_LinhaPrint.Close()
            With Impressora
                System.IO.File.Copy(Path & "\" & .TmpPrint, .Printer, True)
                If Not .CancelMsg Then
                    ' Local still holds the last row's location, which is the location of this
                    ' final slip.
                    MsgBox("MENSAGEM ENVIDADA COM SUCESSO PARA O LOCAL " & Local, MsgBoxStyle.OkOnly)
                End If
            End With

        End If

        'Marcar Linhas do pedido como enviadas para o circuito de impressão
        If LstLinhas.Length > 0 Then
            ' The leading 0 absorbs the comma before the first id, so ", 12, 15" gives IN (0, 12,
            ' 15). Lines are marked only after every slip has been copied; an error jumps to
            ' TrataErro before this point, as does a location whose model does not load, no line is
            ' marked and the whole order is selected again next time.
            SQL = "UPDATE MesaPedidoLinha SET StatusLinPM = 0 " & _
                " WHERE StatusLinPM = 1 AND IdLinPM IN (0" & LstLinhas & ")"
            ' cmd still carries @CodMesa, which this UPDATE text does not use.
            With cmd
                .Connection = db
                .CommandText = SQL
                .CommandType = CommandType.Text
                .ExecuteNonQuery()
            End With
        End If

        db.Close()
        ' Also True when the table has no pending lines; in that case nothing is printed or
        ' updated.
        Return True

TrataErro:
        ' Unlike ImprimePedido, this handler does not record the error in m_Message or m_Ok.
        MsgBox("FALHA AO IMPRIMIR PEDIDO" & Chr(13) & "DESTINO: " & linPrint & Chr(13) & Err.Description)
        If Not m_LinhaPrint Is Nothing Then m_LinhaPrint.Close()
        If Not db Is Nothing Then db.Close()
        Return False

    End Function

    'Preparar modelo 
    Private Function PrepararModelo(ByVal sModelo As String, ByRef nLocal As Integer) As Boolean

        ' Loads the model into Impressora, sets Modelo, and rebuilds the three template arrays
        ' from its .pcf file. It returns False without a message when the model is not found, and
        ' shows a message and returns False when reading fails.
        On Error GoTo TrataErro

        Dim linPrint As String
        Dim wsObj As System.IO.StreamReader
        Dim Linha As String
        Dim Ind As String

        'Carregar o Modelo
        If Impressora.LoadImpressora(sModelo) Then

            Modelo = sModelo
            nLinCab = 0
            nLinFim = 0
            nLinLin = 0

            ' Clears the previous location's template before the new file is parsed, so lines
            ' never mix between models.
            ReDim arCab(0)
            ReDim arLin(0)
            ReDim arFim(0)

            'Guardar todas as linhas do ficheiro de configuração
            linPrint = Path & "\" & sModelo & ".pcf"
            ' Read with the same ANSI encoding the spool writer uses.
            wsObj = New System.IO.StreamReader(linPrint, System.Text.Encoding.Default)
            Do
                Linha = wsObj.ReadLine
                If Not Linha Is Nothing Then
                    Ind = UCase(Microsoft.VisualBasic.Mid(Linha, 1, 4))
                    Select Case Ind
                        Case "#C0:", "#C1:", "#C2:"
                            nLinCab = nLinCab + 1
                            ReDim Preserve arCab(nLinCab)
                            With arCab(nLinCab)
                                .Linha = Microsoft.VisualBasic.Mid(Linha, 5)
                                .Status = Val(Microsoft.VisualBasic.Mid(Ind, 3, 1))
                            End With
                        Case "#L0:", "#L1:", "#L2:"
                            nLinLin = nLinLin + 1
                            ReDim Preserve arLin(nLinLin)
                            With arLin(nLinLin)
                                .Linha = Microsoft.VisualBasic.Mid(Linha, 5)
                                .Status = Val(Microsoft.VisualBasic.Mid(Ind, 3, 1))
                            End With
                        Case "#R0:", "#R1:", "#R2:"
                            nLinFim = nLinFim + 1
                            ReDim Preserve arFim(nLinFim)
                            With arFim(nLinFim)
                                .Linha = Microsoft.VisualBasic.Mid(Linha, 5)
                                .Status = Val(Microsoft.VisualBasic.Mid(Ind, 3, 1))
                            End With
                    End Select
                End If
            Loop Until Linha Is Nothing
            wsObj.Close()

        Else
            Return False
        End If

        Return True

TrataErro:
        ' wsObj stays Nothing when the StreamReader could not be created, for example when the
        ' template file is missing.
        If Not wsObj Is Nothing Then wsObj.Close()
        MsgBox("ERRO A CARREGAR FICHEIRO DE CONFIGURAÇÕES")
        Return False

    End Function
    '------------------------------------------------------------------------------
End Class
