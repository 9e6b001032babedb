Imports System.Data.SqlClient

''' <summary>
''' Declares an empty class with no members, fields or behaviour.
''' </summary>
Public Class ClsPrint

End Class
