''' <summary>
''' Two plain records: one indicator value for a country and date, with its unit, status and
''' decimals, and one indicator's metadata (name, source, note, organisation). In both, location and
''' parent start at -1.
''' </summary>
Public Class WorldBankIndicatorsDataInfo
    Public location As Long = -1
    Public parent As Integer = -1
    Public indicatorId As String
    Public indicatorDescr As String
    Public indicatorFreq As String
    Public countryId As String
    Public countryName As String
    Public countryiso3code As String
    Public ind_value As Double
    Public ind_date As String
    Public unit As String
    Public obs_status As String
    Public decimalnumbers As Integer
End Class

Public Class WorldBankIndicatorsInfo
    Public location As Long = -1
    Public parent As Integer = -1
    Public indicatorId As String
    Public indicatorName As String
    Public indicatorSourceId As String
    Public indicatorNote As String
    Public indicatorSourceOrg As String
End Class
