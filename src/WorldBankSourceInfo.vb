''' <summary>
''' Holds one source's id and name, as listed by GetDatabaseIds.
''' </summary>
Public Class WorldBankSourceInfo
    Public sourceId As String
    Public sourceName As String
End Class
