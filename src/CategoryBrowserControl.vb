' Implements a COM-visible Windows Forms control for browsing a tree of numbered categories and
' named series supplied by an ICategorySource. The menu strip shows the current path and the
' active tag filters, and the list view shows the category's children. Navigation goes through
' LoadCategory, which fills the shared category fields from the source, and then RefreshBrowser,
' which rebuilds the strip and list from those fields. Filter entries in activeTags stay
' index-aligned with the trailing strip items, and each filter or page change flushes the source
' and reloads. Selected series go to the source through PrepareBrowserSelection before the host is
' told through BrowserEvent.
Imports EViewsEdx
Imports EViewsEdxNet
Imports System.Windows.Forms

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach the control
''' only through its implemented interfaces and receive its events through IDatabaseBrowserEvents.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComSourceInterfaces(GetType(EViewsEdxNet.IDatabaseBrowserEvents))>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class CategoryBrowserControl
    Implements IDatabaseBrowser

    ''' <summary>
    ''' Data provider the control depends on for every category, series and tag lookup. Most ByRef
    ''' parameters are outputs that the source fills in for the control to store or display.
    ''' </summary>
    Public Interface ICategorySource
        ''' <summary>
        ''' Fills the parent id, description, a "&gt;"-separated path (RefreshBrowser splits it on
        ''' '&gt;'), parallel child arrays and the total page count for one page of the requested
        ''' category. The returned id becomes currentId, so the source decides which category is
        ''' actually shown. The three series arrays must match in length, because RefreshBrowser
        ''' reads them together by index.
        ''' </summary>
        Function GetCategoryInfo(
            ByVal categoryId As Integer, filterTags() As String,
            searchText As String, TasortOrder As String, ByRef pageNumber As Integer,
            ByRef parentId As Integer, ByRef description As String, ByRef categoryPath As String, ByRef childIds() As Integer,
            ByRef childDescriptions() As String, ByRef childSeriesNames() As String,
            ByRef childSeriesDescriptions() As String, ByRef totalPages As Integer, ByRef childSeriesAvailable As Boolean(),
            ByVal ownerWindow As CategoryBrowserControl) As Integer
        ''' <summary>
        ''' Called by RefreshViewForFilterChange just before every reload caused by a filter or page
        ''' change.
        ''' </summary>
        Sub FlushChildSeries()

        ''' <summary>
        ''' Returns the description and writes the category's parent id into parentId;
        ''' MenuStrip1_ItemClicked relies on this to climb the path one level per call.
        ''' </summary>
        Function GetCategoryDescription(ByVal categoryId As Integer, ByRef parentId As Integer) As String
        Function GetCategoryLink(ByVal categoryId As Integer) As String
        Function GetCategoryUpdateInfo(ByVal categoryId As Integer, ByRef updates() As String) As Boolean
        ''' <summary>
        ''' The activeTags argument receives the ids from GetActiveTagIds, and the found tag ids
        ''' come back in the ArrayList.
        ''' </summary>
        Function GetCategoryTags(ByVal categoryId As Integer, activeTags() As String, ByRef tagIds As ArrayList) As Boolean
        Function GetSeriesUpdateInfo(ByVal seriesId As String, ByRef updates() As String) As Boolean
        Function GetSeriesCategories(ByVal seriesid As String, ByRef categoryIds As ArrayList) As Boolean
        Function GetSeriesRelease(ByVal seriesid As String, ByRef releaseId As Integer) As Boolean
        Function GetSeriesTags(ByVal seriesId As String, ByRef tagIds As ArrayList) As Boolean
        Function GetTagDescription(ByVal tagid As String) As String
        Function GetTagGroupId(tagid As String) As String
        Function GetTagGroupIds(ByVal forAddFilter As Boolean) As String()
        Function GetTagGroupLabel(tagGroupId As String) As String
        ''' <summary>
        ''' Returns up to itemLimit tags of a group and sets limitExceeded when more exist.
        ''' MakeTagMenu passes a filter's disabled tag as requiredItem.
        ''' </summary>
        Function GetTagGroupContents(tagGroupId As String, itemLimit As Integer, ByRef limitExceeded As Boolean, requiredItem As String) As String()
        Function GetTagSiblings(tagId As String, ByRef tagGroupId As String, itemLimit As Integer, ByRef limitExceeded As Boolean, requiredItem As String) As String()

        Sub SaveStartupCategory(ByVal categoryId As Integer)
        Sub SaveRealtime(ByVal realtime As Date)
        Sub SaveSearchText(ByVal realtime As String)
        ''' <summary>
        ''' Every preview, copy or drag first goes through PrepareCurrentSelection, which calls this
        ''' with the selected series names before the matching message is raised to the host.
        ''' </summary>
        Sub PrepareBrowserSelection(ByVal selectedSeriesNames As String(), Optional suffix As String() = Nothing)
        Sub DownloadCategoryContent(ByVal categoryId As Integer)
        Sub PrepareJump(categoryId As Integer)
        ''' <summary>
        ''' Receives the new page whenever PageNext or PagePrev changes it, before the reload runs.
        ''' </summary>
        Sub SetPageNumber(ByVal categoryId As Integer, pageNo As Integer)
        Sub SetPageButtonEnabled(ByVal iNext As Integer, ByVal iPrevious As Integer)
    End Interface

    ''' <summary>
    ''' Set once in the constructor and used without a null check by most handlers.
    ''' </summary>
    Dim source As ICategorySource = Nothing
    Dim sourceSupportsDownloads = False
    ''' <summary>
    ''' Starts as the constructor's startupCategory and is then overwritten by whatever id
    ''' GetCategoryInfo returns.
    ''' </summary>
    Dim currentId As Integer = -1
    ''' <summary>
    ''' A negative value suppresses the ".." row in RefreshBrowser. MenuStrip1_ItemClicked also
    ''' reuses this field as a cursor while walking up the path.
    ''' </summary>
    Dim parentId As Integer = -1
    Dim rootId As Integer = -1
    Dim description As String = Nothing
    Dim path As String = Nothing
    ''' <summary>
    ''' These arrays are filled ByRef by GetCategoryInfo. RefreshBrowser reads their Count, so they
    ''' must have been filled by a successful load before it runs.
    ''' </summary>
    Dim childCategoryIds() As Integer = Nothing
    Dim childCategoryDescriptions() As String = Nothing
    Dim childSeriesNames() As String = Nothing
    Dim childSeriesDescriptions() As String = Nothing
    Dim childSeriesAvailableForCountry() As Boolean = Nothing
    Dim currentSortOrder As String
    ''' <summary>
    ''' One-based page number, mirrored in PageNo.Text as "page/total". LoadCategory parses the page
    ''' back out of that label, so callers change the page by rewriting the label before loading.
    ''' </summary>
    Dim pageNumber As Integer = -1

    Dim totalPages As Integer = 1
    Dim countries() As String
    ''' <summary>
    ''' ActiveTagInfo entries in the same order as the last activeTags.Count items of MenuStrip1.
    ''' Strip index = Items.Count - activeTags.Count + filter index.
    ''' </summary>
    Dim activeTags As ArrayList
    ''' <summary>
    ''' Filter index recorded when a filter item on the strip is clicked. The drop-down handlers use
    ''' it to find their filter, because the top-level click always comes before a drop-down choice.
    ''' </summary>
    Dim lastTagClicked As Integer = -1
    ''' <summary>
    ''' Stack of BreadCrumb entries pushed before a jump and popped by the "^" strip item.
    ''' </summary>
    Dim navigationBreadCrumbs As ArrayList = Nothing

    ''' <summary>
    ''' Cap passed to GetTagGroupContents when a filter drop-down is built; tags beyond it are
    ''' reached through the "More..." entry.
    ''' </summary>
    Private Const MenuItemLimit = 25

    ''' <summary>
    ''' One active filter. An empty tagId means the filter is disabled or its group was added with
    ''' no tag chosen; only entries with a tagId reach the source. disabledTagId keeps a disabled
    ''' tag so it can be offered again.
    ''' </summary>
    Private Class ActiveTagInfo
        Friend tagId As String
        Friend tagGroupId As String
        Friend tagLabel As String
        Friend disabledTagId As String
    End Class
    ''' <summary>
    ''' Saved browsing position: category, search text and the name of the first selected list item.
    ''' </summary>
    Private Class BreadCrumb
        Friend categoryId As Integer
        Friend searchText As String
        Friend selectedItemName As String
    End Class


    ''' <summary>
    ''' Recorded on mouse down; used by the click handler to ignore right-button drags and by the
    ''' move handler as the drag start point.
    ''' </summary>
    Private lastClickButton As MouseButtons
    Private lastClickLocation As Point


    ''' <summary>
    ''' Drag state: 2 after a mouse press, 1 once a drag has started from that press, 0 after
    ''' release. A drag can therefore start only once per press.
    ''' </summary>
    Private DragInitialized As Integer = 0


    ''' <summary>
    ''' Result is ByRef so that a host handler can hand a value back; SendMessage returns it to the
    ''' caller.
    ''' </summary>
    Public Event BrowserEvent(ByVal commandId As MessageId, ByVal commandArgs As Object, ByRef Result As Object)

    ''' <summary>
    ''' Ordering for ChildListView: the ".." row first, then category rows (numeric names) by text,
    ''' then series rows either by text or by their current position.
    ''' </summary>
    Public Class CategoryBrowserItemComparer
        Implements IComparer
        Public preserveSeriesOrder

        Public Sub New(_preserveSeriesOrder As Boolean)

            preserveSeriesOrder = _preserveSeriesOrder

        End Sub

        Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare

            Dim iCompOrder As ListViewItem = CType(x, ListViewItem)
            Dim jCompOrder As ListViewItem = CType(y, ListViewItem)

            ' These checks run first so that the parent row stays on top whatever the other item
            ' is.
            If iCompOrder.Name = ".." Then Return -1
            If jCompOrder.Name = ".." Then Return 1


            ' Category rows are named with their numeric id and series rows with their series
            ' name, so IsNumeric on Name separates the two kinds.
            If IsNumeric(iCompOrder.Name) And IsNumeric(jCompOrder.Name) Then

                ' Text comparison ignores case, so "apple" sorts before "Banana" (StrComp returns
                ' -1).
                Return StrComp(iCompOrder.Text, jCompOrder.Text, CompareMethod.Text)

            ElseIf IsNumeric(iCompOrder.Name) And Not IsNumeric(jCompOrder.Name) Then

                Return -1

            ElseIf IsNumeric(jCompOrder.Name) And Not IsNumeric(iCompOrder.Name) Then

                Return 1

            End If

            If preserveSeriesOrder Then

                ' Keeps series in the order they currently hold in the list rather than sorting
                ' them by text.
                If iCompOrder.Index < jCompOrder.Index Then

                    Return -1

                ElseIf iCompOrder.Index > jCompOrder.Index Then

                    Return 1
                Else

                    Return 0
                End If


            Else

                Return StrComp(iCompOrder.Text, jCompOrder.Text, CompareMethod.Text)

            End If

        End Function
    End Class

    ''' <summary>
    ''' Pushes the current position before a jump to another category, so that pickupBreadCrumb can
    ''' return to it and reselect the same item.
    ''' </summary>
    Sub dropBreadCrumb()

        Dim b As New BreadCrumb
        b.categoryId = currentId
        b.searchText = TagTextBox.Text

        If ChildListView.SelectedItems.Count > 0 Then

            b.selectedItemName = ChildListView.SelectedItems(0).Name
        End If
        navigationBreadCrumbs.Add(b)

    End Sub
    ''' <summary>
    ''' Pops the latest breadcrumb and reloads it. Does nothing when the stack is empty.
    ''' </summary>
    Sub pickupBreadCrumb()

        If navigationBreadCrumbs.Count > 0 Then

            Dim b As BreadCrumb = navigationBreadCrumbs(navigationBreadCrumbs.Count - 1)

            navigationBreadCrumbs.RemoveAt(navigationBreadCrumbs.Count - 1)
            ' The search text is restored before the reload, because LoadCategory sends
            ' TagTextBox.Text to the source.
            TagTextBox.Text = b.searchText

            LoadCategory(b.categoryId, b.selectedItemName)

        End If

    End Sub
    ''' <summary>
    ''' The startup category defaults to -1, and the first LoadCategory hands that value to the
    ''' source, whose reply picks the real category.
    ''' </summary>
    Public Sub New(ByVal dataSource As ICategorySource, Optional startupCategory As Integer = -1, Optional enableDownloads As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        source = dataSource
        ' Seeds the label as "1/1". LoadCategory parses the page from this label, so it must hold
        ' a number and a slash before the first load.
        pageNumber = 1
        PageNo.Text = pageNumber & "/" & Me.totalPages

        currentId = startupCategory
        sourceSupportsDownloads = enableDownloads

        ' Both lists are created here because the load, refresh and click handlers use them
        ' without null checks.
        navigationBreadCrumbs = New ArrayList


        Me.activeTags = New ArrayList

    End Sub

    ''' <summary>
    ''' Loads the startup category, queries the source for category 200000000 without changing the
    ''' display, tells the host HideDbWin, and arms Timer1 to focus the list once.
    ''' </summary>
    Private Sub CategoryBrowserControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        LoadCategory(currentId)
        LoadCountries(200000000)
        SendMessage(MessageId.HideDbWin)

        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Runs whenever the control is shown or hidden, so the source can reopen at the category last
    ''' on display.
    ''' </summary>
    Private Sub CategoryBrowserControl_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged

        ' Save the currently displayed category.

        source.SaveStartupCategory(currentId)

    End Sub
    Private Function MatchesSearchText(text As String, wordList As String) As Boolean

        If Len(wordList) > 0 Then

            ' See if text contains every sequence of characters in wordList.

            Dim str As String = StrConv(text, VbStrConv.Uppercase)
            Dim n As Integer = Len(str)

            For Each word As String In StrConv(wordList, VbStrConv.Uppercase).Split(" "c)

                Dim nstart As Integer = str.IndexOf(word)

                If nstart < 0 Then

                    ' Word not found.
                    Return False
                End If

                Dim memberLength As Integer = Len(word)

                If (nstart + memberLength) < n Then

                    If str.Chars(nstart + memberLength) <> " "c Then

                        ' No word boundary after the last char.

                        Return False

                    End If

                End If
            Next

        End If

        ' All words found in sequence.

        Return True

    End Function

    ''' <summary>
    ''' Builds a filter title for a chosen tag, for example "gdp growth" becomes "#Gdp Growth". A
    ''' leading "#" marks an enabled tag, and a leading "&lt;" marks a group label.
    ''' </summary>
    Private Function MakeTagMenuText(tagId As String) As String

        Return "#" & StrConv(tagId, VbStrConv.ProperCase)

    End Function
    ''' <summary>
    ''' Drops the first character, turning "#Gdp Growth" back into "Gdp Growth" for reinsertion into
    ''' a drop-down.
    ''' </summary>
    Private Function UnmakeTagMenuText(tagMenuText As String) As String

        Return Mid(tagMenuText, 2)


    End Function
    ''' <summary>
    ''' A group label in angle brackets, such as "&lt;Frequency&gt;", marks a disabled filter or a
    ''' filter with no tag chosen; the handlers test for the leading "&lt;".
    ''' </summary>
    Private Function MakeTagGroupMenuText(tagGroupLabel As String) As String

        Return "<" & StrConv(tagGroupLabel, VbStrConv.ProperCase) & ">"

    End Function
    ''' <summary>
    ''' Builds one top-level filter item for the strip. The title shows the tag or group label. The
    ''' drop-down lists the group's other tags, adds "More..." when the source reports more than
    ''' itemLimit, and ends with Disable and Remove entries.
    ''' </summary>
    Private Function MakeTagMenu(taginfo As ActiveTagInfo, itemLimit As Integer) As ToolStripMenuItem

        Dim item As New ToolStripMenuItem

        If Len(taginfo.tagId) > 0 Then

            ' Individual tag.
            item.Text = MakeTagMenuText(taginfo.tagId)

        Else
            ' General tag or disabled filter - either way display the label (tag group).
            item.Text = MakeTagGroupMenuText(taginfo.tagLabel)

        End If

        ' The "gen" group gets no list of siblings; its drop-down offers only a previously
        ' disabled tag, if there is one.
        If taginfo.tagGroupId <> "gen" Then
            ' Build the submenu for the tag group unless it's general.

            Dim limitExceeded As Boolean = False
            ' The filter's disabled tag is passed as the required item to the source.
            Dim siblingTags() As String = source.GetTagGroupContents(taginfo.tagGroupId, itemLimit, limitExceeded, taginfo.disabledTagId)
            For Each tag As String In siblingTags

                ' The tag currently in the title is left out, so it is not offered twice.
                If tag <> taginfo.tagId Then
                    ' Don't duplicate current item.

                    Dim tagLabel As String = StrConv(tag, VbStrConv.ProperCase)
                    ' A sibling click reaches TagMenu_SiblingClicked, which finds its filter
                    ' through lastTagClicked.
                    Dim tagItem = item.DropDownItems.Add(tagLabel, Nothing, AddressOf TagMenu_SiblingClicked)
                    tagItem.ToolTipText = source.GetTagDescription(tag)

                End If

            Next

            If limitExceeded Then

                item.DropDownItems.Add("More...", Nothing, AddressOf TagMenu_MoreClicked)

            End If

        Else

            ' Manage selection of Disabled Filters.

            If Len(taginfo.tagId) = 0 And Len(taginfo.disabledTagId) > 0 Then

                ' Offers the disabled tag again, so choosing it re-enables the filter through
                ' TagMenu_SiblingClicked.
                Dim tagLabel As String = StrConv(taginfo.disabledTagId, VbStrConv.ProperCase)
                Dim tagItem = item.DropDownItems.Add(tagLabel, Nothing, AddressOf TagMenu_SiblingClicked)
                tagItem.ToolTipText = source.GetTagDescription(taginfo.disabledTagId)


            End If


        End If

        ' Add final "Drop tag" option in drop down menu.

        If item.DropDownItems.Count > 0 Then

            item.DropDownItems.Add("-", Nothing, Nothing)

        End If
        item.DropDownItems.Add("Disable filter", Nothing, AddressOf TagMenu_DisableTagClicked)
        item.DropDownItems.Add("Remove filter", Nothing, AddressOf TagMenu_DropTagClicked)

        Return item

    End Function

    ''' <summary>
    ''' Get all import tags currently activated for filtering.
    ''' </summary>
    Public Function GetActiveTagIds() As String()

        Dim activetag As ActiveTagInfo
        Dim a As Integer = 0
        For Each activetag In activeTags
            If Len(activetag.tagId) > 0 Then a = a + 1
        Next
        Dim res(a - 1) As String
        a = 0
        For Each activetag In activeTags
            If Len(activetag.tagId) > 0 Then

                res(a) = activetag.tagId
                a = a + 1
            End If
        Next

        Return res

    End Function
    ''' <summary>
    ''' Rebuilds the whole display from the fields that LoadCategory filled. The strip gets an
    ''' optional "^" breadcrumb item, one item per path element and one item per active filter; the
    ''' list gets the ".." row, child categories and series. It then sorts, reselects targetItem and
    ''' sets the paging buttons.
    ''' </summary>
    Sub RefreshBrowser(Optional targetItem As String = Nothing, Optional previousCategoryId As Integer = -1)

        ' Refresh the display.

        MenuStrip1.CanOverflow = True
        MenuStrip1.LayoutStyle = ToolStripLayoutStyle.Flow

        ' Empty menu strip.

        MenuStrip1.Items.Clear()
        ' A path such as "All > Money > Rates" gives three strip items: "All >", "Money >" and
        ' "Rates". MenuStrip1_ItemClicked later turns a clicked item's position back into a number
        ' of levels to climb.
        Dim elts() As String = path.Split(">")


        Dim rootLabel As String

        ' The "^" item always sits at index 0, which is how MenuStrip1_ItemClicked recognizes a
        ' back click.
        If navigationBreadCrumbs.Count > 0 Then

            ' Add breadcrumb trail first

            Dim breadCrumbsMenu = New Windows.Forms.ToolStripMenuItem("^")
            MenuStrip1.Items.Add(breadCrumbsMenu)

        End If

        rootLabel = elts(0).Trim
        Dim labelItem = New Windows.Forms.ToolStripMenuItem
        labelItem.Text = rootLabel
        If elts.Count > 1 Then labelItem.Text &= " >"


        For n As Integer = 0 To elts.Count - 1

            Dim label As String = elts(n).Trim
            ' Add cascading '>'
            If n < elts.Count - 1 Then label &= " >"
            Dim item = MenuStrip1.Items.Add(label)
            item.Overflow = ToolStripItemOverflow.AsNeeded

        Next

        ' Filters are added last, which keeps them in the final activeTags.Count strip positions
        ' that the filter handlers compute.
        If activeTags.Count > 0 Then

            ' Add active filters to menu

            Dim showAddFilter As Boolean = True

            For Each activetag As ActiveTagInfo In activeTags


                Dim menuitem = MakeTagMenu(activetag, MenuItemLimit)
                Dim itemIndex As Integer = MenuStrip1.Items.Add(menuitem)

            Next

        End If

        ' Clear also removes the columns, so the single column, titled with the path, is recreated
        ' on each refresh.
        ChildListView.Clear()

        Dim col As New ColumnHeader()
        col.Name = "name"
        col.Text = path
        ChildListView.Columns.Add(col)

        ChildListView.View = Windows.Forms.View.Details
        ChildListView.ShowItemToolTips = True
        ChildListView.Sorting = SortOrder.None

        ' i tracks the index of the row just added, because Items.Add appends to the end before
        ' any sorting.
        Dim i As Integer = 0

        ' The ".." name is what the comparer and the click handlers test to recognize the parent
        ' row.
        If parentId >= 0 Then
            ' Populate parent category item.
            ChildListView.Items.Add("..", "..", 0)
            ChildListView.Items(i).ToolTipText = Nothing
            i = i + 1

        End If
        For k = 0 To childCategoryIds.Count - 1

            ' Populate child categories.
            ChildListView.Items.Add(CStr(childCategoryIds(k)), childCategoryDescriptions(k), 0)
            ChildListView.Items(i).ToolTipText = Nothing
            i = i + 1

        Next
        For k = 0 To childSeriesNames.Count - 1

            ' Populate series items.

            Dim seriesDescription = childSeriesDescriptions(k)
            Dim seriesAvailable = childSeriesAvailableForCountry(k)
            ChildListView.Items.Add(childSeriesNames(k), seriesDescription, 1)
            ChildListView.Items(i).ToolTipText = childSeriesNames(k)
            ' Unavailable series are greyed out and marked Checked. GetSelectedSeriesIds skips
            ' checked rows, so these series are never passed to the source.
            If Not seriesAvailable Then

                ChildListView.Items(i).ForeColor = Color.Gray
                ChildListView.Items(i).Checked = True
                ChildListView.Items(i).Selected = False
                ChildListView.Items(i).ToolTipText = childSeriesNames(k) & " not available for this country"

            End If
            i = i + 1

        Next

        ' Sort child items

        currentSortOrder = "Description"
        ' With the order set to "Description", the comparer receives False and sorts series rows
        ' by text.
        ChildListView.ListViewItemSorter = New CategoryBrowserItemComparer(currentSortOrder <> "Description")
        ChildListView.Sorting = SortOrder.Ascending
        ChildListView.Sort()

        ChildListView.Focus()

        Dim selectedItem As Boolean = False

        ' targetItem names the row to reselect, for example the child category just left when
        ' moving up to its parent.
        If Len(targetItem) > 0 Then

            Dim items = ChildListView.Items.Find(targetItem, False)
            If items IsNot Nothing And items.Count > 0 Then

                items(0).Selected = True

                selectedItem = True
                Dim idx = ChildListView.SelectedIndices(0)
                ' Near the top the row is scrolled into view directly; further down, the view is
                ' scrolled eight rows past it, clamped to the last row, so that rows below it
                ' show. For index 30 of 40 rows the view scrolls to row 38; for index 35 it clamps
                ' to row 39.
                If idx < 19 Then
                    ChildListView.EnsureVisible(idx)
                Else
                    Dim nextIdx As Integer = idx + 8
                    If nextIdx >= ChildListView.Items.Count Then nextIdx = ChildListView.Items.Count - 1
                    ChildListView.EnsureVisible(nextIdx)

                End If

            End If

        End If

        ' The search panel and text box are shown only while category 300000000 is displayed. On
        ' arriving there from another category with an empty box and no reselected row, the box is
        ' selected, Timer2 is stopped and focus moves to the box.
        If currentId = 300000000 Then
            FlowLayoutPanel2.Visible = True
            TagTextBox.Visible = True
            If Not selectedItem Then
                If Len(TagTextBox.Text) = 0 And currentId <> previousCategoryId Then
                    TagTextBox.SelectAll()
                    Timer2.Enabled = False
                End If
                TagTextBox.Focus()

            End If

            ChildListView.Refresh()

        Else
            FlowLayoutPanel2.Visible = False
            TagTextBox.Visible = False


        End If
        ChildListView.AutoResizeColumns(ColumnHeaderAutoResizeStyle.None)

        ' Setting the width first and then sizing the column to its content fits the column to the
        ' descriptions now in the list.
        ChildListView.Columns(0).Width = 100
        ChildListView.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
        ChildListView.ContextMenuStrip = ContextMenuStrip1

        Dim itemCount As Integer = ChildListView.Items.Count

        ' Example: at 2/3 both paging buttons are enabled, at 3/3 only Previous is enabled, and
        ' with a single page neither is.
        If totalPages > 1 And pageNumber > 1 Then
            PagePrev.Enabled = True
        Else
            PagePrev.Enabled = False

        End If
        If totalPages > 1 And pageNumber < totalPages Then
            PageNext.Enabled = True
        Else
            PageNext.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' Reads the page from the PageNo label, asks the source for that page with the active tags,
    ''' search text and sort order, and stores the reply in the shared fields. On a COMException it
    ''' shows the message and returns, leaving the fields and the display as they were. Callers that
    ''' need page 1 rewrite the label before calling.
    ''' </summary>
    Sub LoadCategory(ByVal categoryId As Integer, Optional targetItem As String = Nothing)

        ' The previous id is kept so that RefreshBrowser can tell whether the category actually
        ' changed.
        Dim oldCategoryId As Integer = currentId
        Me.Cursor = Cursors.WaitCursor

        currentSortOrder = "Description"
        ' The order sent to the source here ends up as "Most Popular"; RefreshBrowser sets it back
        ' to "Description" for sorting the list.
        If currentSortOrder = "Description" Then currentSortOrder = "Most Popular"

        ' Takes the text before the last slash, so "3/7" gives page 3.
        Dim slashIndex As Integer = PageNo.Text.LastIndexOf("/")
        pageNumber = CInt(PageNo.Text.Substring(0, slashIndex))

        ' If the page is beyond the last known total, the source is not queried and the current
        ' fields are simply redrawn.
        If pageNumber <= totalPages Then

            Try

                Dim appliedTags As String() = GetActiveTagIds()


                ' The source's returned id becomes currentId, and its parent, path, children and
                ' page count overwrite the fields directly through ByRef.
                currentId = source.GetCategoryInfo(categoryId, appliedTags, TagTextBox.Text, currentSortOrder, pageNumber,
        parentId, description, path, childCategoryIds, childCategoryDescriptions,
        childSeriesNames, childSeriesDescriptions, Me.totalPages, childSeriesAvailableForCountry, Me)

            Catch ex As System.Runtime.InteropServices.COMException

                Me.Cursor = Cursors.Default

                Dim msg = "Error: " & ex.Message
                MsgBox(msg, MsgBoxStyle.Exclamation)

                Exit Sub

            End Try

        End If

        Me.totalPages = totalPages

        ' Set page Number in the program 

        PageNo.Text = pageNumber & "/" & totalPages

        ' Refreshing only after the cursor is restored means a failed query, which exits above,
        ' never redraws.
        Me.Cursor = Cursors.Default

        RefreshBrowser(targetItem, oldCategoryId)
    End Sub


    ''' <summary>
    ''' Queries the source for the given category with the current tags, search text and page, using
    ''' local variables for the reply. Errors are reported the same way as in LoadCategory.
    ''' </summary>
    Sub LoadCountries(ByVal categoryId As Integer)

        ' The countries are cached in the source only. These locals take the reply, so the category
        ' on show keeps its id, parent, path, children and page count.
        Dim currentId, parentId, countriesPages As Integer, description, path As String, childCategoryIds() As Integer,
            childCategoryDescriptions(), childSeriesNames(), childSeriesDescriptions() As String, childSeriesAvailableForCountry() As Boolean
        ' Updates the pageNumber field from the label, just as LoadCategory does.
        Dim slashIndex As Integer = PageNo.Text.LastIndexOf("/")
        pageNumber = CInt(PageNo.Text.Substring(0, slashIndex))

        If pageNumber <= totalPages Then

            Try

                Dim appliedTags As String() = GetActiveTagIds()
                currentId = source.GetCategoryInfo(categoryId, appliedTags, TagTextBox.Text, currentSortOrder, pageNumber,
        parentId, description, path, childCategoryIds, childCategoryDescriptions,
        childSeriesNames, childSeriesDescriptions, countriesPages, childSeriesAvailableForCountry, Me)

            Catch ex As System.Runtime.InteropServices.COMException

                Me.Cursor = Cursors.Default

                Dim msg = "Error: " & ex.Message
                MsgBox(msg, MsgBoxStyle.Exclamation)

                Exit Sub

            End Try

        End If

        Me.totalPages = totalPages
    End Sub


    ''' <summary>
    ''' A click is ignored only when a drag is in progress and the press was made with the right
    ''' button, so a right-button drag does not also navigate. Clicking ".." or a category opens it
    ''' on page 1; clicking a series does nothing here.
    ''' </summary>
    Private Sub ChildListView_Click(sender As Object, e As EventArgs) Handles ChildListView.Click

        ' Navigate to the selected item.

        If (DragInitialized = 0) Or (lastClickButton <> Windows.Forms.MouseButtons.Right) Then

            If ChildListView.SelectedItems.Count > 0 Then

                Dim item As ListViewItem = ChildListView.SelectedItems(0)

                Select Case item.Name

                    Case ".."

                        pageNumber = 1
                        PageNo.Text = pageNumber & "/" & totalPages

                        ' currentId is passed as the target item, and since category rows are
                        ' named with their id, the child just left is reselected in the parent.
                        LoadCategory(parentId, Me.currentId)


                    Case Else

                        If IsNumeric(item.Name) Then

                            ' Child category, from its first page
                            pageNumber = 1
                            PageNo.Text = pageNumber & "/" & totalPages
                            LoadCategory(CInt(item.Name))

                        Else

                            ' Child series

                        End If

                End Select

            End If

        End If

    End Sub

    ''' <summary>
    ''' Only series rows react to a double-click: they are handed to the source and a preview is
    ''' requested from the host.
    ''' </summary>
    Private Sub ChildListView_DoubleClick(sender As Object, e As EventArgs) Handles ChildListView.DoubleClick

        If ChildListView.SelectedItems.Count > 0 Then

            Dim item As ListViewItem = ChildListView.SelectedItems(0)

            Select Case item.Name

                Case ".."

                Case Else

                    If IsNumeric(item.Name) Then


                    Else

                        ' Child series

                        If PrepareCurrentSelection() Then
                            SendMessage(MessageId.PreviewSelected)
                        End If

                    End If

            End Select

        End If


    End Sub

    ''' <summary>
    ''' Raises BrowserEvent synchronously and returns whatever the host stored in Result, or Nothing
    ''' if no handler set it.
    ''' </summary>
    Private Function SendMessage(
      ByVal commandId As MessageId,
      Optional ByVal commandArgs As Object = Nothing) As Object

        Dim result As Object = Nothing
        RaiseEvent BrowserEvent(commandId, commandArgs, result)
        Return result

    End Function
    ''' <summary>
    ''' Returns Nothing for every message id.
    ''' </summary>
    Public Function EViewsEvent(id As MessageId, commandArgs As Object) As Object Implements IDatabaseBrowser.EViewsEvent

        Return Nothing
    End Function

    ''' <summary>
    ''' Every strip click resets the page to 1. The clicked position then decides the action: index
    ''' 0 with breadcrumbs goes back; any of the last activeTags.Count items only records
    ''' lastTagClicked for the drop-down that follows; any other item is a path element to climb to.
    ''' </summary>
    Private Sub MenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles MenuStrip1.ItemClicked

        pageNumber = 1
        PageNo.Text = pageNumber & "/" & totalPages

        Dim item As ToolStripMenuItem = e.ClickedItem
        Dim n As Integer = MenuStrip1.Items.IndexOf(item)

        If navigationBreadCrumbs.Count > 0 And n = 0 Then

            pickupBreadCrumb()


        ElseIf n >= (MenuStrip1.Items.Count - activeTags.Count) Then


            Dim activeTagMenuShift = MenuStrip1.Items.Count - activeTags.Count


            Me.lastTagClicked = n - activeTagMenuShift

        Else

            ' rLev is how many levels above the current category the clicked path item lies. With
            ' items "All >", "Money >" and "Rates" and no filters, clicking "All >" gives 3 - 1 -
            ' 0 - 0 = 2, clicking "Money >" gives 1, and clicking "Rates" gives 0, which does
            ' nothing.
            Dim rLev As Integer = MenuStrip1.Items.Count - 1 - activeTags.Count - n

            If rLev > 0 Then

                ' Jump to path item.
                Dim tmp As Integer = currentId
                ' Each pass moves one level up: tmp keeps the level just left, so that it can be
                ' reselected, and parentId becomes that level's parent. With rLev 1 the loop does
                ' not run and the current parent is loaded with the current id as target.
                For i = 1 To rLev - 1
                    tmp = parentId

                    source.GetCategoryDescription(parentId, parentId)

                Next

                LoadCategory(parentId, tmp)

            End If

        End If

    End Sub


    ''' <summary>
    ''' Adds tagId as a filter and returns False if that exact id is already active. In a group
    ''' other than "gen" that already has a filter, the new tag replaces that filter's tag and its
    ''' strip item is updated in place. Otherwise a new entry and strip item are appended. The
    ''' caller must reload.
    ''' </summary>
    Private Function AddActiveTag(ByVal tagId As String) As Boolean

        ' Don't add if already active.

        Dim activetag As ActiveTagInfo


        For Each activetag In activeTags
            If activetag.tagId = tagId Then Return False
        Next



        ' Determine if it's in the same tag group as an existing one.

        Dim tagGroupId = source.GetTagGroupId(tagId)
        Dim tagGroupLabel = source.GetTagGroupLabel(tagGroupId) ' In case we have to add it to the menu.

        Dim tagGroupAlreadyActive As Boolean = False
        Dim tagGroupTagIndex As Integer = 0

        If tagGroupId <> "gen" Then

            Dim i As Integer

            For i = 0 To activeTags.Count - 1
                activetag = activeTags(i)
                If activetag.tagGroupId = tagGroupId Then
                    tagGroupAlreadyActive = True
                    Exit For
                End If
            Next

            ' After the loop, i is the index of the matching filter, or activeTags.Count if none
            ' matched; it is used only when a match was found.
            tagGroupTagIndex = i

        End If
        If tagGroupAlreadyActive Then

            ' The group's strip item sits at Items.Count - activeTags.Count + its filter index.
            Dim tagItem As ToolStripMenuItem = MenuStrip1.Items(MenuStrip1.Items.Count - activeTags.Count + tagGroupTagIndex)
            ' A title starting with "<" is a group label, not a tag, so it is not put back into
            ' the drop-down.
            Dim wasDisabledFilter As Boolean = Microsoft.VisualBasic.Left(tagItem.Text, 1) = "<"
            Dim prevSelectionMenuText As String = UnmakeTagMenuText(tagItem.Text)

            tagItem.Text = MakeTagMenuText(tagId)

            If Not wasDisabledFilter Then


                ' Remove added tag menu item from drop down children.

                Dim toolName = StrConv(tagId, VbStrConv.ProperCase)

                ' Removes the new tag from the drop-down, since it is now the title. The search
                ' stops at "More...".
                For Each subItem As ToolStripMenuItem In tagItem.DropDownItems
                    If subItem.Text = toolName Then

                        tagItem.DropDownItems.Remove(subItem)
                        Exit For
                    End If
                    If subItem.Text = "More..." Then ' Allow for first item being a -
                        Exit For
                    End If
                Next

                ' Find position in menu (sorted alphabetically).

                Dim m As Integer = 0

                ' Finds the alphabetical insertion point for the previous tag: the first entry
                ' whose text is not less than it, or that has empty text. With entries "Annual",
                ' "Monthly", "Weekly", the previous tag "Quarterly" is inserted at index 2.
                For m = 0 To tagItem.DropDownItems.Count - 1
                    Dim itemName As String = tagItem.DropDownItems(m).Text
                    If itemName >= prevSelectionMenuText Or Len(itemName) = 0 Then ' Allow for first item being a -
                        Exit For
                    End If

                Next

                Dim item = New ToolStripMenuItem(prevSelectionMenuText, Nothing, AddressOf TagMenu_SiblingClicked)


                ' Add the item to the drop down list.
                tagItem.DropDownItems.Insert(m, item)
            End If
            Dim taginfo As ActiveTagInfo = activeTags(tagGroupTagIndex)
            ' Tag ids are stored lowercased, while titles and drop-down entries use proper case.
            taginfo.tagId = StrConv(tagId, VbStrConv.Lowercase)
            taginfo.disabledTagId = Nothing

        Else
            ' New tag group.

            Dim taginfo As New ActiveTagInfo
            taginfo.tagId = tagId
            taginfo.tagGroupId = tagGroupId
            taginfo.tagLabel = tagGroupLabel
            activeTags.Add(taginfo)
            Me.Cursor = Cursors.WaitCursor
            ' The source is consulted to build the new drop-down, hence the wait cursor.
            Dim newTagMenuItem = MakeTagMenu(taginfo, MenuItemLimit)

            MenuStrip1.Items.Add(newTagMenuItem)
            Me.Cursor = Cursors.Default

        End If

        Return True
    End Function


    ''' <summary>
    ''' Adds the clicked tag group as a filter with no tag chosen, shown as "&lt;Label&gt;". It
    ''' returns early if a filter with that label is already active. There is no reload, because a
    ''' filter with no tag adds nothing to GetActiveTagIds.
    ''' </summary>
    Private Sub AddFilterMenuItem_Clicked(sender As Object, e As EventArgs)

        ' Add the tag group to the active tags list.

        Dim tagGroupLabel = CType(sender, ToolStripMenuItem).Text


        For Each activetag As ActiveTagInfo In Me.activeTags

            If activetag.tagLabel = CType(sender, ToolStripMenuItem).Text Then

                ' Already selected suggested item.
                Return

            End If

        Next

        ' The group id is found by matching each group's label against the clicked menu text.
        Dim tagGroupIds As String() = source.GetTagGroupIds(True)
        Dim tagGroupId As String = Nothing
        For Each tagGroupId_ In tagGroupIds

            tagGroupId = tagGroupId_
            Dim tagGroupLabel_ = source.GetTagGroupLabel(tagGroupId)
            If tagGroupLabel_ = CType(sender, ToolStripMenuItem).Text Then Exit For

        Next

        ' Add the tag and request a server update.

        Dim tagInfo As New ActiveTagInfo
        tagInfo.tagId = Nothing
        tagInfo.tagGroupId = tagGroupId
        tagInfo.tagLabel = CType(sender, ToolStripMenuItem).Text
        activeTags.Add(tagInfo)
        Cursor.Current = Cursors.WaitCursor

        MenuStrip1.Items.Add(MakeTagMenu(tagInfo, MenuItemLimit))
        Me.UseWaitCursor = False


    End Sub

    ''' <summary>
    ''' Asks for a tag id, trims and lowercases it, and treats a non-empty description from the
    ''' source as proof that the tag exists. The view reloads only when AddActiveTag actually
    ''' changed the filters.
    ''' </summary>
    Private Sub AddFilterMenu_OtherClicked(sender As Object, e As EventArgs)

        ' Prompt for input tag id.

        Dim dlg As New InputTagDialog
        Dim res = dlg.ShowDialog()
        If res = DialogResult.OK And Len(dlg.TextBox1.Text) > 0 Then

            ' Find text in various places.

            Dim tagId As String = dlg.TextBox1.Text
            tagId = StrConv(Trim(tagId), VbStrConv.Lowercase)
            If Len(tagId) > 0 Then

                Cursor.Current = Cursors.WaitCursor
                Dim tagDescription As String = source.GetTagDescription(tagId)
                If Len(tagDescription) > 0 Then

                    ' Access the source to add the tag.

                    If AddActiveTag(tagId) Then RefreshViewForFilterChange()
                    Me.UseWaitCursor = False
                Else

                    ' Tag not found.

                    Me.UseWaitCursor = False
                    MsgBox("Tag Not Found")

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Makes the clicked drop-down tag the filter's tag. The previous tag goes back into the
    ''' drop-down in alphabetical position, unless the filter was disabled, because a
    ''' "&lt;Label&gt;" title is not a tag. The tag is then stored, any disabled tag is cleared and
    ''' the view reloads.
    ''' </summary>
    Private Sub TagMenu_SiblingClicked(sender As Object, e As EventArgs)
        ' Sibling tag chosen from drop down menu.

        If lastTagClicked < activeTags.Count Then
            Dim tagItem As ToolStripMenuItem = sender
            Dim menu As ToolStripMenuItem = MenuStrip1.Items(MenuStrip1.Items.Count - activeTags.Count + lastTagClicked)


            Dim selectedTagId As String = tagItem.Text

            Dim wasDisabledFilter As Boolean = Microsoft.VisualBasic.Left(menu.Text, 1) = "<"
            Dim prevSelectionMenuText As String = UnmakeTagMenuText(menu.Text)

            menu.Text = MakeTagMenuText(selectedTagId)

            If Not wasDisabledFilter Then


                ' Remove added tag menu item from drop down children.

                menu.DropDownItems.Remove(tagItem)

                ' Find position in menu (sorted alphabetically).
                Dim m As Integer = 0

                ' Same alphabetical insertion search as in AddActiveTag.
                For m = 0 To menu.DropDownItems.Count - 1
                    Dim itemName As String = menu.DropDownItems(m).Text
                    If itemName >= prevSelectionMenuText Or Len(itemName) = 0 Then ' Allow for first item being a "-"
                        Exit For
                    End If

                Next

                Dim item = New ToolStripMenuItem(prevSelectionMenuText, Nothing, AddressOf TagMenu_SiblingClicked)


                ' Add the item to the drop down list.
                menu.DropDownItems.Insert(m, item)
            End If

            Dim taginfo As ActiveTagInfo = activeTags(lastTagClicked)
            taginfo.tagId = StrConv(selectedTagId, VbStrConv.Lowercase)
            taginfo.disabledTagId = Nothing

            RefreshViewForFilterChange()

        End If

    End Sub


    ''' <summary>
    ''' Shows every tag of the clicked filter's group (up to 10000) in a selection dialog. The
    ''' chosen tag goes through AddActiveTag, which swaps it into the existing filter of the same
    ''' group.
    ''' </summary>
    Private Sub TagMenu_MoreClicked(sender As Object, e As EventArgs)
        ' Open tag selection dialog...

        If lastTagClicked < activeTags.Count Then

            Dim taginfo As ActiveTagInfo = activeTags(lastTagClicked)


            Dim limitExceeded As Boolean
            Dim allItems() As String = source.GetTagGroupContents(taginfo.tagGroupId, 10000, limitExceeded, Nothing)

            Dim groupLabel As String = source.GetTagGroupLabel(taginfo.tagGroupId)
            Dim title As String = groupLabel & " Tags"

            Dim dlogue As New ListSelectionDialog(Me, allItems, title)
            If dlogue.ShowDialog <> DialogResult.Cancel Then

                If dlogue.selectedItem IsNot Nothing Then

                    If AddActiveTag(dlogue.selectedItem) Then RefreshViewForFilterChange()

                End If


            End If

        End If

    End Sub

    ''' <summary>
    ''' Only an enabled filter can be disabled. Its tag goes back into the drop-down, the title
    ''' becomes "&lt;Label&gt;", and the tag moves to disabledTagId, so it drops out of
    ''' GetActiveTagIds when the view reloads.
    ''' </summary>
    Private Sub TagMenu_DisableTagClicked(sender As Object, e As EventArgs)
        ' Disable the clicked filter.

        If lastTagClicked < activeTags.Count Then

            Dim tagItem As ToolStripMenuItem = MenuStrip1.Items(MenuStrip1.Items.Count - activeTags.Count + lastTagClicked)
            Dim wasDisabledFilter As Boolean = Microsoft.VisualBasic.Left(tagItem.Text, 1) = "<"
            Dim prevSelectionMenuText As String = UnmakeTagMenuText(tagItem.Text)



            If Not wasDisabledFilter Then

                ' Find position in menu (sorted alphabetically).
                Dim m As Integer = 0

                For m = 0 To tagItem.DropDownItems.Count - 1
                    Dim itemName As String = tagItem.DropDownItems(m).Text
                    If itemName >= prevSelectionMenuText Or Len(itemName) = 0 Then ' Allow for first item being a -
                        Exit For
                    End If

                Next

                Dim item = New ToolStripMenuItem(prevSelectionMenuText, Nothing, AddressOf TagMenu_SiblingClicked)


                ' Add the item to the drop down list.
                tagItem.DropDownItems.Insert(m, item)

                ' Set tag group menu text to disabled tag.

                Dim taginfo As ActiveTagInfo = activeTags(lastTagClicked)
                tagItem.Text = MakeTagGroupMenuText(taginfo.tagLabel)
                taginfo.disabledTagId = taginfo.tagId
                taginfo.tagId = Nothing

                RefreshViewForFilterChange()

            End If

        End If

    End Sub
    ''' <summary>
    ''' Finds the strip item whose title is "#" plus the tag in proper case and the activeTags entry
    ''' with the same id, then removes both so the two stay aligned. It does not reload; the caller
    ''' does that.
    ''' </summary>
    Private Sub RemoveActiveTag(tagId As String)

        Dim tagItem As ToolStripItem = Nothing
        Dim found = False
        For Each tagItem In MenuStrip1.Items
            If tagItem.Text = MakeTagMenuText(tagId) Then
                found = True
                Exit For
            End If
        Next

        If found Then

            MenuStrip1.Items.Remove(tagItem)

            ' Remove the tag from the active list.

            For i = 0 To activeTags.Count - 1

                Dim taginfo As ActiveTagInfo = activeTags(i)

                If taginfo.tagId = tagId Then

                    activeTags.RemoveAt(i)
                    Exit For

                End If

            Next

        End If
    End Sub
    ''' <summary>
    ''' Removes the strip item and the activeTags entry at the same index, keeping them aligned. A
    ''' reload happens only if the filter was enabled, because a disabled one contributed no tag to
    ''' the query.
    ''' </summary>
    Private Sub TagMenu_DropTagClicked(sender As Object, e As EventArgs)
        ' Remove the clicked filter.

        If lastTagClicked < activeTags.Count Then

            Dim tagItem As ToolStripMenuItem = MenuStrip1.Items(MenuStrip1.Items.Count - activeTags.Count + lastTagClicked)
            Dim wasDisabledFilter As Boolean = Microsoft.VisualBasic.Left(tagItem.Text, 1) = "<"


            MenuStrip1.Items.RemoveAt(MenuStrip1.Items.Count - activeTags.Count + lastTagClicked)
            activeTags.RemoveAt(lastTagClicked)

            If Not wasDisabledFilter Then RefreshViewForFilterChange()

        End If

    End Sub
    ''' <summary>
    ''' Each of these handlers loads a fixed category id. The page is still read from the PageNo
    ''' label, which is not reset first.
    ''' </summary>
    Private Sub CategoriesMenuItem_Click(sender As Object, e As EventArgs)

        LoadCategory(0)

    End Sub

    Private Sub SourcesMenuItem_Click(sender As Object, e As EventArgs)

        LoadCategory(100000000)

    End Sub

    Private Sub ReleasesMenuItem_Click(sender As Object, e As EventArgs)

        LoadCategory(200000000)

    End Sub

    Private Sub SeriesMenuItem_Click(sender As Object, e As EventArgs)

        LoadCategory(300000000)

    End Sub

    Private Sub CalendarMenuItem_Click(sender As Object, e As EventArgs)

    End Sub
    ''' <summary>
    ''' Arms a possible drag and records where the press happened.
    ''' </summary>
    Private Sub ChildListView_MouseDown(sender As Object, e As MouseEventArgs) Handles ChildListView.MouseDown

        lastClickButton = e.Button
        lastClickLocation = e.Location
        DragInitialized = 2

    End Sub

    Private Sub ChildListView_MouseUp(sender As Object, e As MouseEventArgs) Handles ChildListView.MouseUp

        DragInitialized = 0
    End Sub

    ''' <summary>
    ''' A drag starts once the pointer has moved at least 2 pixels on either axis while the left or
    ''' right button is held after a press. The state drops to 1 so the drag starts once per press.
    ''' The host is asked for the selection data (left button: DragSelected, right button:
    ''' DragSelectedAsLink), and any bytes it returns are offered as a copy under the
    ''' "EViewsEdxBrowserSelection" format.
    ''' </summary>
    Private Sub ChildListView_MouseMove(sender As Object, e As MouseEventArgs) Handles ChildListView.MouseMove

        Dim minDist As Integer = 2

        If (e.Button = MouseButtons.Left Or e.Button = MouseButtons.Right) And (Math.Abs(e.Location.X - lastClickLocation.X) >= minDist Or
            Math.Abs(e.Location.Y - lastClickLocation.Y) >= minDist) Then

            If DragInitialized = 2 Then

                DragInitialized = 1

                ' Do the drop.

                If ChildListView.SelectedItems.Count > 0 Then
                    If PrepareCurrentSelection() Then

                        Dim args As Object = Nothing
                        Dim msg As MessageId
                        If e.Button = MouseButtons.Left Then msg = MessageId.DragSelected Else msg = MessageId.DragSelectedAsLink
                        Dim result = SendMessage(msg)
                        If result IsNot Nothing Then

                            ' Create a new output object containing the data object.

                            Dim resultArr As Byte() = result
                            Dim io As New Windows.Forms.DataObject
                            io.SetData("EViewsEdxBrowserSelection", New IO.MemoryStream(resultArr))

                            ' Drop it.

                            ChildListView.DoDragDrop(io, DragDropEffects.Copy)

                        End If

                    End If

                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Counts and then fills the names of the selected series rows, skipping category rows, the
    ''' ".." row and checked rows (unavailable series). With none selected, ReDim r(-1) returns a
    ''' zero-length array.
    ''' </summary>
    Private Function GetSelectedSeriesIds() As String()

        ' Return all selected series ids.

        Dim n As Integer = 0
        Dim r As String()


        For Each item As ListViewItem In ChildListView.SelectedItems


            If item.Checked Then

            Else


                Dim x = item.Name

                If Not IsNumeric(x) And (x <> "..") Then

                    n = n + 1

                End If
            End If

        Next

        ReDim r(n - 1)

        If n > 0 Then

            n = 0

            For Each item As ListViewItem In ChildListView.SelectedItems

                Dim itemName As String = item.Name

                If Not item.Checked And Not IsNumeric(itemName) And (itemName <> "..") Then

                    r(n) = itemName
                    n = n + 1
                End If

            Next

        End If

        Return r

    End Function
    ''' <summary>
    ''' Hands the selected series, and any suffixes, to the source, and returns True only when at
    ''' least one series was selected. Callers raise their message to the host only on True.
    ''' </summary>
    Private Function PrepareCurrentSelection(Optional suffixes As String() = Nothing) As Boolean

        ' Do an update to the EViews workfile to ensure upload of new series.

        Dim selectedSeriesIds = GetSelectedSeriesIds()

        If selectedSeriesIds IsNot Nothing Then
            If selectedSeriesIds.Count > 0 Then source.PrepareBrowserSelection(selectedSeriesIds, suffixes)
        End If

        Return selectedSeriesIds IsNot Nothing AndAlso selectedSeriesIds.Count > 0

    End Function

    Private Sub ChildListView_KeyUp(sender As Object, e As KeyEventArgs) Handles ChildListView.KeyUp

        ' Enter acts like the context menu's Open command.
        If e.KeyCode = Keys.Enter Then OpenToolStripMenuItem_Click(sender, e)


    End Sub

    ''' <summary>
    ''' Like a single click for ".." and category rows, both opened on page 1. A series row is
    ''' previewed instead, as on a double-click.
    ''' </summary>
    Private Sub OpenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenToolStripMenuItem.Click


        ' Navigate to the selected item.

        If ChildListView.SelectedItems.Count > 0 Then

            Dim item As ListViewItem = ChildListView.SelectedItems(0)

            Select Case item.Name

                Case ".."

                    pageNumber = 1
                    PageNo.Text = pageNumber & "/" & totalPages
                    LoadCategory(parentId, Me.currentId)

                Case Else

                    If IsNumeric(item.Name) Then

                        pageNumber = 1
                        PageNo.Text = pageNumber & "/" & totalPages
                        LoadCategory(CInt(item.Name))

                    Else

                        If PrepareCurrentSelection() Then SendMessage(MessageId.PreviewSelected)

                    End If

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Rewrites each entry in place as "@" followed by a four-digit year, a two-digit month and a
    ''' two-digit day. CDate throws on any entry it cannot parse as a date.
    ''' </summary>
    Sub PrepareSuffixes(ByRef suffixes As String())

        ' Convert date strings to string suffixes for adding to wf object.

        For i = 0 To suffixes.Count - 1

            Dim dt As Date = CDate(suffixes(i))
            suffixes(i) = "@" & dt.ToString("yyyyMMdd")
        Next

    End Sub

    ''' <summary>
    ''' Public entry point for copying. Any suffixes pass through PrepareCurrentSelection to the
    ''' source before CopySelected is raised to the host.
    ''' </summary>
    Sub CopySelected(Optional suffixes As String() = Nothing)

        ' Do an update to the EViews workfile to ensure upload of new series.
        If ChildListView.SelectedItems.Count > 0 Then
            If PrepareCurrentSelection(suffixes) Then SendMessage(MessageId.CopySelected)

        End If
    End Sub
    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click

        CopySelected()


    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        ' Disabling first makes this a one-shot timer that moves focus to the list after loading.
        Timer1.Enabled = False
        ChildListView.Focus()

    End Sub

    Private Sub RealTimePicker_ValueChanged(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Shows the tags of the selected row in a multi-select dialog with the active tag ids
    ''' preselected. For category rows the current filters are passed to the source; for series rows
    ''' only the series name is passed. On confirm, active tags that were cleared are removed and
    ''' newly checked ones are added, and the view reloads once if anything changed.
    ''' </summary>
    Private Sub ShowTagsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowTagsToolStripMenuItem.Click

        If ChildListView.SelectedItems.Count > 0 Then

            Dim item As ListViewItem = ChildListView.SelectedItems(0)
            Dim arg As String = item.Name
            Dim r As New ArrayList
            Dim ok = False
            Dim ttl As String = Nothing
            Dim limitLabelWidth = -1

            Dim tags() As String

            If IsNumeric(arg) Then

                ' List item browsing.

                Dim appliedTags As String() = GetActiveTagIds()

                Me.Cursor = Cursors.WaitCursor
                ok = source.GetCategoryTags(CInt(arg), appliedTags, r)
                Me.Cursor = Cursors.Default

                ' The dialog title depends only on which side of 100000000 the row's id falls.
                If CInt(arg) < 100000000 Then

                    ttl = "Category Tags"

                Else

                    ttl = "Release Tags"

                End If

            Else

                Me.Cursor = Cursors.WaitCursor
                ok = source.GetSeriesTags(arg, r)
                Me.Cursor = Cursors.Default

                ttl = "Series Tags"

            End If


            ' Copies the ArrayList from the source into the string array that the dialog expects.
            ReDim tags(r.Count - 1)

            Dim n As Integer = 0
            For k = 0 To r.Count - 1
                tags(k) = CStr(r(k))
            Next

            Dim tagArg As String() = GetActiveTagIds()

            If ok Then

                Dim dlogue As New ListSelectionDialog(Me, tags, ttl, "Apply Filter Changes", -1, limitLabelWidth, tagArg)

                If dlogue.ShowDialog <> DialogResult.Cancel Then

                    Dim selectedTags As String() = dlogue.selectedItems
                    Dim changed As Boolean = False

                    ' Remove any unselected tags.
                    For Each tagItem In tagArg
                        ' A dialog that returns no selection removes every active tag.
                        If selectedTags Is Nothing OrElse Not selectedTags.Contains(tagItem) Then
                            RemoveActiveTag(tagItem)
                            changed = True
                        End If

                    Next

                    ' Add any newly selected tags.

                    If selectedTags IsNot Nothing Then

                        Cursor.Current = Cursors.WaitCursor
                        For Each tagItem In selectedTags
                            If Not tagArg.Contains(tagItem) Then
                                AddActiveTag(tagItem)
                                changed = True
                            End If
                        Next
                        Me.UseWaitCursor = False

                    End If

                    ' Refresh the child series according to the new tag settings.

                    If changed Then RefreshViewForFilterChange()


                End If
            End If

        End If

    End Sub

    Private Sub ShowUpdatesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowUpdatesToolStripMenuItem.Click

    End Sub

    Private Sub CopyReleasesToolStripMenu_Click(sender As Object, e As EventArgs) Handles CopyReleasesToolStripMenu.Click

    End Sub

    Private Sub WBCountries_SelectedIndexChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub TagTextBox_TextChanged(sender As Object, e As EventArgs) Handles TagTextBox.TextChanged

    End Sub

    Private Sub TagTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TagTextBox.KeyPress

        ' Enter runs the search at once instead of waiting for Timer2. If the box holds only a
        ' fully selected "*", the caret moves past it first.
        If e.KeyChar = ChrW(13) Then

            e.Handled = True

            If TagTextBox.Text = "*" And TagTextBox.SelectedText = "*" Then

                TagTextBox.Select(1, 0)

            End If

            Timer2_Tick(sender, e)

        End If

    End Sub

    ''' <summary>
    ''' One-shot: it stops itself, passes the search text to the source and reloads the current
    ''' category, whose query includes TagTextBox.Text.
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick

        Timer2.Enabled = False

        source.SaveSearchText(TagTextBox.Text)
        RefreshView()

    End Sub

    ''' <summary>
    ''' The flush must come before the reload so that the source does not answer with child series
    ''' fetched under the old filters or page.
    ''' </summary>
    Private Sub RefreshViewForFilterChange()

        ' Update the view accordingly.

        source.FlushChildSeries()

        RefreshView()

    End Sub

    ''' <summary>
    ''' Reloads currentId, keeping the page number from the PageNo label.
    ''' </summary>
    Private Sub RefreshView()

        LoadCategory(currentId)

    End Sub

    ''' <summary>
    ''' For a series row, asks the source which categories hold it. With one category it jumps
    ''' directly; with several it shows their descriptions and maps the chosen one back to its id by
    ''' position in r. A breadcrumb is pushed first so "^" can return, and the series is reselected
    ''' in the target category.
    ''' </summary>
    Private Sub JumpToCategoryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenCategoryToolStripMenuItem.Click


        ' This is only called for series items.

        If ChildListView.SelectedItems.Count > 0 Then

            Dim item As ListViewItem = ChildListView.SelectedItems(0)
            Dim arg As String = item.Name
            Dim r As ArrayList = Nothing
            Dim ok = False

            If IsNumeric(arg) Then

                ' Category item - show category detail.

            Else

                Me.Cursor = Cursors.WaitCursor
                ok = source.GetSeriesCategories(arg, r)
                Me.Cursor = Cursors.Default

            End If


            If ok And r IsNot Nothing Then

                If r.Count > 0 Then

                    If r.Count = 1 Then

                        ' Jump directly to the category
                        dropBreadCrumb()
                        LoadCategory(CInt(r(0)), item.Name)


                    Else

                        ' Show selection dialog.

                        Dim cats(r.Count - 1) As String
                        Dim m As Integer = 0

                        For Each n In r

                            ' This local shadows the field, so the description lookups leave the
                            ' shown category's parent untouched.
                            Dim parentId As Integer
                            cats(m) = source.GetCategoryDescription(n, parentId)
                            m = m + 1

                        Next

                        Dim dlogue As New ListSelectionDialog(Me, cats, "Categories")
                        If dlogue.ShowDialog <> DialogResult.Cancel Then

                            If dlogue.selectedItem IsNot Nothing Then

                                Dim j As Integer = 0
                                ' Finds the position of the first description equal to the choice;
                                ' that position indexes r, because cats was filled in r's order.
                                For Each n In cats
                                    If n = dlogue.selectedItem Then
                                        Exit For
                                    End If
                                    j = j + 1
                                Next

                                ' Jump to the category
                                dropBreadCrumb()
                                LoadCategory(CInt(r(j)), item.Name)

                            End If

                        End If

                    End If

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Jumps from a series row to its release, pushing a breadcrumb and telling the source with
    ''' PrepareJump before loading the release, with the series reselected there.
    ''' </summary>
    Private Sub JumpToReleaseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenReleaseToolStripMenuItem.Click

        ' This is only called for series items.

        If ChildListView.SelectedItems.Count > 0 Then

            Dim item As ListViewItem = ChildListView.SelectedItems(0)
            Dim arg As String = item.Name
            Dim r As ArrayList = Nothing
            Dim ok = False

            If IsNumeric(arg) Then

                ' Category item - show release detail.

            Else

                Me.Cursor = Cursors.WaitCursor
                Dim releaseId = 0
                ok = source.GetSeriesRelease(arg, releaseId)
                Me.Cursor = Cursors.Default

                If ok Then

                    ' Jump to the release
                    dropBreadCrumb()
                    source.PrepareJump(releaseId)
                    LoadCategory(releaseId, item.Name)


                End If
            End If


        End If

    End Sub

    ''' <summary>
    ''' For a series row, looks up its release id and opens that release's link; for a numeric row,
    ''' it opens the row's own link. The link opens through Process.Start, that is, with the
    ''' system's default handler. If a series has no release, arg stays non-numeric and nothing
    ''' opens.
    ''' </summary>
    Private Sub OpenLinkToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenLinkToolStripMenuItem.Click
        If ChildListView.SelectedItems.Count > 0 Then

            Dim item As ListViewItem = ChildListView.SelectedItems(0)
            Dim arg As String = item.Name
            Dim r As ArrayList = Nothing

            If Not IsNumeric(arg) Then

                Me.Cursor = Cursors.WaitCursor
                Dim releaseId = 0
                Dim ok = source.GetSeriesRelease(arg, releaseId)
                If ok Then arg = releaseId

                Me.Cursor = Cursors.Default
            End If


            If IsNumeric(arg) Then

                ' Category item - show release detail.

                Me.Cursor = Cursors.WaitCursor
                Dim link = source.GetCategoryLink(arg)
                Me.Cursor = Cursors.Default
                If link IsNot Nothing Then Process.Start(link)

            Else


            End If


        End If
    End Sub

    ''' <summary>
    ''' Enables every context menu item, then disables some by position, depending on the selected
    ''' row. For category rows the choice depends on the id range; for series rows it depends on the
    ''' current category's range. The indexes follow the designer's item order. Example: for row id
    ''' 0, items 1, 2, 3, 4, 6, 7 and 9 are disabled.
    ''' </summary>
    Private Sub ContextMenuStrip1_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening

        Dim item As ListViewItem

        If ChildListView.SelectedItems.Count > 0 Then

            item = ChildListView.SelectedItems(0)
            Dim arg As String = item.Name

            For Each obj In Me.ContextMenuStrip1.Items
                obj.enabled = True
            Next

            If IsNumeric(arg) Then


                Me.ContextMenuStrip1.Items(1).Enabled = False
                Me.ContextMenuStrip1.Items(2).Enabled = False

                If CDbl(arg) = 0 Or (CDbl(arg) >= 100000000 And CDbl(arg) <= 200000000) Or CDbl(arg) >= 300000000 Then

                    Me.ContextMenuStrip1.Items(3).Enabled = False
                End If

                If CDbl(arg) <= 200000000 Or CDbl(arg) >= 300000000 Then

                    Me.ContextMenuStrip1.Items(4).Enabled = False
                End If

                Me.ContextMenuStrip1.Items(6).Enabled = False
                Me.ContextMenuStrip1.Items(7).Enabled = False

                If CDbl(arg) <= 100000000 Or CDbl(arg) = 200000000 Or CDbl(arg) >= 300000000 Then
                    Me.ContextMenuStrip1.Items(9).Enabled = False
                End If


            Else

                If currentId < 100000000 Then

                    Me.ContextMenuStrip1.Items(1).Enabled = False

                End If
                If currentId >= 100000000 And currentId < 300000000 Then

                    Me.ContextMenuStrip1.Items(2).Enabled = False

                End If

            End If

            Return

        End If


    End Sub
    ''' <summary>
    ''' Builds a menu with one entry per tag group label the source offers for adding, each wired to
    ''' AddFilterMenuItem_Clicked, plus an "Other..." entry for typing a tag id.
    ''' </summary>
    Private Function MakeAddFilterMenu() As ContextMenuStrip

        Dim menu As New ContextMenuStrip

        Dim tagGroupIds = source.GetTagGroupIds(True)
        For Each tagGroupId In tagGroupIds

            Dim tagLabel = source.GetTagGroupLabel(tagGroupId)
            menu.Items.Add(tagLabel, Nothing, AddressOf AddFilterMenuItem_Clicked)

        Next
        Dim menuItem As ToolStripMenuItem = menu.Items.Add("Other...", Nothing, AddressOf AddFilterMenu_OtherClicked)
        Return menu

    End Function

    Private Sub AddFilterButton_Click(sender As Object, e As EventArgs)


    End Sub

    ''' <summary>
    ''' A right-click to the right of the last strip item opens the add-filter menu at the click
    ''' point. With an empty strip nothing happens.
    ''' </summary>
    Private Sub MenuStrip1_MouseClick(sender As Object, e As MouseEventArgs) Handles MenuStrip1.MouseClick

        ' Display an add filter menu at end of filter list.

        If e.Button = MouseButtons.Right Then

            Dim n As Integer = MenuStrip1.Items.Count

            If n > 0 Then

                Dim itm As ToolStripItem = MenuStrip1.Items(n - 1)
                Dim l = itm.Bounds.Location.X + itm.Bounds.Size.Width
                If e.Location.X > l Then

                    Dim menu As ContextMenuStrip = MakeAddFilterMenu()
                    menu.Show(MenuStrip1.PointToScreen(e.Location))


                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Advances the page, stopping at the last one, rewrites the label that LoadCategory will read,
    ''' tells the source and reloads. On the last page the same page is reloaded.
    ''' </summary>
    Private Sub PageNext_Click(sender As Object, e As EventArgs) Handles PageNext.Click

        ' Display next page in a multi-page listing.

        If source IsNot Nothing Then


            If pageNumber < totalPages Then pageNumber = pageNumber + 1

            PageNo.Text = pageNumber & "/" & totalPages
            source.SetPageNumber(currentId, pageNumber)
            RefreshViewForFilterChange()

        End If

    End Sub

    ''' <summary>
    ''' Does nothing on page 1; otherwise steps back one page and reloads the same way as PageNext.
    ''' </summary>
    Private Sub PagePrev_Click(sender As Object, e As EventArgs) Handles PagePrev.Click

        If source IsNot Nothing Then

            If pageNumber > 1 Then



                If pageNumber > 1 Then pageNumber = pageNumber - 1
                PageNo.Text = pageNumber & "/" & totalPages

                source.SetPageNumber(currentId, pageNumber)
                RefreshViewForFilterChange()
            End If

        End If

    End Sub

    Private Sub PageNo_TextChanged(sender As Object, e As EventArgs) Handles PageNo.TextChanged

    End Sub
End Class
