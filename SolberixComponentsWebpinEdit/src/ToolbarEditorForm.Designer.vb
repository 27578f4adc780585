Partial Class ToolbarEditorForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents tvwToolbar As System.Windows.Forms.TreeView
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents imlToolbar As System.Windows.Forms.ImageList
    Friend WithEvents lvwToolbar As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents mnuAddToolbar As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRemoveToolbar As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolbar As System.Windows.Forms.ContextMenu
    Friend WithEvents btnRemoveItem As System.Windows.Forms.Button
    Friend WithEvents btnAddItem As System.Windows.Forms.Button
    Friend WithEvents lvwAll As System.Windows.Forms.ListView

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ToolbarEditorForm))
        Me.tvwToolbar = New System.Windows.Forms.TreeView()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.imlToolbar = New System.Windows.Forms.ImageList(Me.components)
        Me.lvwToolbar = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.lvwAll = New System.Windows.Forms.ListView()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.mnuToolbar = New System.Windows.Forms.ContextMenu()
        Me.mnuAddToolbar = New System.Windows.Forms.MenuItem()
        Me.mnuRemoveToolbar = New System.Windows.Forms.MenuItem()
        Me.btnRemoveItem = New System.Windows.Forms.Button()
        Me.btnAddItem = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'tvwToolbar
        '
        Me.tvwToolbar.FullRowSelect = True
        Me.tvwToolbar.HideSelection = False
        Me.tvwToolbar.ImageIndex = -1
        Me.tvwToolbar.Location = New System.Drawing.Point(8, 32)
        Me.tvwToolbar.Name = "tvwToolbar"
        Me.tvwToolbar.SelectedImageIndex = -1
        Me.tvwToolbar.Size = New System.Drawing.Size(128, 256)
        Me.tvwToolbar.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(317, 296)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "&OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(397, 296)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "&Cancel"
        '
        'imlToolbar
        '
        Me.imlToolbar.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlToolbar.ImageStream = CType(resources.GetObject("imlToolbar.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlToolbar.TransparentColor = System.Drawing.Color.Transparent
        '
        'lvwToolbar
        '
        Me.lvwToolbar.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.lvwToolbar.FullRowSelect = True
        Me.lvwToolbar.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvwToolbar.HideSelection = False
        Me.lvwToolbar.Location = New System.Drawing.Point(144, 31)
        Me.lvwToolbar.Name = "lvwToolbar"
        Me.lvwToolbar.Size = New System.Drawing.Size(144, 257)
        Me.lvwToolbar.SmallImageList = Me.imlToolbar
        Me.lvwToolbar.TabIndex = 3
        Me.lvwToolbar.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        '
        'lvwAll
        '
        Me.lvwAll.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader2})
        Me.lvwAll.FullRowSelect = True
        Me.lvwAll.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvwAll.HideSelection = False
        Me.lvwAll.Location = New System.Drawing.Point(328, 30)
        Me.lvwAll.Name = "lvwAll"
        Me.lvwAll.Size = New System.Drawing.Size(144, 258)
        Me.lvwAll.SmallImageList = Me.imlToolbar
        Me.lvwAll.TabIndex = 4
        Me.lvwAll.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader2
        '
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(274, 16)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Please use right mouse button to edit toolbar settings."
        '
        'mnuToolbar
        '
        Me.mnuToolbar.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddToolbar, Me.mnuRemoveToolbar})
        '
        'mnuAddToolbar
        '
        Me.mnuAddToolbar.Index = 0
        Me.mnuAddToolbar.Text = "Add Toolbar"
        '
        'mnuRemoveToolbar
        '
        Me.mnuRemoveToolbar.Index = 1
        Me.mnuRemoveToolbar.Text = "Remove Toolbar"
        '
        'btnRemoveItem
        '
        Me.btnRemoveItem.Location = New System.Drawing.Point(292, 171)
        Me.btnRemoveItem.Name = "btnRemoveItem"
        Me.btnRemoveItem.Size = New System.Drawing.Size(32, 23)
        Me.btnRemoveItem.TabIndex = 6
        Me.btnRemoveItem.Text = ">>"
        '
        'btnAddItem
        '
        Me.btnAddItem.Location = New System.Drawing.Point(291, 107)
        Me.btnAddItem.Name = "btnAddItem"
        Me.btnAddItem.Size = New System.Drawing.Size(32, 23)
        Me.btnAddItem.TabIndex = 7
        Me.btnAddItem.Text = "<<"
        '
        'ToolbarEditorForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(478, 324)
        Me.Controls.Add(Me.btnAddItem)
        Me.Controls.Add(Me.btnRemoveItem)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lvwAll)
        Me.Controls.Add(Me.lvwToolbar)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tvwToolbar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ToolbarEditorForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "pinEdit Toolbar Designer"
        Me.ResumeLayout(False)

    End Sub

End Class
