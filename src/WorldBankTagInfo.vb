<System.Runtime.InteropServices.ComVisible(False)>
Public Class WorldBankTagInfo
    'this is the id of the tag
    Public location As Long

    ''' <summary>
    ''' parent is a String here, while the other info classes use an Integer parent.
    ''' </summary>
    Public parent As String

    'this is the short name of the tagId
    Public description As String

    'the number of series in the tag
    Public seriesCount As Integer

    Public popularity As Double

End Class
