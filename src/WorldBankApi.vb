Imports EViewsEdx

Module WorldBankApi

    ''' <summary>
    ''' Host and path of the server the databases read from, with no scheme. ServerDatabase sets it.
    ''' </summary>
    Public serverUrl As String

    ''' <summary>
    ''' True when the server holds a non-empty value of the indicator for the country. The reply is
    ''' read with a tokenizer and parser of its own, so a caller's half-read reply is left alone.
    ''' </summary>
    Public Function IsIndicatorAvailableForCountry(ByVal countryId As String, ByVal indicatorId As String) As Boolean
        Dim url As String = "https://" & serverUrl & "/countries/" & countryId & "/indicators/" & indicatorId & "?format=json&mrnev=1&per_page=1"
        Dim code As Net.HttpStatusCode
        Dim content() As Byte = Nothing
        If Not ServerDatabase.FetchUrl(url, content, code, True) Then Return False

        Dim tokenizer As New JsonReader()
        tokenizer.AttachToData(content)
        Dim pageInfo As WorldBankPageInfo = Nothing
        Dim available As Boolean = New WorldBankParser(tokenizer).ReadHeaderInfo(pageInfo) AndAlso pageInfo IsNot Nothing AndAlso pageInfo.total > 0
        tokenizer.Detach()
        Return available
    End Function

End Module

''' <summary>
''' The frequencies a series may be asked for with "?frequency=".
''' </summary>
Public Enum Frequencies
    Y
    Q
    M
End Enum
