' Loads the users whose Permissoes column has '1' at character 313, decrypts each stored password
' and keeps the users whose password decrypts validly in an in-memory array. The constructor opens
' the connection, calls PreencherArrayUsers and closes the connection again. Callers then check
' Status and Message and read entries by index, from 0 to Count, through CodigoUser, NomeUser and
' SenhaUser.
Imports System
Imports System.Data.SqlClient
Imports PridaLor.Cyraren.RotinasBase

Namespace ComandosPDA
Public Class ClsGereUsers
    Private Structure DadosUser
        Dim Codigo As String
        Dim Nome As String
        Dim Senha As String
        Dim Permissoes As String
        Dim Controlo As String
    End Structure
    Private ListaUser() As DadosUser
    Private Conn As SqlConnection

    Private m_Status As Boolean
    Private m_Message As String
    ''' <summary>
    ''' Any exception that escapes PreencherArrayUsers lands in this catch, and so does a failure to
    ''' open the connection. In both cases Message reads the connection-failure text, and Status is
    ''' False.
    ''' </summary>
    Public Sub New(ByVal sConnIni As String)
        Try
            Conn = New SqlConnection(sConnIni)
            Conn.Open()
            m_Status = True
            Me.PreencherArrayUsers()
            Conn.Close()
        Catch ex As Exception
            m_Status = False
            m_Message = "Falha ao abrir ligação."
        End Try

    End Sub

    Public ReadOnly Property Status() As Boolean
        Get
            Return m_Status
        End Get
    End Property
    Public ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property
    ''' <summary>
    ''' Returns the highest filled index, not the number of users. It is -1 while the array has
    ''' never been allocated, because GetUpperBound on Nothing throws; it is 0 after one user and 1
    ''' after two.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Try
                Return ListaUser.GetUpperBound(0)
            Catch ex As Exception
                Return -1
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Any index above Count yields an empty string; valid indexes run from 0 to Count.
    ''' </summary>
    Public Function CodigoUser(ByVal i As Integer) As String
        If i > Me.Count Then
            Return ""
        Else
            Return ListaUser(i).Codigo
        End If

    End Function
    Public Function NomeUser(ByVal i As Integer) As String
        If i > Me.Count Then
            Return ""
        Else
            Return ListaUser(i).Nome
        End If
    End Function
    Public Function SenhaUser(ByVal i As Integer) As String
        If i > Me.Count Then
            Return ""
        Else
            Return ListaUser(i).Senha
        End If

    End Function
    Private Sub PreencherArrayUsers()
        Dim sSel As String
        Dim Cmd As SqlCommand
        Dim DR As SqlDataReader
        Dim ExSql As SqlException
        Dim Ex As System.Exception
        Dim Dold As ClsSSCriptarOld
        Dim item As DadosUser
        sSel = "SELECT * FROM USERS  WHERE SUBSTRING(Permissoes,313,1)  = '1'"
        Cmd = New SqlCommand(sSel, Conn)
        Dold = New ClsSSCriptarOld

        ' Only SqlException is handled here; any other failure propagates to the constructor's
        ' catch.
        Try
            DR = Cmd.ExecuteReader()
            m_Status = True
        Catch ExSql
            m_Status = False
            m_Message = ExSql.Message
        End Try

        If m_Status Then

            Try
                Do While DR.Read()
                    item.Codigo = "" & DR.GetString(DR.GetOrdinal("CODUSR"))
                    item.Nome = "" & DR.GetString(DR.GetOrdinal("NomeUsr"))
                    item.Controlo = "" & DR.GetString(DR.GetOrdinal("CtrlUsr"))
                    item.Senha = "" & DR.GetString(DR.GetOrdinal("PwdUsr"))
                    item.Permissoes = "" & DR.GetString(DR.GetOrdinal("Permissoes"))
                    ' The decryption key is the user code followed by the control value. Users
                    ' whose password the helper does not report as valid are skipped and never
                    ' reach the array.
                    Dold.DoDescrypta(item.Senha, item.Codigo & item.Controlo)
                    If Dold.Valido Then
                        item.Senha = Dold.Texto
                        ' Grows the array by one before storing the item. With no users Count is
                        ' -1, so the first ReDim creates index 0 and the item lands there; the
                        ' next ReDim creates index 1.
                        ReDim Preserve ListaUser(Me.Count + 1)
                        ListaUser(Me.Count) = item
                    End If
                Loop
                DR.Close()
            Catch DE As System.Data.DataException
                m_Message = "DATA:" & DE.Message
                m_Status = False
            Catch Ex
                DR.Close()
                m_Status = False
                m_Message = "EX:" & Ex.Message
            End Try
        End If

    End Sub

End Class
End Namespace
