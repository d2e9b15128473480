' Stand-in for the EDX interfaces of EViews' interop library: the members that EdxWorldBank
' implements and its example host calls, and no more.
Namespace EViewsEdx

    Public Enum WriteType
        Overwrite
    End Enum

    Public Enum OpenCreateMode
        OpenExisting
    End Enum

    Public Enum ReadWriteMode
        ReadOnlyMode
    End Enum

    Public Enum DbFormat
        Native
    End Enum

    Public Enum MessageId
        HideDbWin
        PreviewSelected
        CopySelected
        DragSelected
        DragSelectedAsLink
    End Enum

    Public Interface IDatabaseManager
        Sub AdjustSearchNamePattern(ByRef objectIdPattern As String)
        Sub Close()
        Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean
        Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean
        Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean
        Function GetAttributes(clientInfo As String) As Object
        Function GetDatabaseIds(server As String, username As String, password As String) As Object
        Function OpenDb(databaseId As String, oc_mode As OpenCreateMode, rw_mode As ReadWriteMode, server As String, username As String, password As String) As IDatabase
        Function ProposeName(ByRef objectId As String, destFormat As DbFormat, destFreqInfo As String) As Boolean
        Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean
        Sub SetPreferences(prefs As String)
    End Interface

    Public Interface IDatabase
        Sub Close()
        Function GetSource() As String
        Sub SetAttributes(attr As Object)
        Sub WriteObject(ByRef objectId As String, attr As Object, vals As Object, ids As Object, overwriteMode As WriteType)
        Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, attr As Object, vals As Object, ids As Object, overwriteMode As WriteType)
        Sub BeginWrite(label As String)
        Sub EndWrite(reserved As Integer)
        Sub CopyObject(srcObjectId As String, ByRef destObjectId As String, Optional overwrite As Boolean = False)
        Sub DeleteObject(objectId As String)
        Sub ReadObject(objectId As String, destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
        Sub ReadObjects(objectIds As Object, destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
        Sub ReadObjectAttributes(objectId As String, destFreqInfo As String, ByRef attr As Object)
        Sub RenameObject(srcObjectId As String, destObjectId As String)
        Function GetAttributes() As Object
        Function GetCommandIds() As Object
        Function DoCommand(commandId As String, args As Object) As Object
        Function SearchByBrowser(browserArgs As Object, ByRef attrNames As String) As Object
        Sub SearchAbort()
        Sub ListObjectAttributes(ByRef attributeList As String, delim As String, ByRef scanForCustom As Boolean)
        Sub SearchByAttributes(searchExpression As String, attrNames As String)
        Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean
        Function GetCategoryParent(categoryId As Integer) As String
        Function GetCategoryLocation(categoryId As Integer) As String
    End Interface

    Public Interface IDatabaseBrowser
        Function EViewsEvent(id As MessageId, commandArgs As Object) As Object
    End Interface

End Namespace

Namespace EViewsEdxNet

    ' The events a browser control raises to its host.
    Public Interface IDatabaseBrowserEvents
        Sub BrowserEvent(commandId As EViewsEdx.MessageId, commandArgs As Object, ByRef Result As Object)
    End Interface

End Namespace
