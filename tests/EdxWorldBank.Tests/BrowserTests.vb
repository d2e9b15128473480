' The category browser a database returns from SearchByBrowser, shown in a window and driven
' through its own event handlers, as a person would.
Imports System.Reflection

''' <summary>
''' xUnit creates a new instance for each test, so each test opens its own database, browser and
''' window, and Dispose closes them.
''' </summary>
Public Class BrowserTests
    Implements IDisposable

    Private ReadOnly db As IDatabase = New ServerDatabaseManager().OpenDb("World Development Indicators", OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnlyMode, Nothing, Nothing, Nothing)
    ''' <summary>
    ''' Field initializers run in declaration order, so db is already open when SearchByBrowser is
    ''' called on it.
    ''' </summary>
    Private ReadOnly browser As CategoryBrowserControl = db.SearchByBrowser(Nothing, Nothing)
    Private ReadOnly window As New Form
    ' What the host received: each event with the objects it read from the selection.
    Private ReadOnly received As New List(Of String)

    Public Sub New()
        ' The handler is attached before the window is shown, so an event raised as the control
        ' first appears is recorded; the first test expects exactly HideDbWin from this.
        AddHandler browser.BrowserEvent, AddressOf OnBrowserEvent
        window.Controls.Add(browser)
        window.Show()
        ' Pending messages run here so the control has built its first view before any test reads
        ' its items.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        window.Dispose()
        db.Close()
    End Sub

    ' As the host does: walk the selection with SearchNext and read each object.
    Private Sub OnBrowserEvent(commandId As MessageId, commandArgs As Object, ByRef result As Object)
        Dim objectId As String = Nothing, attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        received.Add(commandId.ToString())
        If commandId = MessageId.HideDbWin Then Return
        While db.SearchNext(objectId, attr)
            db.ReadObject(objectId, Nothing, attr, vals, ids)
            received.Add(objectId & " " & CStr(ids(0)) & "=" & CStr(vals(0)))
        End While
    End Sub

    Private Function Items() As ListViewItem()
        Return browser.ChildListView.Items.Cast(Of ListViewItem).ToArray()
    End Function

    Private Function Texts() As String()
        Return Items().Select(Function(i) i.Text).ToArray()
    End Function

    Private Sub SelectItem(text As String)
        browser.ChildListView.SelectedItems.Clear()
        ' Clears the selection so exactly one item is selected, the first whose text starts with
        ' the prefix; First throws if none matches, which fails the test.
        Items().First(Function(i) i.Text.StartsWith(text)).Selected = True
    End Sub

    Private Shared Sub Raise(target As Control, handler As String, e As EventArgs)
        ' Invokes the control's non-public On... method by reflection, as real input would, and
        ' then pumps messages so the effects of its handlers are visible.
        target.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {e})
        Application.DoEvents()
    End Sub

    Private Sub Open(text As String)
        SelectItem(text)
        Raise(browser.ChildListView, "OnClick", EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub BrowsesTheIndicatorsPageByPage()
        Assert.Equal({"Countries", "Indicators", "Regions and Income Levels", "Search", "Topics"}, Texts())
        Assert.Equal({"HideDbWin"}, received)
        window.Hide()
        ' The database's private browserStartupCategory is read by reflection; the same number
        ' comes back from GetCategoryParent(100000000) further down.
        Assert.Equal(900000000, db.GetType().GetField("browserStartupCategory", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(db))
        window.Show()
        Open("Indicators")
        ' The first page holds 26 items and the label reads 1/2; page 2 then holds only .. and two
        ' indicators.
        Assert.Equal(26, Items().Length)
        Assert.Equal("1/2", browser.PageNo.Text)
        browser.PageNext.PerformClick()
        Application.DoEvents()
        Assert.Equal({"..", "Mortality rate, under-5 (per 1,000 live births)(SH.DYN.MORT)", "Urban population (% of total population)(SP.URB.TOTL.IN.ZS)"}, Texts())
        Assert.Equal("2/2", browser.PageNo.Text)
        Assert.Equal("900000000", db.GetCategoryParent(100000000))
        ' Opening .. on the indicators page returns to the top level, where Topics is listed
        ' again.
        Open("..")
        Assert.Contains("Topics", Texts())
    End Sub

    <Fact>
    Public Sub ACountryGreysTheIndicatorsItHasNoValueFor()
        Open("Countries")
        Assert.Equal({"..", "Brazil", "France", "Japan", "South Africa", "United Kingdom", "United States"}, Texts())
        Open("South Africa")
        Dim growth = Items().First(Function(i) i.Name = "ZA/SP.POP.GROW")
        Dim population = Items().First(Function(i) i.Name = "ZA/SP.POP.TOTL")
        ' South Africa has no value of SP.POP.GROW (the search test finds it only for BR, GB, JP
        ' and US), so that item is checked and grey, while SP.POP.TOTL is unchecked.
        Assert.Equal({True, False}, {growth.Checked, population.Checked})
        Assert.Equal(Drawing.Color.Gray, growth.ForeColor)
        ' The progress bar is expected hidden once the country's list has loaded.
        Assert.False(browser.ProgressBar1.Visible)
        browser.PageNext.PerformClick()
        SelectItem("..")
        ' Enter on .. goes back up like a click, even after paging on: the country list returns.
        Raise(browser.ChildListView, "OnKeyUp", New KeyEventArgs(Keys.Enter))
        Assert.Contains("United States", Texts())
    End Sub

    <Fact>
    Public Sub AnIndicatorOfATopicListsEachCountrysLatestValue()
        Open("Topics")
        Assert.Equal({"..", "Climate Change", "Economy & Growth", "Health"}, Texts())
        Open("Climate Change")
        Open("Access to electricity")
        ' Items name both the country and the series it points at, and the list includes the East
        ' Asia & Pacific aggregate, Z4.
        Assert.Equal({"..", "Brazil - BR/EG.ELC.ACCS.ZS", "East Asia & Pacific - Z4/EG.ELC.ACCS.ZS", "France - FR/EG.ELC.ACCS.ZS",
                      "South Africa - ZA/EG.ELC.ACCS.ZS", "United Kingdom - GB/EG.ELC.ACCS.ZS"}, Texts())
    End Sub

    <Fact>
    Public Sub TheSearchViewListsTheSourcesMatchingIndicators()
        Open("Search")
        Assert.True(browser.TagTextBox.Visible)
        browser.TagTextBox.Text = "gdp growth"
        ' Enter, character 13, in the tag box runs the search; a single indicator matches "gdp
        ' growth".
        Raise(browser.TagTextBox, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
        Assert.Equal({"..", "GDP growth (annual %)(NY.GDP.MKTP.KD.ZG)"}, Texts())
    End Sub

    <Fact>
    Public Sub HandsTheSelectionToTheHost()
        Open("Countries")
        Open("South Africa")
        SelectItem("Access to electricity")
        Raise(browser.ChildListView, "OnKeyUp", New KeyEventArgs(Keys.Enter))
        browser.CopyToolStripMenuItem.PerformClick()
        ' A left-button press followed by a 10-pixel move with the button held starts a drag,
        ' which reaches the host as DragSelected.
        Raise(browser.ChildListView, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 20, 20, 0))
        Raise(browser.ChildListView, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 30, 20, 0))
        ' Each of the three actions (Enter, the copy menu, the drag) sends one event followed by
        ' the read of the one selected series.
        Assert.Equal({"HideDbWin", "PreviewSelected", "ZA/EG.ELC.ACCS.ZS?frequency=Y 2022=104.9",
                      "CopySelected", "ZA/EG.ELC.ACCS.ZS?frequency=Y 2022=104.9", "DragSelected", "ZA/EG.ELC.ACCS.ZS?frequency=Y 2022=104.9"}, received)
    End Sub

    <Fact>
    Public Sub AnUnavailableSeriesIsNotHandedOn()
        Open("Countries")
        Open("South Africa")
        SelectItem("Population growth")
        ' A double-click on a series South Africa has no value for raises no event, so only the
        ' startup HideDbWin is recorded.
        Raise(browser.ChildListView, "OnDoubleClick", EventArgs.Empty)
        Assert.Equal({"HideDbWin"}, received)
    End Sub

    <Fact>
    Public Sub AddFilterOtherReportsATagTheSourceDoesNotKnow()
        Dim seen As New List(Of String)
        ' The menu click opens modal windows that block the test; this timer, which still ticks
        ' inside their message loops, answers them by typing NoSuchTag into the dialog and closing
        ' the message box.
        Dim answer As New Timer With {.Interval = 200}
        AddHandler answer.Tick,
            Sub()
                For Each shown In Application.OpenForms.Cast(Of Form).ToArray()
                    If TypeOf shown Is InputTagDialog Then
                        seen.Add("InputTagDialog")
                        CType(shown, InputTagDialog).TextBox1.Text = "NoSuchTag"
                        CType(shown, InputTagDialog).OK_Button.PerformClick()
                    ElseIf shown.GetType().Name = "MessageBoxForm" Then
                        ' The message box form's private msgbox_text field is read by reflection
                        ' to record the text it shows.
                        seen.Add(CStr(shown.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(shown)))
                        shown.Close()
                    End If
                Next
            End Sub
        answer.Start()
        ' MakeAddFilterMenu is non-public and called by reflection; the menu is expected to hold
        ' only Other....
        Dim menu As ContextMenuStrip = GetType(CategoryBrowserControl).GetMethod("MakeAddFilterMenu", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(browser, Nothing)
        Assert.Equal({"Other..."}, menu.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        menu.Items(0).PerformClick()
        answer.Stop()
        ' The dialog comes first, and the message box it leads to reports Tag Not Found.
        Assert.Equal({"InputTagDialog", "Tag Not Found"}, seen)
    End Sub

End Class
