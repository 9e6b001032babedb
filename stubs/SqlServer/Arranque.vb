' Stand-in for Microsoft SQL Server: starts ServidorTds on the address and port given, over the
' SQLite database file given (created from the scripts when it does not exist). With "--" and a
' command after it, it runs that command and stops when the command ends.
' SqlServer.exe <endereço> <porta> <base.db> <utilizador> <senha> [<script.sql>...] [-- <comando> [<argumentos>...]]
Imports System.Diagnostics
Imports System.Threading

Namespace SqlServer
    Module Arranque
        Function Main(ByVal Args() As String) As Integer
            Dim Fim As Integer = Array.IndexOf(Args, "--")
            If Fim < 0 Then Fim = Args.Length
            If Fim < 5 Then
                Console.Error.WriteLine("SqlServer.exe <endereço> <porta> <base.db> <utilizador> <senha> [<script.sql>...] [-- <comando> [<argumentos>...]]")
                Return 2
            End If
            Dim Scripts(Fim - 6) As String
            Array.Copy(Args, 5, Scripts, 0, Fim - 5)
            Dim Servidor As New ServidorTds(Args(0), CInt(Args(1)), New BaseDados(Args(2), Scripts), Args(3), Args(4))
            Servidor.Iniciar()
            Console.WriteLine("SQL Server (stand-in) em " & Args(0) & "," & Servidor.Porta)
            If Fim + 1 >= Args.Length Then
                Thread.Sleep(Timeout.Infinite)
            End If
            Dim Comando As New ProcessStartInfo(Args(Fim + 1), String.Join(" ", Args, Fim + 2, Args.Length - Fim - 2))
            Comando.UseShellExecute = False
            Dim Programa As Process = Process.Start(Comando)
            Programa.WaitForExit()
            Servidor.Parar()
            Return Programa.ExitCode
        End Function
    End Module
End Namespace
