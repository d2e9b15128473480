''' <summary>
''' Holds one indicator as it applies to a country, combining indicator metadata, country and
''' frequency. location and parent start at -1, and isAvailableForCountry starts at True.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class WorldBankSeriesInfo
    Public location As Long = -1
    Public parent As Integer = -1
    Public indicatorId As String
    Public indicatorDescr As String
    Public indicatorName As String
    Public indicatorSourceId As String
    Public indicatorNote As String
    Public indicatorSourceOrg As String
    Public countryId As String
    Public countryName As String
    Public indicatorFreq As String
    Public isAvailableForCountry As Boolean = True
End Class
