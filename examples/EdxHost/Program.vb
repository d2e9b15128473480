' Example host: does EViews' part in loading EdxWorldBank, and no more. It creates the database
' manager from its ProgId, opens databases and calls them through the EDX interfaces.
'   attributes "<client info>" | ids | read "<db>" "<id>" | attrs "<db>" "<id>"
'   search "<db>" "<pattern>" | browse "<db>"
Imports System.Runtime.InteropServices
Imports EViewsEdx

''' <summary>
''' Shared by Main, PrintObject and PrintSearch, so the browser's event handler walks the selection
''' of the same open database; it stays Nothing for the attributes and ids commands, which open no
''' database.
''' </summary>
Module Program

    Private db As IDatabase

    ''' <summary>
    ''' Only a COMException from an EDX call becomes exit code 1 with its message printed; any other
    ''' exception is not caught here.
    ''' </summary>
    Function Main(args As String()) As Integer
        Try
            ' The manager is created late-bound from its ProgId, so the component must be
            ' registered for COM; the object is then used through IDatabaseManager.
            Dim manager As IDatabaseManager = CreateObject("EdxWorldBank.DatabaseManager")
            If args(0) = "attributes" Then
                Console.WriteLine(manager.GetAttributes(args(1)))
            ElseIf args(0) = "ids" Then
                ' Each row of the two-dimensional result describes one database; columns 0 and 2
                ' are printed, separated by a tab.
                Dim ids As String(,) = manager.GetDatabaseIds(Nothing, Nothing, Nothing)
                For row = 0 To ids.GetUpperBound(0)
                    Console.WriteLine(ids(row, 0) & vbTab & ids(row, 2))
                Next
            Else
                ' Every other command needs an open database, named by args(1), and opens it
                ' existing and read-only, since the host never writes.
                db = manager.OpenDb(args(1), OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnlyMode, Nothing, Nothing, Nothing)
                Console.WriteLine("opened " & db.GetSource())
                Select Case args(0)
                    Case "read"
                        PrintObject(args(2))
                    Case "attrs"
                        Dim attr As Object = Nothing
                        db.ReadObjectAttributes(args(2), Nothing, attr)
                        PrintAttributes(attr)
                    Case "search"
                        ' The search asks for the name attribute of each match; PrintSearch then
                        ' drains the matches with SearchNext, and SearchAbort ends the search.
                        db.SearchByAttributes(args(2), "name")
                        PrintSearch(False)
                        db.SearchAbort()
                    Case "browse"
                        ' The returned object is used as a WinForms control; Application.Run
                        ' blocks until its window closes, so db.Close runs only after browsing
                        ' ends.
                        Dim browser As Control = db.SearchByBrowser(Nothing, Nothing)
                        ' EViews sinks the control's BrowserEvent through IDatabaseBrowserEvents.
                        Dim ev = browser.GetType().GetEvent("BrowserEvent")
                        ' The handler is bound by reflection to whatever BrowserEvent the
                        ' control's runtime type declares, with a new BrowserEvents instance as
                        ' target.
                        ev.AddEventHandler(browser, [Delegate].CreateDelegate(ev.EventHandlerType, New BrowserEvents(), "BrowserEvent"))
                        Dim window As New Form With {.Text = "World Bank", .Width = 480, .Height = 420}
                        browser.Dock = DockStyle.Fill
                        window.Controls.Add(browser)
                        Application.Run(window)
                End Select
                db.Close()
            End If
            Return 0
        Catch ex As COMException
            Console.WriteLine("error: " & ex.Message)
            Return 1
        End Try
    End Function

    Sub PrintAttributes(attr As Object)
        If attr Is Nothing Then Return ' ReadObjectAttributes leaves it so for a series with no observations
        ' attr is a two-column array indexed (row, column), with the name in column 0 and the
        ' value in column 1; rows whose name is Nothing are skipped.
        For row = 0 To attr.GetUpperBound(0)
            If attr(row, 0) IsNot Nothing Then Console.WriteLine(attr(row, 0) & "=" & attr(row, 1))
        Next
    End Sub

    Sub PrintObject(objectId As String)
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' ids and vals come back as parallel arrays, and each observation prints as its id and
        ' value; the loop relies on ReadObject filling ids.
        db.ReadObject(objectId, Nothing, attr, vals, ids)
        Console.WriteLine(objectId)
        PrintAttributes(attr)
        For k = 0 To ids.Length - 1
            Console.WriteLine(ids(k) & vbTab & vals(k))
        Next
    End Sub

    ''' <summary>
    ''' Walks the search or browser selection with SearchNext; returns the object ids.
    ''' </summary>
    Function PrintSearch(read As Boolean) As String
        Dim names As String = ""
        Dim objectId As String = Nothing, attr As Object = Nothing
        ' SearchNext fills objectId and attr by reference and returns False when the selection is
        ' exhausted; the result collects each id followed by a line feed, for example "A" & vbLf &
        ' "B" & vbLf for two objects.
        While db.SearchNext(objectId, attr)
            names &= objectId & vbLf
            If read Then
                PrintObject(objectId)
            Else
                Console.WriteLine(objectId)
                PrintAttributes(attr)
            End If
        End While
        Return names
    End Function

    Class BrowserEvents
        Implements EViewsEdxNet.IDatabaseBrowserEvents

        Public Sub BrowserEvent(commandId As MessageId, commandArgs As Object, ByRef Result As Object) Implements EViewsEdxNet.IDatabaseBrowserEvents.BrowserEvent
            Console.WriteLine("event " & commandId.ToString())
            Select Case commandId
                ' Preview and copy read every selected object in full; the names PrintSearch
                ' returns are not used.
                Case MessageId.PreviewSelected, MessageId.CopySelected
                    PrintSearch(True)
                Case MessageId.DragSelected, MessageId.DragSelectedAsLink
                    ' For a drag, the selected ids, one per line, are printed with their
                    ' attributes and handed back to the control through Result as UTF-8 bytes.
                    Result = Text.Encoding.UTF8.GetBytes(PrintSearch(False))
            End Select
        End Sub
    End Class

End Module
