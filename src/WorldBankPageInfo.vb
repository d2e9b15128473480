''' <summary>
''' Holds a response's paging fields: page, page count, page size, total.
''' </summary>
Public Class WorldBankPageInfo
    Public parent As Integer
    Public pageNumber As Double
    Public pages As Integer
    Public perPage As Integer
    Public total As Integer
End Class
