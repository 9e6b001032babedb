' Loads a printer's control-character settings from a per-model text file of KEY=value lines and
' hands them back by key name. The constructor sets built-in defaults and records the folder that
' holds the model files. LoadImpressora reads "<folder>\<model>.txt", turns code lists into raw
' character strings through SequenciaCaracteres, and stores each value through the matching
' property. SequenciaEscape is the read side, mapping the same key names back to the stored
' strings. Ok and Message are shared status written by both LoadImpressora and
' SequenciaCaracteres, so after a load they describe that load.
Imports System.IO

Class clsCtrImp

    ''' <summary>
    ''' Each field backs the property of the same name. Most hold raw character strings meant to be
    ''' sent as-is, while mvarOK and mvarMessage carry the status of the last load.
    ''' </summary>
    Private mvarReset As String
    Private mvarNormal As String
    Private mvarCondensado As String
    Private mvarFimCondensado As String
    Private mvarSaltoPagina As String
    Private mvarTopo As String
    Private mvarFinal As String
    ''' <summary>
    ''' Filled from the PRINTER key as plain text, not decoded; defaults to "printer.txt".
    ''' </summary>
    Private mvarPrinter As String
    Private mvarLinhaJunta As String
    Private mvarLinhaNormal As String
    ''' <summary>
    ''' Holds a run of spaces, not a number: the ESQ key is converted to that many spaces.
    ''' </summary>
    Private mvarMargemEsq As String
    Private mvarLarge As String
    Private mvarLargeEnd As String
    Private mvarComando As String
    Private mvarContaLinhas As Boolean
    Private mvarCancelMsg As Boolean
    Private mvarSublinhado As String
    Private mvarSublinhadoEnd As String
    Private mvarEsp_01 As String
    Private mvarEsp_02 As String
    Private mvarEsp_03 As String
    Private mvarEsp_04 As String
    Private mvarEsp_05 As String
    Private mvarEsp_06 As String
    Private mvarGaveta As String
    ''' <summary>
    ''' Boolean storage behind a String-typed property, so values pass through VB's Boolean/String
    ''' conversion in both directions.
    ''' </summary>
    Private mvarResumo As Boolean
    Private mvarMessage As String
    Private mvarOK As Boolean
    Private mvarPath As String
    Private mvarTmpPrint As String

    ''' <summary>
    ''' AppPath is the folder where LoadImpressora looks for "&lt;model&gt;.txt".
    ''' </summary>
    Public Sub New(ByVal AppPath As String)

        ' Must run before the path is stored, because Initializar_Classe resets mvarPath to an
        ' empty string and would otherwise wipe the argument.
        Call Initializar_Classe()
        mvarPath = AppPath

    End Sub

    ''' <summary>
    ''' Gives every setting a starting value so SequenciaEscape returns something before any file is
    ''' loaded. Esp_06, Sublinhado and SublinhadoEnd are not set here, so they stay Nothing until a
    ''' file supplies them.
    ''' </summary>
    Private Sub Initializar_Classe()

        mvarReset = Chr(27) & "@" & Chr(18)
        mvarSaltoPagina = Chr(12)
        mvarCondensado = Chr(15)
        mvarFimCondensado = Chr(18)
        mvarNormal = Chr(18)
        ' The numeric 0 is stored in a String field, so Topo reads back as "0".
        mvarTopo = 0
        mvarPrinter = "printer.txt"
        mvarMargemEsq = Space(0)
        mvarLinhaJunta = ""
        mvarLinhaNormal = ""
        mvarLarge = ""
        mvarLargeEnd = ""
        mvarEsp_01 = ""
        mvarEsp_02 = ""
        mvarEsp_03 = ""
        mvarEsp_04 = ""
        mvarEsp_05 = ""
        mvarResumo = False
        mvarCancelMsg = False
        mvarComando = ""
        mvarContaLinhas = False
        mvarFinal = ""
        mvarGaveta = ""
        mvarMargemEsq = ""
        mvarMessage = ""
        mvarOK = False
        mvarPath = ""
        ' Default name used by TmpPrint when the file has no TMPIMP key.
        mvarTmpPrint = "TmpImp.txt"

    End Sub

    Public Property Ok() As Boolean
        Get
            Ok = mvarOK
        End Get
        Set(ByVal Value As Boolean)
            mvarOK = Value
        End Set
    End Property

    Public Property Message() As String
        Get
            Message = mvarMessage
        End Get
        Set(ByVal Value As String)
            mvarMessage = Value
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

    Public Property TmpPrint() As String
        Get
            TmpPrint = mvarTmpPrint
        End Get
        Set(ByVal Value As String)
            mvarTmpPrint = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts text that converts to Boolean, such as "True" or "False"; other text
    ''' raises InvalidCastException. The getter returns "True" or "False".
    ''' </summary>
    Public Property Resumo() As String
        Get
            Resumo = mvarResumo
        End Get
        Set(ByVal Value As String)
            mvarResumo = Value
        End Set
    End Property

    Public Property Gaveta() As String
        Get
            Gaveta = mvarGaveta
        End Get
        Set(ByVal Value As String)
            mvarGaveta = Value
        End Set
    End Property

    Public Property Esp_06() As String
        Get
            Esp_06 = mvarEsp_06
        End Get
        Set(ByVal Value As String)
            mvarEsp_06 = Value
        End Set
    End Property

    Public Property Esp_05() As String
        Get
            Esp_05 = mvarEsp_05
        End Get
        Set(ByVal Value As String)
            mvarEsp_05 = Value
        End Set
    End Property

    Public Property Esp_04() As String
        Get
            Esp_04 = mvarEsp_04
        End Get
        Set(ByVal Value As String)
            mvarEsp_04 = Value
        End Set
    End Property

    Public Property Esp_03() As String
        Get
            Esp_03 = mvarEsp_03
        End Get
        Set(ByVal Value As String)
            mvarEsp_03 = Value
        End Set
    End Property

    Public Property Esp_02() As String
        Get
            Esp_02 = mvarEsp_02
        End Get
        Set(ByVal Value As String)
            mvarEsp_02 = Value
        End Set
    End Property

    Public Property Esp_01() As String
        Get
            Esp_01 = mvarEsp_01
        End Get
        Set(ByVal Value As String)
            mvarEsp_01 = Value
        End Set
    End Property

    Public Property SublinhadoEnd() As String
        Get
            SublinhadoEnd = mvarSublinhadoEnd
        End Get
        Set(ByVal Value As String)
            mvarSublinhadoEnd = Value
        End Set
    End Property

    Public Property Sublinhado() As String
        Get
            Sublinhado = mvarSublinhado
        End Get
        Set(ByVal Value As String)
            mvarSublinhado = Value
        End Set
    End Property

    Public Property CancelMsg() As Boolean
        Get
            CancelMsg = mvarCancelMsg
        End Get
        Set(ByVal Value As Boolean)
            mvarCancelMsg = Value
        End Set
    End Property

    Public Property ContaLinhas() As Boolean
        Get
            ContaLinhas = mvarContaLinhas
        End Get
        Set(ByVal Value As Boolean)
            mvarContaLinhas = Value
        End Set
    End Property

    Public Property Final() As String
        Get
            Final = mvarFinal
        End Get
        Set(ByVal Value As String)
            mvarFinal = Value
        End Set
    End Property

    Public Property Comando() As String
        Get
            Comando = mvarComando
        End Get
        Set(ByVal Value As String)
            mvarComando = Value
        End Set
    End Property

    Public Property LargeEnd() As String
        Get
            LargeEnd = mvarLargeEnd
        End Get
        Set(ByVal Value As String)
            mvarLargeEnd = Value
        End Set
    End Property

    Public Property Large() As String
        Get
            Large = mvarLarge
        End Get
        Set(ByVal Value As String)
            mvarLarge = Value
        End Set
    End Property

    Public Property MargemEsq() As String
        Get
            MargemEsq = mvarMargemEsq
        End Get
        Set(ByVal Value As String)
            mvarMargemEsq = Value
        End Set
    End Property

    Public Property LinhaNormal() As String
        Get
            LinhaNormal = mvarLinhaNormal
        End Get
        Set(ByVal Value As String)
            mvarLinhaNormal = Value
        End Set
    End Property

    Public Property LinhaJunta() As String
        Get
            LinhaJunta = mvarLinhaJunta
        End Get
        Set(ByVal Value As String)
            mvarLinhaJunta = Value
        End Set
    End Property

    Public Property Printer() As String
        Get
            Printer = mvarPrinter
        End Get
        Set(ByVal Value As String)
            mvarPrinter = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds numeric text. LoadImpressora stores the Val result here, so "TOPO=3" ends up as "3".
    ''' </summary>
    Public Property Topo() As String
        Get
            Topo = mvarTopo
        End Get
        Set(ByVal Value As String)
            mvarTopo = Value
        End Set
    End Property

    Public Property SaltoPagina() As String
        Get
            SaltoPagina = mvarSaltoPagina
        End Get
        Set(ByVal Value As String)
            mvarSaltoPagina = Value
        End Set
    End Property

    Public Property FimCondensado() As String
        Get
            FimCondensado = mvarFimCondensado
        End Get
        Set(ByVal Value As String)
            mvarFimCondensado = Value
        End Set
    End Property

    Public Property Condensado() As String
        Get
            Condensado = mvarCondensado
        End Get
        Set(ByVal Value As String)
            mvarCondensado = Value
        End Set
    End Property

    Public Property Normal() As String
        Get
            Normal = mvarNormal
        End Get
        Set(ByVal Value As String)
            mvarNormal = Value
        End Set
    End Property

    Public Property Reset() As String
        Get
            Reset = mvarReset
        End Get
        Set(ByVal Value As String)
            mvarReset = Value
        End Set
    End Property

    ''' <summary>
    ''' Turns a list of three-digit decimal codes, one every four characters, into the characters
    ''' they name. For example, "065 066" yields Chr(65) &amp; Chr(66) = "AB". Any separator
    ''' character works, because only positions 1, 5, 9… are read.
    ''' </summary>
    Private Function SequenciaCaracteres(ByVal slinha As String) As String

        On Error GoTo L0

        Dim x As Int16
        Dim nValChr As Integer
        Dim sSequencia As String

        nValChr = 1
        sSequencia = ""

        ' The start bound is evaluated once, so reusing nValChr inside the loop does not move x. A
        ' trailing group shorter than three digits is still read, for example "7" in "065 7".
        For x = nValChr To Len(slinha) Step 4

            ' Val returns 0 for non-numeric text, so a group such as "abc" adds Chr(0) rather than
            ' failing.
            nValChr = Val("" & Mid(slinha, x, 3))
            If nValChr >= 0 Then
                sSequencia = sSequencia & Chr(nValChr)
            Else
                ' A negative code replaces everything built so far with that group's text. For
                ' example, "065 -1 " ends as "-1".
                sSequencia = Trim(Mid(slinha, x, 3))
            End If

        Next

        SequenciaCaracteres = sSequencia

        Exit Function
