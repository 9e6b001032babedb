' Lets a user pick a user code from a list and accepts the choice only after the matching password
' is typed. MyUsers must be set before the form loads, because Load fills the list from it.
' Clicking the list or the select button opens a password dialog. On a match, Ok becomes True and
' UserID holds the chosen index; the exit button leaves Ok False.
Imports PridaLor.ComandosPDA

Public Class frmUsers


#Region "Propriedades Publicas"
    'Propriedades Públicas
    Private m_MyUsers As ClsGereUsers
    Public Property MyUsers() As ClsGereUsers
        Get
            MyUsers = m_MyUsers
        End Get
        Set(ByVal Value As ClsGereUsers)
            m_MyUsers = Value
        End Set
    End Property
    ''' <summary>
    ''' Becomes True only after a correct password. The caller reads it through Ok once the form has
    ''' closed.
    ''' </summary>
    Private m_ok As Boolean
    ''' <summary>
    ''' This is a list position, and it also indexes MyUsers because the list is filled in that same
    ''' order.
    ''' </summary>
    Private m_UserID As Integer

    Public ReadOnly Property UserID() As Integer
        Get
            UserID = m_UserID
        End Get
    End Property


    Public ReadOnly Property Ok() As Boolean
        Get
            Ok = m_ok
        End Get
    End Property
#End Region


    Private Sub Botao_sair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Botao_sair.Click
        m_ok = False
        Me.Close()
    End Sub
    Private Sub frmUsers_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        If (MyUsers.Status = True) And (MyUsers.Count >= 0) Then
            With ListaUsers
                .Items.Clear()
                ' The upper bound is inclusive, so a Count of 2 adds the entries at indices 0, 1
                ' and 2.
                For i = 0 To MyUsers.Count
                    .Items.Add(MyUsers.CodigoUser(i))
                Next
            End With
            With VBar
                .Minimum = 0
                ' Keeps the scroll bar's range equal to the list's valid indexes, so either
                ' control's value can be copied into the other.
                .Maximum = ListaUsers.Items.Count - 1
                .LargeChange = 1
                .SmallChange = 1
                .Height = ListaUsers.Height
                .Top = ListaUsers.Top
                .Left = ListaUsers.Left + ListaUsers.Width - .Width + 2
            End With
            ListaUsers.SelectedIndex = 0
        Else
            ' When there are no usable users, the selection controls are hidden and only exit
            ' remains.
            ListaUsers.Visible = False
            VBar.Visible = False
            Botao_Sel.Visible = False
        End If
    End Sub

    Private Sub VBar_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles VBar.ValueChanged
        ListaUsers.SelectedIndex = VBar.Value
    End Sub


    Private Sub ListaUsers_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListaUsers.SelectedIndexChanged
        VBar.Value = ListaUsers.SelectedIndex
    End Sub

    Private Sub Botao_Sel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListaUsers.Click, Botao_Sel.Click
        Dim MyfrmValor As New frmValor("SENHA DE ACESSO", ContentAlignment.TopLeft, True)
        With MyfrmValor
            .Pai = Me
            .Pvp = 0
            .ShowDialog()
            If .Ok = True Then
                With ListaUsers
                    m_UserID = .SelectedIndex
                End With
                ' The typed text is compared with the password stored at the selected index. On a
                ' mismatch the form stays open for another try.
                If MyfrmValor.StrValor = MyUsers.SenhaUser(m_UserID) Then
                    m_ok = True
                    Me.Close()
                Else
                    MsgBox("SENHA INVÁLIDA", MsgBoxStyle.Exclamation, "ACESSO")
                End If
            End If
        End With
        MyfrmValor.Dispose()

    End Sub
End Class
