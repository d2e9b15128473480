<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CategoryBrowserControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CategoryBrowserControl))
        Me.ChildListView = New System.Windows.Forms.ListView()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.OpenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenCategoryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenReleaseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowTagsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowUpdatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyReleasesToolStripMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenLinkToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TagTextBox = New System.Windows.Forms.TextBox()
        Me.PageNext = New System.Windows.Forms.Button()
        Me.PageNo = New System.Windows.Forms.TextBox()
        Me.PagePrev = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ChildListView
        '
        Me.ChildListView.ContextMenuStrip = Me.ContextMenuStrip1
        Me.ChildListView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChildListView.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ChildListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.ChildListView.LabelWrap = False
        Me.ChildListView.Location = New System.Drawing.Point(0, 51)
        Me.ChildListView.Name = "ChildListView"
        Me.ChildListView.Size = New System.Drawing.Size(383, 259)
        Me.ChildListView.SmallImageList = Me.ImageList1
        Me.ChildListView.TabIndex = 1
        Me.ChildListView.UseCompatibleStateImageBehavior = False
        Me.ChildListView.View = System.Windows.Forms.View.List
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenToolStripMenuItem, Me.OpenCategoryToolStripMenuItem, Me.OpenReleaseToolStripMenuItem, Me.ShowTagsToolStripMenuItem, Me.ShowUpdatesToolStripMenuItem, Me.ToolStripSeparator1, Me.CopyToolStripMenuItem, Me.CopyReleasesToolStripMenu, Me.ToolStripSeparator2, Me.OpenLinkToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(187, 192)
        '
        'OpenToolStripMenuItem
        '
        Me.OpenToolStripMenuItem.Name = "OpenToolStripMenuItem"
        Me.OpenToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.OpenToolStripMenuItem.Text = "Open"
        '
        'OpenCategoryToolStripMenuItem
        '
        Me.OpenCategoryToolStripMenuItem.Name = "OpenCategoryToolStripMenuItem"
        Me.OpenCategoryToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.OpenCategoryToolStripMenuItem.Text = "Jump to Category"
        '
        'OpenReleaseToolStripMenuItem
        '
        Me.OpenReleaseToolStripMenuItem.Name = "OpenReleaseToolStripMenuItem"
        Me.OpenReleaseToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.OpenReleaseToolStripMenuItem.Text = "Jump to Release"
        '
        'ShowTagsToolStripMenuItem
        '
        Me.ShowTagsToolStripMenuItem.Name = "ShowTagsToolStripMenuItem"
        Me.ShowTagsToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.ShowTagsToolStripMenuItem.Text = "Filter by Tags..."
        '
        'ShowUpdatesToolStripMenuItem
        '
        Me.ShowUpdatesToolStripMenuItem.Name = "ShowUpdatesToolStripMenuItem"
        Me.ShowUpdatesToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.ShowUpdatesToolStripMenuItem.Text = "Show Release Dates..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(183, 6)
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        '
        'CopyReleasesToolStripMenu
        '
        Me.CopyReleasesToolStripMenu.Name = "CopyReleasesToolStripMenu"
        Me.CopyReleasesToolStripMenu.Size = New System.Drawing.Size(186, 22)
        Me.CopyReleasesToolStripMenu.Text = "Copy As Of..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(183, 6)
        '
        'OpenLinkToolStripMenuItem
        '
        Me.OpenLinkToolStripMenuItem.Name = "OpenLinkToolStripMenuItem"
        Me.OpenLinkToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.OpenLinkToolStripMenuItem.Text = "Browse Web Link"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "folder.ico")
        Me.ImageList1.Images.SetKeyName(1, "Series.ico")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Padding = New System.Windows.Forms.Padding(0)
        Me.MenuStrip1.Size = New System.Drawing.Size(383, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'Timer2
        '
        Me.Timer2.Interval = 1000
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Controls.Add(Me.Label2)
        Me.FlowLayoutPanel2.Controls.Add(Me.TagTextBox)
        Me.FlowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(0, 24)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(383, 27)
        Me.FlowLayoutPanel2.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(62, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Search For:"
        '
        'TagTextBox
        '
        Me.TagTextBox.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.TagTextBox.Location = New System.Drawing.Point(74, 3)
        Me.TagTextBox.Margin = New System.Windows.Forms.Padding(6, 3, 3, 3)
        Me.TagTextBox.Name = "TagTextBox"
        Me.TagTextBox.Size = New System.Drawing.Size(284, 20)
        Me.TagTextBox.TabIndex = 0
        '
        'PageNext
        '
        Me.PageNext.Enabled = False
        Me.PageNext.Location = New System.Drawing.Point(228, 3)
        Me.PageNext.Name = "PageNext"
        Me.PageNext.Size = New System.Drawing.Size(41, 20)
        Me.PageNext.TabIndex = 9
        Me.PageNext.Text = " >"
        Me.PageNext.UseVisualStyleBackColor = True
        '
        'PageNo
        '
        Me.PageNo.Enabled = False
        Me.PageNo.Location = New System.Drawing.Point(180, 3)
        Me.PageNo.Name = "PageNo"
        Me.PageNo.Size = New System.Drawing.Size(42, 20)
        Me.PageNo.TabIndex = 11
        Me.PageNo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'PagePrev
        '
        Me.PagePrev.Enabled = False
        Me.PagePrev.Location = New System.Drawing.Point(133, 3)
        Me.PagePrev.Name = "PagePrev"
        Me.PagePrev.Size = New System.Drawing.Size(41, 20)
        Me.PagePrev.TabIndex = 10
        Me.PagePrev.Text = "< "
        Me.PagePrev.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel1)
        Me.FlowLayoutPanel1.Controls.Add(Me.PagePrev)
        Me.FlowLayoutPanel1.Controls.Add(Me.PageNo)
        Me.FlowLayoutPanel1.Controls.Add(Me.PageNext)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 310)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(383, 26)
        Me.FlowLayoutPanel1.TabIndex = 3
        '
        'Panel1
        '
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(124, 23)
        Me.Panel1.TabIndex = 12
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(160, 140)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Visible = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(91, 160)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(200, 20)
        Me.ProgressBar1.TabIndex = 14
        Me.ProgressBar1.Visible = False
        '
        'CategoryBrowserControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.ChildListView)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.FlowLayoutPanel2)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Name = "CategoryBrowserControl"
        Me.Size = New System.Drawing.Size(383, 336)
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel2.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ChildListView As System.Windows.Forms.ListView
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents OpenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Timer1 As Timer
    Friend WithEvents ShowUpdatesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Timer2 As Timer
    Friend WithEvents OpenCategoryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenLinkToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenReleaseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ShowTagsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyReleasesToolStripMenu As ToolStripMenuItem
    Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
    Friend WithEvents TagTextBox As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents PageNext As Button
    Friend WithEvents PageNo As TextBox
    Friend WithEvents PagePrev As Button
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents ProgressBar1 As ProgressBar
End Class