' Reached only when Chr or Val raises. The marker text "ERRO" is returned in place of a sequence,
' and Ok and Message are set for the caller of LoadImpressora.
L0:

        Message = "Linha de configuração da impressora INVÁLIDA."
        Ok = False
        SequenciaCaracteres = "ERRO"

    End Function

    ''' <summary>
    ''' Reads the configuration for model sModelo and applies each recognised key in file order,
    ''' overwriting defaults and earlier values. Returns False only when an exception escapes, such
    ''' as a missing file. A bad code list inside SequenciaCaracteres sets Ok to False but leaves
    ''' the return value True.
    ''' </summary>
    Public Function LoadImpressora(ByRef sModelo As String) As Boolean

        Dim fs As FileStream
        Dim nPos As Integer
        Dim bOk As Boolean
        Dim sCfgImp As String
        Dim sr As StreamReader
        Dim Param, sChave, sConteudo As String

        Try

            ' Status is reset first so Ok and Message reflect only this load.
            bOk = True
            Ok = True
            Message = ""

            ' For example, Path "C:\App" and model "EPSON" give "C:\App\EPSON.txt".
            sCfgImp = Me.Path & "\" & sModelo & ".txt"

            'Abre o arquivo
            fs = New FileStream(sCfgImp, FileMode.Open, FileAccess.Read, FileShare.Read)
            'Ler o arquivo...
            sr = New StreamReader(fs)

            ' Rewinds the freshly opened stream so reading starts at the first byte.
            sr.BaseStream.Seek(0, SeekOrigin.Begin)

            While (sr.Peek() > -1)

                Param = sr.ReadLine
                ' The added spaces are stripped again by Trim on both key and value, so they never
                ' reach a stored setting.
                Param = Param + Space(20)

                nPos = Param.IndexOf("=")

                ' Lines without "=", or starting with "=", are skipped. Only the first "=" splits,
                ' so later "=" signs stay in the value.
                If (nPos > 0) Then

                    sChave = Param.Substring(0, nPos).Trim()
                    sConteudo = Param.Substring(nPos + 1).Trim()
                    ' Keys match regardless of case. Unknown keys are silently ignored.
                    Select Case UCase(sChave)

                        Case "RESET"
                            Reset = SequenciaCaracteres(sConteudo)
                        Case "NORMAL"
                            Normal = SequenciaCaracteres(sConteudo)
                        Case "SUBLINHADO"
                            Sublinhado = SequenciaCaracteres(sConteudo)
                        Case "FIMSUBL"
                            SublinhadoEnd = SequenciaCaracteres(sConteudo)
                        Case "COND"
                            Condensado = SequenciaCaracteres(sConteudo)
                        Case "FIMCOND"
                            FimCondensado = SequenciaCaracteres(sConteudo)
                        Case "LARGO"
                            Large = SequenciaCaracteres(sConteudo)
                        Case "FIMLARGO"
                            LargeEnd = SequenciaCaracteres(sConteudo)
                        Case "SALTO"
                            SaltoPagina = SequenciaCaracteres(sConteudo)
                        Case "TOPO"
                            ' TOPO and FINAL are taken as numbers, not code lists; non-numeric
                            ' text becomes 0.
                            Topo = Val("" & sConteudo)
                        Case "FINAL"
                            Final = Val("" & sConteudo)
                        Case "ESPP"
                            LinhaJunta = SequenciaCaracteres(sConteudo)
                        Case "ESPN"
                            LinhaNormal = SequenciaCaracteres(sConteudo)
                        Case "PRINTER"
                            Printer = sConteudo
                        Case "ESQ"
                            ' For example, "ESQ=4" gives four spaces. A negative count makes Space
                            ' raise, which lands in the Catch and fails the load.
                            MargemEsq = Space(CInt(Val("" & sConteudo)))
                        Case "CMD"
                            Comando = sConteudo
                        Case "LINHAS"
                            ' These three flags are True only when the value equals 1 numerically.
                            ' "1.0" counts, while "yes" or "2" give False.
                            ContaLinhas = Val("" & sConteudo) = 1
                        Case "RESUMO"
                            Resumo = Val("" & sConteudo) = 1
                        Case "CANCELMSG"
                            CancelMsg = Val("" & sConteudo) = 1
                        Case "ESP1"
                            Esp_01 = SequenciaCaracteres(sConteudo)
                        Case "ESP2"
                            Esp_02 = SequenciaCaracteres(sConteudo)
                        Case "ESP3"
                            Esp_03 = SequenciaCaracteres(sConteudo)
                        Case "ESP4"
                            Esp_04 = SequenciaCaracteres(sConteudo)
                        Case "ESP5"
                            Esp_05 = SequenciaCaracteres(sConteudo)
                        Case "ESP6"
                            Esp_06 = SequenciaCaracteres(sConteudo)
                        Case "GAVETA"
                            Gaveta = SequenciaCaracteres(sConteudo)
                        Case "TMPIMP"
                            TmpPrint = sConteudo
                    End Select
                End If

            End While

            ' Closing the FileStream releases the file; the reader over it is not used afterwards.
            fs.Close()

        Catch ex As Exception

            ' fs is Nothing when opening the file itself failed. Settings applied before the
            ' exception stay in effect.
            If Not fs Is Nothing Then fs.Close()
            bOk = False
            Message = "LER CFG'S:" & ex.Message
            Ok = False

        End Try

        LoadImpressora = bOk

    End Function

    ''' <summary>
    ''' Returns the stored string for a key name, trimmed and case-insensitive, using the same names
    ''' as the configuration file. Only escape-sequence keys are served: ESPN, TOPO, FINAL, PRINTER,
    ''' ESQ, CMD and the flag keys fall to the empty-string branch even when loaded.
    ''' </summary>
    Public Function SequenciaEscape(ByRef sChave As String) As String

        Select Case UCase(Trim(sChave))

            Case "RESET"
                SequenciaEscape = Reset
            Case "NORMAL"
                SequenciaEscape = Normal
            Case "SUBLINHADO"
                SequenciaEscape = Sublinhado
            Case "FIMSUBL"
                SequenciaEscape = SublinhadoEnd
            Case "COND"
                SequenciaEscape = Condensado
            Case "FIMCOND"
                SequenciaEscape = FimCondensado
            Case "LARGO"
                SequenciaEscape = Large
            Case "FIMLARGO"
                SequenciaEscape = LargeEnd
            Case "SALTO"
                SequenciaEscape = SaltoPagina
            Case "ESPP"
                SequenciaEscape = LinhaJunta
            Case "ESP1"
                SequenciaEscape = Esp_01
            Case "ESP2"
                SequenciaEscape = Esp_02
            Case "ESP3"
                SequenciaEscape = Esp_03
            Case "ESP4"
                SequenciaEscape = Esp_04
            Case "ESP5"
                SequenciaEscape = Esp_05
            Case "ESP6"
                SequenciaEscape = Esp_06
            Case "GAVETA"
                SequenciaEscape = Gaveta
            ' An unknown key gives an empty string, so callers can concatenate the result without
            ' checking for it.
            Case Else
                SequenciaEscape = ""
        End Select

    End Function

End Class
