' Holds the database connection settings and layout options, loads them from a key=value text file
' under Path and writes them back. GetConnection parses the file and builds a SQL Server
' connection string from the server fields. If reading fails, it calls CriarFicheiro, which writes
' a fresh file from the current values plus fixed defaults. GravarFicheiro saves every setting the
' parser reads except CONN. CopiarCfg, CopiarVarias and CopiarLinhaCFG copy the master CFG.txt and
' per-station configuration files from CfgPath into a destination folder; TipoImportacao decides
' which of these files are copied.
Imports System
Imports System.IO
Imports PridaLor.Cyraren.RotinasBase


Namespace ComandosPDA
Public Class ClsGetConnection

    Private m_ConnString As String
    ''' <summary>
    ''' These are the defaults used when the file lacks a key. GetConnection does not reset these
    ''' fields, so a missing key keeps whatever value the object already had.
    ''' </summary>
    Private m_Servidor As String = "SERVER"
    Private m_BaseDados As String = "TOQUESS"
    Private m_Utilizador As String = "sa"
    Private m_Senha As String = ""
    Private m_Timeout As String = "15"
    Private m_Trusted As String = "No"
    ''' <summary>
    ''' Replaced by CODG from the file. GetConnection clears it first, and CriarFicheiro sets it to
    ''' 999-999999.
    ''' </summary>
    Private m_Codigo As String = "000-000000"
    Private m_ID As Integer = 0
    Private m_Path As String
    Private m_CfgPath As String = ""
    Private m_MsgErro As String = ""
    Private m_BtLinMesa As Integer = 0
    Private m_BtColMesa As Integer = 0
    Private m_BtLinProd As Integer = 0
    Private m_BtColProd As Integer = 0
    Private m_LetraSizeMesa As Integer = 8
    Private m_LetraSizeProd As Integer = 8
    Private m_BtConta As Boolean = True
    Private m_BtTicket As Boolean = False
    Private m_ImpGlobal As Boolean = False
    Private m_CodServer As String = ""
    ''' <summary>
    ''' Selects which per-station files CopiarLinhaCFG copies besides CFGPOSTO: 0 adds both CFGME
    ''' and CFGTX, 1 adds CFGTX, 2 adds CFGME, and any other value copies CFGPOSTO only.
    ''' </summary>
    Private m_TipoImportacao As Integer = 0
    Property TipoImportacao() As Integer
        Get
            Return m_TipoImportacao
        End Get
        Set(ByVal Value As Integer)
            m_TipoImportacao = Value
        End Set
    End Property
    Property CodServer() As String
        Get
            Return m_CodServer
        End Get
        Set(ByVal Value As String)
            m_CodServer = Value
        End Set
    End Property
    ''' <summary>
    ''' A stored 0 reads back as 8, and the getter also writes the 8 into the field, so
    ''' GravarFicheiro never saves LT_PROD=0.
    ''' </summary>
    Property LetraSizeProd() As Integer
        Get
            If m_LetraSizeProd = 0 Then m_LetraSizeProd = 8
            Return m_LetraSizeProd
        End Get
        Set(ByVal Value As Integer)
            Me.m_LetraSizeProd = Value
        End Set
    End Property
    ''' <summary>
    ''' Same 0-to-8 substitution as LetraSizeProd.
    ''' </summary>
    Property LetraSizeMesa() As Integer
        Get
            If m_LetraSizeMesa = 0 Then m_LetraSizeMesa = 8
            Return m_LetraSizeMesa
        End Get
        Set(ByVal Value As Integer)
            m_LetraSizeMesa = Value
        End Set
    End Property
    Property BtColMesa() As Integer
        Get
            Return m_BtColMesa
        End Get
        Set(ByVal Value As Integer)
            m_BtColMesa = Value
        End Set
    End Property
    Property BtColProd() As Integer
        Get
            Return m_BtColProd
        End Get
        Set(ByVal Value As Integer)
            m_BtColProd = Value
        End Set
    End Property
    Property BtLinMesa() As Integer
        Get
            Return m_BtLinMesa
        End Get
        Set(ByVal Value As Integer)
            m_BtLinMesa = Value
        End Set
    End Property
    Property BtLinProd() As Integer
        Get
            Return m_BtLinProd
        End Get
        Set(ByVal Value As Integer)
            m_BtLinProd = Value
        End Set
    End Property



    ''' <summary>
    ''' Text of the last file error set by GetConnection, CriarFicheiro or GravarFicheiro; it is not
    ''' cleared after a later success.
    ''' </summary>
    ReadOnly Property Message() As String
        Get
            Return m_MsgErro
        End Get
    End Property
    Property CfgPath() As String
        Get
            Return m_CfgPath
        End Get
        Set(ByVal Value As String)
            m_CfgPath = Value
        End Set
    End Property
    Property Path() As String
        Get
            Return m_Path
        End Get
        Set(ByVal Value As String)
            m_Path = Value
        End Set
    End Property

    Property ConnectionString() As String
        Get
            Return m_ConnString
        End Get
        Set(ByVal Value As String)
            m_ConnString = Value
        End Set
    End Property
    Property CodigoAcesso() As String
        Get
            Return m_Codigo
        End Get
        Set(ByVal Value As String)
            m_Codigo = Value
        End Set
    End Property
    Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property
    Property Servidor() As String
        Get
            Return m_Servidor
        End Get
        Set(ByVal Value As String)
            m_Servidor = Value
        End Set
    End Property
    Property BaseDados() As String
        Get
            Return m_BaseDados
        End Get
        Set(ByVal Value As String)
            m_BaseDados = Value
        End Set
    End Property
    Property Utilizador() As String
        Get
            Return m_Utilizador
        End Get
        Set(ByVal Value As String)
            m_Utilizador = Value
        End Set
    End Property
    Property Senha() As String
        Get
            Return m_Senha
        End Get
        Set(ByVal Value As String)
            m_Senha = Value
        End Set
    End Property
    Property Timeout() As String
        Get
            Return m_Timeout
        End Get
        Set(ByVal Value As String)
            m_Timeout = Value
        End Set
    End Property
    Property Trusted() As String
        Get
            Return m_Trusted
        End Get
        Set(ByVal Value As String)
            m_Trusted = Value
        End Set
    End Property

    Property BtConta() As Boolean
        Get
            Return m_BtConta
        End Get
        Set(ByVal Value As Boolean)
            m_BtConta = Value
        End Set
    End Property
    Property BtTicket() As Boolean
        Get
            Return m_BtTicket
        End Get
        Set(ByVal Value As Boolean)
            m_BtTicket = Value
        End Set
    End Property
    Property ImpGlobal() As Boolean
        Get
            Return m_ImpGlobal
        End Get
        Set(ByVal Value As Boolean)
            m_ImpGlobal = Value
        End Set
    End Property

    ''' <summary>
    ''' Path is the folder that every file name passed to GetConnection, CriarFicheiro and
    ''' GravarFicheiro is resolved against, joined with a backslash.
    ''' </summary>
    Public Sub New(ByVal AppPath As String)
        Me.Path = AppPath
    End Sub

    ''' <summary>
    ''' Returns True after any successful read, even one that set no key. If opening or reading
    ''' fails, it returns the result of CriarFicheiro instead.
    ''' </summary>
    Public Function GetConnection(ByVal sFile As String) As Boolean

        Dim fstream As FileStream
        Dim nPos As Integer = 0
        Dim FileData As String
        Dim bstatus As Boolean = False
        Dim sConfig As String


        ' Only the connection string, code and ID are reset. All other fields keep their prior
        ' values, so keys absent from the file leave them unchanged.
        m_ConnString = ""
        Me.m_Codigo = ""
        Me.m_ID = 0

        Try

            fstream = New FileStream(Path & "\" & sFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim oStream As New StreamReader(fstream)
            oStream.BaseStream.Seek(0, SeekOrigin.Begin)

            Do While oStream.Peek > -1
                FileData = oStream.ReadLine
                ' Trim on each value removes this padding again, so it never reaches a stored
                ' setting.
                FileData &= Space(20)
                nPos = FileData.IndexOf("=")
                ' Lines with no '=' or starting with '=' are skipped. The key is upper-cased but
                ' not trimmed, so 'SERVER = x' gives the key 'SERVER ' and is ignored, like any
                ' unknown key. A repeated key overwrites the earlier value.
                If nPos > 0 Then
                    sConfig = UCase(FileData.Substring(0, nPos))
                    Select Case sConfig
                        Case "DATABASE"
                            m_BaseDados = "" & FileData.Substring(nPos + 1).Trim
                            ' Only the six server keys set bstatus; CONN, CODG and the layout keys
                            ' do not.
                            bstatus = True
                        Case "SERVER"
                            m_Servidor = "" & FileData.Substring(nPos + 1).Trim
                            bstatus = True
                        Case "UID"
                            m_Utilizador = "" & FileData.Substring(nPos + 1).Trim
                            bstatus = True
                        Case "PWD"
                            m_Senha = "" & FileData.Substring(nPos + 1).Trim
                            bstatus = True
                        Case "TIMEOUT"
                            m_Timeout = "" & FileData.Substring(nPos + 1).Trim
                            bstatus = True
                        Case "TRUSTED"
                            m_Trusted = "" & FileData.Substring(nPos + 1).Trim
                            bstatus = True
                        Case "CONN"
                            ' This value survives only if no server key appears, because the
                            ' rebuild after the loop overwrites it whenever bstatus is True.
                            ' Example: a file containing just CONN=abc leaves ConnectionString as
                            ' abc.
                            m_ConnString = "" & FileData.Substring(nPos + 1).Trim
                        Case "CODG"
                            m_Codigo = "" & FileData.Substring(nPos + 1).Trim
                        Case "REDE"
                            m_CfgPath = "" & FileData.Substring(nPos + 1).Trim
                        Case "ID"
                            ' Val reads the leading number and yields 0 for non-numeric text, so
                            ' ID=12x gives 12 and ID=x gives 0.
                            m_ID = Val("" & FileData.Substring(nPos + 1).Trim)
                        Case "ME_LIN"
                            m_BtLinMesa = Val("" & FileData.Substring(nPos + 1).Trim)
                        Case "ME_COL"
                            m_BtColMesa = Val("" & FileData.Substring(nPos + 1).Trim)
                        Case "PR_LIN"
                            m_BtLinProd = Val("" & FileData.Substring(nPos + 1).Trim)
                        Case "PR_COL"
                            m_BtColProd = Val("" & FileData.Substring(nPos + 1).Trim)
                        Case "LT_MESA"
                            m_LetraSizeMesa = Val("" & FileData.Substring(nPos + 1).Trim)
                        Case "LT_PROD"
                            m_LetraSizeProd = Val("" & FileData.Substring(nPos + 1).Trim)
                        Case "BT_C"
                            ' True only when the value parses to exactly 1; 0, 2 or text all give
                            ' False, which matches the 1 or 0 that GravarFicheiro writes.
                            m_BtConta = CInt(Val("" & FileData.Substring(nPos + 1).Trim)) = 1
                        Case "BT_T"
                            m_BtTicket = CInt(Val("" & FileData.Substring(nPos + 1).Trim)) = 1
                        Case "IMP_G"
                            m_ImpGlobal = CInt(Val("" & FileData.Substring(nPos + 1).Trim)) = 1
                        Case "TIP_I"
                            m_TipoImportacao = Val("" & FileData.Substring(nPos + 1).Trim)
                        Case "COD_S"
                            m_CodServer = "" & FileData.Substring(nPos + 1).Trim


                    End Select

                End If
            Loop
            fstream.Close()
            ' The password is passed through GlobaisGerais.DescodificarSenha only inside the
            ' connection string. m_Senha keeps the form found in the file, and GravarFicheiro
            ' writes that form back. Server fields the file did not set fall back to their
            ' defaults. For example, a file with only DATABASE=X yields
            ' SERVER=SERVER;DATABASE=X;User ID=sa and so on.
            If bstatus Then m_ConnString = "SERVER=" & Servidor & ";DATABASE=" & BaseDados & ";User ID=" & Utilizador & ";PWD=" & GlobaisGerais.DescodificarSenha(Senha) & ";CONNECT TIMEOUT=" & Timeout & ";TRUSTED_CONNECTION=" & Trusted & ";"

            Return True
        Catch ex As Exception
            ' The error is shown to the user before the file is recreated. Settings parsed before
            ' a mid-file failure remain and are written into the new file.
            MsgBox(ex.Message)
            If Not fstream Is Nothing Then fstream.Close()
            'criar novo
            m_MsgErro = "Foi criado um novo ficheiro (" & m_Path & ")"
            Return CriarFicheiro(sFile)

        End Try

    End Function
    ''' <summary>
    ''' Overwrites the file (FileMode.Create) with the nine connection keys only. Layout, flag and
    ''' import keys are not written, so a later read leaves them at whatever values the object then
    ''' holds.
    ''' </summary>
    Private Function CriarFicheiro(ByVal sFile As String) As Boolean
        Dim STW As StreamWriter
        Dim fstream As FileStream


        Try

            fstream = New FileStream(Path & "\" & sFile, FileMode.Create)
            STW = New StreamWriter(fstream)

            ' Uses the UID keyword where GetConnection uses User ID; SqlClient accepts both.
            m_ConnString = "SERVER=" & Servidor & ";DATABASE=" & BaseDados & ";UID=" & Utilizador & ";PWD=" & GlobaisGerais.DescodificarSenha(Senha) & ";CONNECT TIMEOUT=" & Timeout & ";TRUSTED_CONNECTION=" & Trusted & ";"
            ' These fixed values replace the code, ID and network path, overriding anything parsed
            ' from a partly read file.
            m_Codigo = "999-999999"
            m_ID = 99999
            m_CfgPath = "\\Server\ToqueSS"

            STW.WriteLine("DATABASE=" & m_BaseDados)
            STW.WriteLine("SERVER=" & m_Servidor)
            STW.WriteLine("UID=" & m_Utilizador)
            STW.WriteLine("PWD=" & m_Senha)
            STW.WriteLine("TIMEOUT=" & m_Timeout)
            STW.WriteLine("TRUSTED=" & m_Trusted)
            STW.WriteLine("CODG=" & m_Codigo)
            STW.WriteLine("ID=" & m_ID.ToString)
            STW.WriteLine("REDE=" & m_CfgPath)
            STW.Close()
            Return True
        Catch ex As Exception
            CriarFicheiro = False
            m_MsgErro = "Falha a criar o ficheiro (" & m_Path & "\" & sFile & ":" & ex.Message & ")"
        End Try

    End Function
    ''' <summary>
    ''' Writes every key GetConnection parses except CONN, replacing the file (append False) in the
    ''' system default encoding. Values go through the property getters, so a zero font size is
    ''' saved as 8.
    ''' </summary>
    Public Function GravarFicheiro(ByVal sFile As String) As Boolean
        Dim STW As StreamWriter

        Try

            STW = New StreamWriter(Path & "\" & sFile, False, System.Text.Encoding.Default)
            STW.WriteLine("DATABASE=" & m_BaseDados)
            STW.WriteLine("SERVER=" & m_Servidor)
            STW.WriteLine("UID=" & m_Utilizador)
            STW.WriteLine("PWD=" & m_Senha)
            STW.WriteLine("TIMEOUT=" & m_Timeout)
            STW.WriteLine("TRUSTED=" & m_Trusted)
            STW.WriteLine("CODG=" & Me.CodigoAcesso)
            STW.WriteLine("ID=" & Me.ID.ToString)
            STW.WriteLine("REDE=" & Me.CfgPath)
            STW.WriteLine("ME_LIN=" & Me.BtLinMesa.ToString)
            STW.WriteLine("ME_COL=" & Me.BtColMesa.ToString)
            STW.WriteLine("PR_LIN=" & Me.BtLinProd.ToString)
            STW.WriteLine("PR_COL=" & Me.BtColProd.ToString)
            STW.WriteLine("LT_PROD=" & Me.LetraSizeProd.ToString)
            STW.WriteLine("LT_MESA=" & Me.LetraSizeMesa.ToString)

            ' Flags are saved as 1 or 0 to match the parser's equals-1 test.
            STW.WriteLine("BT_C=" & IIf(Me.BtConta, "1", "0"))
            STW.WriteLine("BT_T=" & IIf(Me.BtTicket, "1", "0"))
            STW.WriteLine("IMP_G=" & IIf(Me.ImpGlobal, "1", "0"))
            STW.WriteLine("TIP_I=" & Me.TipoImportacao.ToString)
            STW.WriteLine("COD_S=" & Me.CodServer)

            STW.Close()
            Return True
        Catch ex As Exception
            GravarFicheiro = False
            m_MsgErro = "Falha a criar o ficheiro (" & m_Path & "\" & sFile & ":" & ex.Message & ")"
        End Try

    End Function
    ''' <summary>
    ''' Expects CFG.TXT to be in Destino already. Each line longer than two characters stands for
    ''' one station. The first uses no suffix, and later lines use a two-digit count. Example: three
    ''' such lines copy CFGPOSTO.txt, CFGPOSTO01.txt and CFGPOSTO02.txt, plus CFGME or CFGTX as
    ''' TipoImportacao selects. Shorter lines are skipped without advancing the count.
    ''' </summary>
    Public Function CopiarVarias(ByVal Destino As String) As Boolean

        Try

            Dim FSTREAM As FileStream
            Dim STR As StreamReader
            Dim Linha As String
            Dim Suffix As String
            FSTREAM = New FileStream(Destino & "\" & "CFG.TXT", FileMode.Open, FileAccess.Read, FileShare.Read)
            STR = New StreamReader(FSTREAM)
            STR.BaseStream.Seek(0, SeekOrigin.Begin)

            Dim nLinhas As Integer
            nLinhas = 0
            CopiarVarias = True
            Do While STR.Peek > -1
                Linha = STR.ReadLine
                If Linha.Length > 2 Then
                    If nLinhas = 0 Then
                        'ficheiro da caixa (compativel com os outros ficheiros)
                        CopiarVarias = CopiarVarias And CopiarLinhaCFG(Destino, "")
                    Else
                        Suffix = nLinhas.ToString("00")
                        ' And evaluates both sides, so a failed copy does not stop later lines;
                        ' the result just becomes False.
                        CopiarVarias = CopiarVarias And CopiarLinhaCFG(Destino, Suffix)
                    End If

                    nLinhas += 1
                End If
            Loop
            STR.Close()
        Catch ex As Exception
            MsgBox("ERRO A LER CFG.TXT:" & ex.Message)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' If copying the master file fails, only the unsuffixed station files are copied as a
    ''' fallback. CopiarVarias handles its own errors, so it is the File.Copy failure that leads to
    ''' this fallback.
    ''' </summary>
    Public Function CopiarCfg(ByVal Destino As String) As Boolean

        Try
            'FICHEIRO MESTRE DE CONFIGURACAO

            File.Copy(Me.CfgPath & "\CFG.txt", Destino & "\CFG.txt", True)
            Return Me.CopiarVarias(Destino)
        Catch ex As Exception
            Return CopiarLinhaCFG(Destino, "")
        End Try

    End Function
    ''' <summary>
    ''' Linha is the file-name suffix, not text from a line. CFGPOSTO is always copied. The first
    ''' failed copy shows a message box and returns False, which skips the remaining files.
    ''' </summary>
    Public Function CopiarLinhaCFG(ByVal Destino As String, ByVal Linha As String) As Boolean
        Dim cFile As String
        Try
            'CFGPOSTO
            cFile = "\CFGPOSTO" & Linha & ".txt"
            File.Copy(CfgPath & cFile, Destino & cFile, True)
        Catch ex As Exception
            MsgBox(CfgPath & cFile & ":" & ex.Message)
            Return False
        End Try
        If Me.TipoImportacao = 0 Or Me.TipoImportacao = 2 Then 'FICHEIRO MESA
            Try

                cFile = "\CFGME" & Linha & ".txt"
                File.Copy(CfgPath & cFile, Destino & cFile, True)
            Catch ex As Exception
                MsgBox(CfgPath & cFile & ":" & ex.Message)
                Return False
            End Try
        End If

        If Me.TipoImportacao = 0 Or Me.TipoImportacao = 1 Then 'FICHEIRO Textos
            Try

                cFile = "\CFGTX" & Linha & ".txt"
                File.Copy(CfgPath & cFile, Destino & cFile, True)
            Catch ex As Exception
                MsgBox(CfgPath & cFile & ":" & ex.Message)
                Return False
            End Try
        End If


        Return True
    End Function
End Class
End Namespace
