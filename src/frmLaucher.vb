''' <summary>
''' Declares the class frmLaucher; its body is empty.
''' </summary>
Public Class frmLaucher
End Class
