''' <summary>
''' A form the browser tests find open, fill with a tag and confirm.
''' </summary>
Public Class InputTagDialog

End Class
