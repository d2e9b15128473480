''' <summary>
''' Declares the frmProgressBar class with an empty body.
''' </summary>
Public Class frmProgressBar

End Class
