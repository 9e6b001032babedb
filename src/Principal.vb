' Runs the message loop on a new frmMain until that form closes.
Option Explicit On 

Imports System.Windows.Forms

Module Principal
    Sub Main()
        Application.Run(New frmMain)
    End Sub

End Module
