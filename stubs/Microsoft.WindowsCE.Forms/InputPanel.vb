' Stand-in for the handheld's on-screen keyboard (Microsoft.WindowsCE.Forms.InputPanel), a device
' that desktop machines lack. frmValor's designer only creates it; it shows nothing here.
Namespace Microsoft.WindowsCE.Forms
    Public Class InputPanel
    End Class
End Namespace
