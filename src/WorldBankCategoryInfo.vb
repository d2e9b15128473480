''' <summary>
''' Holds one category entry: its description, notes, link and URL, plus paging state.
''' origPageNumber keeps the starting page even after pageNumber is reassigned. location and parent
''' start at -1.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class WorldBankCategoryInfo
    Public location As Long = -1
    Public parent As Integer = -1
    Public description As String
    Public notes As String
    Public link As String
    Public origPageNumber As Integer
    Public pageNumber As Integer
    Public pageCount As Integer
    Public categoryURL As String
    Public Sub New(ByVal viPageNum As Integer, ByVal viPageCnt As Integer, ByVal vsURL As String)
        MyBase.New()
        origPageNumber = viPageNum
        pageNumber = viPageNum
        pageCount = viPageCnt
        categoryURL = vsURL
    End Sub
End Class
