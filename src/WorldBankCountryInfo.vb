''' <summary>
''' Holds one country's id, ISO2 code, name and region fields.
''' </summary>
Public Class WorldBankCountryInfo
    Public countryId As String
    Public countryIso2Code As String
    Public countryName As String
    Public countryRegionId As String
    Public countryRegionValue As String


End Class
