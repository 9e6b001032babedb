Imports System.Reflection
Imports SqlServer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of its own in a temporary folder, with the shipped station files, printer
''' models and scripts; with a database, the SQL Server stand-in on a free loopback port over a
''' fresh database made from the shipped schema and sample rows, and InstSS.txt pointing at it.
''' The current folder is the program folder, where the printers' files land.
''' </summary>
Public Class Ambiente
    Implements IDisposable

    Public ReadOnly Pasta As String
    Public Base As BaseDados
    Public Servidor As ServidorTds
    Private ReadOnly m_Anterior As String = Environment.CurrentDirectory

    Public Sub New(Optional ByVal ComBase As Boolean = True, Optional ByVal Senha As String = "Exemplo.2026")
        Dim Origem As String = AppDomain.CurrentDomain.BaseDirectory
        Pasta = Path.Combine(Path.GetTempPath(), "pridalor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Pasta, "Rede"))
        For Each Padrao As String In {"*.txt", "*.pcf", "*.sql"}
            For Each f As String In Directory.GetFiles(Origem, Padrao)
                File.Copy(f, Path.Combine(Pasta, Path.GetFileName(f)), True)
            Next
            For Each f As String In Directory.GetFiles(Path.Combine(Origem, "Rede"), Padrao)
                File.Copy(f, Path.Combine(Pasta, "Rede", Path.GetFileName(f)), True)
            Next
        Next
        Environment.CurrentDirectory = Pasta
        If ComBase Then
            Base = New BaseDados(Path.Combine(Pasta, "teste.db"), Path.Combine(Pasta, "Schema.sql"), Path.Combine(Pasta, "Exemplo.sql"))
            Servidor = New ServidorTds("127.0.0.1", 0, Base, "sa", "Exemplo.2026")
            Servidor.Iniciar()
            Definir("SERVER", "127.0.0.1," & Servidor.Porta)
            Definir("PWD", Senha)
        Else
            Definir("SERVER", "127.0.0.1,1")
            Definir("TIMEOUT", "2")
        End If
        Definir("REDE", Path.Combine(Pasta, "Rede"))
    End Sub

    ''' <summary>Sets one KEY=value line of InstSS.txt.</summary>
    Public Sub Definir(ByVal Chave As String, ByVal Valor As String)
        Dim Ficheiro As String = Path.Combine(Pasta, "InstSS.txt")
        Dim Linhas As List(Of String) = File.ReadAllLines(Ficheiro).Where(Function(l) Not l.StartsWith(Chave & "=")).ToList()
        Linhas.Add(Chave & "=" & Valor)
        File.WriteAllLines(Ficheiro, Linhas)
    End Sub

    Public ReadOnly Property Ligacao() As String
        Get
            Dim Cfg As New ClsGetConnection(Pasta)
            Cfg.GetConnection("InstSS.txt")
            Return Cfg.ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' The same with a pool of one connection: a class that leaves its connection open makes the
    ''' next opening wait out the timeout and fail.
    ''' </summary>
    Public ReadOnly Property LigacaoUnica() As String
        Get
            Return Ligacao & "Max Pool Size=1;"
        End Get
    End Property

    ''' <summary>The rows of a query on the database, each as its columns' values.</summary>
    Public Function Linhas(ByVal Sql As String) As List(Of Object())
        Dim R As List(Of Resultado) = Base.Executar(Sql, New Dictionary(Of String, Object))
        Return R(0).Linhas
    End Function

    Public Sub Executar(ByVal Sql As String)
        Base.Executar(Sql, New Dictionary(Of String, Object))
    End Sub

    ''' <summary>The station's settings, as frmMain hands them on from InstSS.txt.</summary>
    Public Function Info(Optional ByVal FicheiroPosto As String = "CFGPOSTO.txt") As clsDadosApp
        Dim Cfg As New ClsGetConnection(Pasta)
        Cfg.GetConnection("InstSS.txt")
        Dim Dados As New clsDadosApp(Pasta, "1.0")
        Dados.CarregaConfiguracao(FicheiroPosto)
        Dados.ConnectionString = Cfg.ConnectionString
        Dados.ID = Cfg.ID
        Dados.BtConta = Cfg.BtConta
        Dados.BtTicket = Cfg.BtTicket
        Dados.ImpServer = Cfg.ImpGlobal
        Dados.CodServer = Cfg.CodServer
        Return Dados
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = m_Anterior
        If Servidor IsNot Nothing Then Servidor.Parar()
        If Base IsNot Nothing Then Base.Fechar()
        SqlClient.SqlConnection.ClearAllPools()
        Try
            Directory.Delete(Pasta, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' Answers the windows that a screen opens while the test waits on it: message boxes are
''' closed and their text kept; every other window goes to the next answer in line whose
''' window type fits. Answers run from the message loop. A window left open past the time limit
''' is closed, so a test fails instead of hanging.
''' </summary>
Public Class Dialogos
    Implements IDisposable

    Public ReadOnly Mensagens As New List(Of String)
    Private ReadOnly Respostas As New Queue(Of KeyValuePair(Of Type, Action(Of Form)))
    Private ReadOnly Vistos As New HashSet(Of Form)
    Private WithEvents Relogio As New Timer
    Private ReadOnly Inicio As Date = Now
    Private Ocupado As Boolean

    Public Sub New()
        Relogio.Interval = 100
        Relogio.Start()
    End Sub

    Public Sub Responder(Of T As Form)(ByVal Resposta As Action(Of T))
        Respostas.Enqueue(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) Resposta(DirectCast(f, T))))
    End Sub

    Public ReadOnly Property Pendentes() As Integer
        Get
            Return Respostas.Count
        End Get
    End Property

    Private Sub Relogio_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Relogio.Tick
        If Ocupado Then Exit Sub
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Visible Or f.IsDisposed Then Continue For
            If f.GetType().Name = "MessageBoxForm" Then
                If Vistos.Add(f) Then
                    Mensagens.Add(TextoCaixa(f))
                    f.BeginInvoke(New MethodInvoker(Sub()
                                                        f.DialogResult = DialogResult.OK
                                                        f.Close()
                                                    End Sub))
                End If
                Exit Sub
            End If
        Next
        Dim Activa As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible And f.Modal)
        If Activa IsNot Nothing AndAlso Respostas.Count > 0 AndAlso Respostas.Peek().Key.IsInstanceOfType(Activa) Then
            Dim Resposta As Action(Of Form) = Respostas.Dequeue().Value
            Ocupado = True
            Activa.BeginInvoke(New MethodInvoker(Sub()
                                                     Ocupado = False
                                                     Resposta(Activa)
                                                 End Sub))
        ElseIf (Now - Inicio).TotalSeconds > 60 Then
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                f.Close()
            Next
        End If
    End Sub

    Private Shared Function TextoCaixa(ByVal f As Form) As String
        For Each Campo As FieldInfo In f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            If Campo.FieldType Is GetType(String) AndAlso Campo.Name.ToLower().Contains("text") Then
                Return CStr(Campo.GetValue(f))
            End If
        Next
        Return f.Text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Relogio.Stop()
        Relogio.Dispose()
    End Sub
End Class
