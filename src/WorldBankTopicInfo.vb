''' <summary>
''' Holds one topic's id and name as plain public fields.
''' </summary>
Public Class WorldBankTopicInfo
    Public topicId As String
    Public topicName As String
End Class
