''' <summary>
''' Describes a tag group by its id, description and sort field, and whether its tags go in the add
''' filter. New groups start with isLoaded False.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class WorldBankTagGroupInfo
    Public tagGroupId As String
    Public tagGroupDescription As String
    Public tagSortField As String
    Public includeTagInAddFilter As Boolean
    Public isLoaded As Boolean
    Public Sub New(ByVal id As String, ByVal description As String, ByVal sortField As String, ByVal includeInAddFilter As Boolean)
        tagGroupId = id
        tagGroupDescription = description
        tagSortField = sortField
        includeTagInAddFilter = includeInAddFilter

        isLoaded = False
    End Sub

End Class
