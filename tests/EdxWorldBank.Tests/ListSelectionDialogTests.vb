' ListSelectionDialog returning what was picked, by its button or a double-click.
Imports System.Reflection

Public Class ListSelectionDialogTests

    ''' <summary>
    ''' Indexes used below map to these items: 2 is "health", 3 is "trade", and 1 is "energy".
    ''' </summary>
    Private ReadOnly items As String() = {"agriculture", "energy", "health", "trade"}

    ''' <summary>
    ''' Showing the form non-modally and pumping the message queue once gets its controls created
    ''' before a test sets selections or clicks. The same instance is returned so it can be used
    ''' inline.
    ''' </summary>
    Private Shared Function Shown(dialog As ListSelectionDialog) As ListSelectionDialog
        dialog.Show()
        Application.DoEvents()
        Return dialog
    End Function

    <Fact>
    Public Sub PicksOneWithADoubleClick()
        ' Built with only owner, items and title, the dialog hides Button1, and a double-click
        ' alone accepts the selection.
        Dim dialog = Shown(New ListSelectionDialog(Nothing, items, "Tags"))
        Assert.False(dialog.Button1.Visible)
        dialog.ListBox1.SelectedIndex = 2
        ' OnDoubleClick is a non-public member of the control, so reflection is used to raise the
        ' double-click as a user would.
        dialog.ListBox1.GetType().GetMethod("OnDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dialog.ListBox1, {EventArgs.Empty})
        Assert.Equal(DialogResult.OK, dialog.DialogResult)
        Assert.Equal("health", dialog.selectedItem)
        ' In this single-pick form only selectedItem is set, and selectedItems stays Nothing.
        Assert.Null(dialog.selectedItems)
    End Sub

    <Fact>
    Public Sub PicksSeveralWithItsButton()
        ' With a button caption and the two extra numbers, Button1 accepts the selection and every
        ' highlighted item is returned.
        Dim dialog = Shown(New ListSelectionDialog(Nothing, items, "Tags", "Apply", -1, 1))
        dialog.ListBox1.SetSelected(0, True)
        dialog.ListBox1.SetSelected(3, True)
        dialog.Button1.PerformClick()
        Assert.Equal(DialogResult.OK, dialog.DialogResult)
        Assert.Equal({"agriculture", "trade"}, dialog.selectedItems)
    End Sub

    <Fact>
    Public Sub ReturnsTheTickedItemsStartingFromTheDefaultTicks()
        ' "energy" matches item 1 and starts ticked, while "unknown" matches nothing and is absent
        ' from the result. Ticking item 3 then gives energy and trade, in list order.
        Dim dialog = Shown(New ListSelectionDialog(Nothing, items, "Tags", "Apply Filter Changes", -1, -1, {"energy", "unknown"}))
        Assert.True(dialog.CheckedListBox1.Visible)
        dialog.CheckedListBox1.SetItemChecked(3, True)
        dialog.Button1.PerformClick()
        Assert.Equal({"energy", "trade"}, dialog.selectedItems)
    End Sub

End Class
