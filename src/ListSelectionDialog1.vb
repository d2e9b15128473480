Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class ListSelectionDialog1
    Private browser As CategoryBrowserControl
    Public selectedItem As String = Nothing
    Public selectedItems As String() = Nothing
    Public pendingItem As Integer = -1
    Public listStyle As Integer = 0
    Public activeListBox As ListBox

    Sub New(owner As CategoryBrowserControl, ByRef items() As String, caption As String, Optional actionButtonText As String = Nothing, Optional defaultItem As Integer = -1, Optional style As Integer = 0, Optional ByRef defaultChecks As String() = Nothing)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        browser = owner

        listStyle = style

        ' A style of zero or more shows the plain list and any negative style shows the ticked
        ' list; activeListBox points at whichever one is visible.
        If listStyle >= 0 Then
            activeListBox = Me.ListBox1
            ListBox1.Visible = True
            CheckedListBox1.Visible = False
        Else
            activeListBox = Me.CheckedListBox1
            ListBox1.Visible = False
            CheckedListBox1.Visible = True
        End If

        If items IsNot Nothing Then
            For Each it As String In items
                Dim n As Integer = activeListBox.Items.Add(it)
            Next
        End If

        If defaultItem >= 0 Then
            If defaultItem < 19 Then
                activeListBox.SelectedItem = activeListBox.Items(defaultItem)
            Else
                ' Selecting an entry eight past the target first scrolls the list down to it, and
                ' the timer then selects the target itself. With defaultItem 30 and 35 items, 38
                ' is clamped to 34, then 30 is selected 20 ms later.
                Dim f As Integer = defaultItem + 8
                If f >= items.Count Then f = items.Count - 1
                activeListBox.SelectedItem = activeListBox.Items(f)
                pendingItem = defaultItem
                Timer1.Interval = 20 ' milliseconds
                Timer1.Enabled = True
                Timer1.Start()
            End If

        End If

        Me.Text = caption

        If listStyle = 1 Then
            Me.ListBox1.SelectionMode = SelectionMode.MultiExtended
        ElseIf listStyle = 0 Then
            Me.ListBox1.SelectionMode = SelectionMode.One
        ElseIf listStyle = -1 Then
            Me.CheckedListBox1.CheckOnClick = True
            If defaultChecks IsNot Nothing Then
                Dim i As Integer
                ' Ticks match entries by value; names not in the list are skipped.
                For Each item In defaultChecks
                    i = activeListBox.Items.IndexOf(item)
                    If i >= 0 Then Me.CheckedListBox1.SetItemChecked(i, True)
                Next
            End If
        End If


        ' Len of Nothing is 0, so leaving the text out hides the button and collapses its panel,
        ' letting the list fill the form.
        If Len(actionButtonText) > 0 Then
            Me.Button1.Text = actionButtonText
        Else
            Me.Button1.Visible = False
            Me.SplitContainer1.Panel2Collapsed = True
            Me.SplitContainer1.Panel2.Hide()
        End If

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Stopped first so the deferred selection runs only once.
        Timer1.Stop()
        Timer1.Enabled = False
        If pendingItem < 0 Then Exit Sub

        activeListBox.SelectedItem = activeListBox.Items(pendingItem)
        pendingItem = -1

    End Sub

    Private Function CaptureSelection() As Boolean
        If listStyle >= 0 Then
            ' selectedItems is filled only in MultiExtended mode; single mode sets only
            ' selectedItem.
            If activeListBox.SelectedItems.Count > 0 Then
                selectedItem = activeListBox.SelectedItems.Item(0)
                If activeListBox.SelectionMode = SelectionMode.MultiExtended Then
                    ReDim selectedItems(activeListBox.SelectedItems.Count - 1)
                    For n As Integer = 0 To activeListBox.SelectedItems.Count - 1
                        selectedItems(n) = activeListBox.SelectedItems.Item(n)
                    Next
                End If
                Return True
            End If
        Else
            ' This branch returns True even when nothing is ticked, and both fields then keep
            ' their earlier values.
            If CheckedListBox1.CheckedItems.Count > 0 Then
                selectedItem = CheckedListBox1.CheckedItems.Item(0)
                ReDim selectedItems(CheckedListBox1.CheckedItems.Count - 1)
                For n As Integer = 0 To CheckedListBox1.CheckedItems.Count - 1
                    selectedItems(n) = CheckedListBox1.CheckedItems.Item(n)
                Next
            End If
            Return True
        End If
        selectedItem = Nothing
        selectedItems = Nothing
        Return False
    End Function

    Private Sub activeListBox_DoubleClick(sender As Object, e As EventArgs) Handles ListBox1.DoubleClick, CheckedListBox1.DoubleClick
        ' In ticked mode a double-click only toggles entries, so only the button confirms.
        If listStyle = -1 Then Exit Sub

        CaptureSelection()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        CaptureSelection()

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ListSelectionDialog1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub ListBox1_Resize(sender As Object, e As EventArgs)
        Me.CheckedListBox1.Left = Me.ListBox1.Left
        Me.CheckedListBox1.Top = Me.ListBox1.Top
        Me.CheckedListBox1.Height = Me.ListBox1.Height
        Me.CheckedListBox1.Width = Me.ListBox1.Width
    End Sub
End Class
