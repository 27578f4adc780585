''' <summary>
''' Lets the user edit an encoded toolbar layout string, passed in and read back through the Toolbar
''' property. On load the string is parsed into two Toolbars collections, one for the top and one
''' for the bottom. PrepareForm then mirrors those collections in the tree view and fills the
''' palette list. Tree selection, the context-menu handlers and the add/remove buttons change the
''' collections and the list views together, linked by shared numeric ids. OK checks the item rules
''' and rebuilds the string from the collections before closing.
''' </summary>
Public Class ToolbarEditorForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'Der Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Palette of every item code offered in lvwAll, in display order, as a run of two-character
    ''' codes with no segment prefix; PrepareForm reads it two characters at a time.
    ''' </summary>
    Dim sToolbarAll As String = "SE01" & _
        "02" & _
        "03" & _
        "65" & _
        "73" & _
        "04" & _
        "05" & _
        "76" & _
        "64" & _
        "66" & _
        "06" & _
        "07" & _
        "08" & _
        "61" & _
        "77" & _
        "09" & _
        "10" & _
        "11" & _
        "60" & _
        "12" & _
        "13" & _
        "14" & _
        "15" & _
        "16" & _
        "17" & _
        "62" & _
        "57" & _
        "67" & _
        "70" & _
        "71" & _
        "72" & _
        "99" & _
        "19" & _
        "56" & _
        "20" & _
        "21" & _
        "22" & _
        "23" & _
        "24" & _
        "25" & _
        "26" & _
        "27" & _
        "28" & _
        "29" & _
        "30" & _
        "31" & _
        "32" & _
        "33" & _
        "34" & _
        "35" & _
        "36" & _
        "75" & _
        "59" & _
        "38" & _
        "39" & _
        "40" & _
        "41" & _
        "42" & _
        "43" & _
        "44" & _
        "45" & _
        "63" & _
        "46" & _
        "47" & _
        "48" & _
        "49" & _
        "50" & _
        "51" & _
        "52" & _
        "78" & _
        "37" & _
        "68" & _
        "69" & _
        "58" & _
        "18" & _
        "53" & _
        "54" & _
        "55"

    ''' <summary>
    ''' Layout string given to and returned from the form; it stays empty until the caller sets
    ''' Toolbar or OK succeeds.
    ''' </summary>
    Dim sToolbar As Object = ""
    ''' <summary>
    ''' Default layout used when none is supplied: segments split by ";", each opening with "T"
    ''' (top) or "B" (bottom) and followed by two-character item codes, where "SE" is a separator.
    ''' </summary>
    Dim sToolbarStandard As Object = "T" & _
         "01" & _
         "02" & _
         "03" & _
         "65" & _
         "73" & _
         "04" & _
         "05" & _
         "76" & _
         "64" & _
         "66" & _
         "SE" & _
         "06" & _
         "07" & _
         "08" & _
         "61" & _
         "77" & _
         "SE" & _
         "09" & _
         "10" & _
         "SE" & _
         "11" & _
         "60" & _
         "12" & _
         "13" & _
         "14" & _
         "15" & _
         "16" & _
         "17" & _
         "62" & _
         "57" & _
         "67" & _
         "70" & _
         "71" & _
         "72" & _
         "SE" & _
         "99" & _
         ";" & _
         "T" & _
         "19" & _
         "56" & _
         "20" & _
         "21" & _
         "22" & _
         "23" & _
         "24" & _
         "25" & _
         "26" & _
         "SE" & _
         "27" & _
         "28" & _
         "29" & _
         "30" & _
         "SE" & _
         "31" & _
         "32" & _
         "33" & _
         "34" & _
         "SE" & _
         "35" & _
         "36" & _
         ";" & _
         "T" & _
         "75" & _
         "59" & _
         "38" & _
         "39" & _
         "40" & _
         "41" & _
         "42" & _
         "43" & _
         "44" & _
         "45" & _
         "63" & _
         "SE" & _
         "46" & _
         "47" & _
         "SE" & _
         "48" & _
         "SE" & _
         "49" & _
         "50" & _
         "51" & _
         "52" & _
         "SE" & _
         "78" & _
         "37" & _
         "68" & _
         "69" & _
         "58" & _
         "18" & _
         ";" & _
         "B" & _
         "53" & _
         "54" & _
         "55"

    ''' <summary>
    ''' Working model of the layout, built on load and changed by every edit handler; btnOK
    ''' serialises it back into a string.
    ''' </summary>
    Dim objToolbarsTop As Toolbars
    Dim objToolbarsBottom As Toolbars

    ''' <summary>
    ''' Set by tvwToolbar_MouseDown from the clicked node's tag.
    ''' </summary>
    Dim isTop As Boolean = False
    Dim isBottom As Boolean = False

    ''' <summary>
    ''' Id of the toolbar shown in lvwToolbar, or "" when a root node is selected; the add/remove
    ''' item buttons refuse to act while it is empty.
    ''' </summary>
    Dim selectedToolbarId As String = ""
    ''' <summary>
    ''' Running ids for new items and toolbars, shared by load and the add handlers, so an id is not
    ''' handed out twice while the form is open.
    ''' </summary>
    Dim itemNumber As Integer = 1
    Dim toolbarNumber As Integer = 1

    ''' <summary>
    ''' Read by the caller after the form closes to get the edited layout; setting it before Load
    ''' decides what gets parsed.
    ''' </summary>
    Property Toolbar() As Object
        Get
            Return sToolbar
        End Get
        Set(ByVal Value As Object)
            sToolbar = Value
        End Set
    End Property 'Toolbar

    ''' <summary>
    ''' Parses sToolbar into objToolbarsTop/objToolbarsBottom and then builds the UI. Each ";"
    ''' segment becomes one Toolbar. Its first character picks the collection, and the rest is cut
    ''' into two-character item codes.
    ''' </summary>
    Private Sub ToolbarEditorForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' With no layout supplied, the editor starts from sToolbarStandard.
        If sToolbar = "" Then sToolbar = sToolbarStandard

        Dim sTBSplitString() As String = CStr(sToolbar).Split(";"c)

        objToolbarsTop = New Toolbars
        objToolbarsTop.Position = "TOP"

        objToolbarsBottom = New Toolbars
        objToolbarsBottom.Position = "BOTTOM"

        Dim objTB As Toolbars

        ' Segments are added in string order, so several "T" segments become several top toolbars
        ' in that order.
        For Ctr As Integer = 0 To sTBSplitString.Length - 1

            If sTBSplitString(Ctr).StartsWith("T") Then
                objTB = objToolbarsTop
            ElseIf sTBSplitString(Ctr).StartsWith("B") Then
                objTB = objToolbarsBottom
            Else
                ' An unknown prefix ends Load before PrepareForm runs, so the tree and palette
                ' stay empty.
                MsgBox("Unknown Toolbar key: " + sTBSplitString(Ctr).Substring(0, 1))
                Exit Sub
            End If

            ' Drops the one-character prefix, e.g. "T010203" leaves "010203".
            Dim sToolbarItems As String = sTBSplitString(Ctr).Substring(1, Len(sTBSplitString(Ctr)) - 1)

            ' VB array bounds are upper bounds, so for "010203" CInt(6 / 2) = 3 gives four slots
            ' (0..3); the loops stop at Length - 2 so the spare last slot is never used.
            Dim sSplitString(CInt(Len(sToolbarItems) / 2)) As String

            ' Cuts the codes at offsets 0, 2, 4: "01", "02", "03".
            For IC As Integer = 0 To sSplitString.Length - 2
                sSplitString(IC) = sToolbarItems.Substring(IC * 2, 2)
            Next

            ' The toolbar id is taken from toolbarNumber, and PrepareForm copies it into the tree
            ' node tag, which GetSelectedToolbar later matches.
            Dim objToolbar As New Toolbar(toolbarNumber)
            toolbarNumber += 1

            ' Each code becomes a ToolbarItem with a fresh itemNumber id, a display name and an
            ' image index looked up from the code.
            For IC As Integer = 0 To sSplitString.Length - 2
                objToolbar.Add(New ToolbarItem(itemNumber, sSplitString(IC), getItemName(sSplitString(IC)), getItemImage(sSplitString(IC))))
                itemNumber += 1
            Next

            objTB.Add(objToolbar)

        Next

        PrepareForm(objToolbarsTop, objToolbarsBottom)

    End Sub

    ''' <summary>
    ''' Builds the tree with two root nodes tagged "U" (Top) and "L" (Bottom), each holding one
    ''' "Toolbar" child per toolbar whose tag is that toolbar's id. It also fills the palette from
    ''' sToolbarAll. CountTB is counted but not read.
    ''' </summary>
    Private Function PrepareForm(ByVal objTBTop As Toolbars, ByVal objTBBottom As Toolbars)

        ' Tree View erzeugen

        Dim objTV As New TreeNode

        ' The root tags "U" and "L" are what mnuAddToolbar and mnuRemoveToolbar test to tell roots
        ' from toolbar nodes.
        objTV.Tag = "U"
        objTV.Text = "Top"

        tvwToolbar.Nodes.Add(objTV)

        Dim CountTB As Integer

        Dim objToolbar As Toolbar

        If Not objTBTop Is Nothing Then

            If objTBTop.Items.Count > 0 Then
                For Each objToolbar In objTBTop.Items
                    Dim objTVItem As New TreeNode("Toolbar")
                    objTVItem.Tag = objToolbar.Id
                    objTV.Nodes.Add(objTVItem)
                    CountTB += 1
                Next
            End If

            objTV.Expand()

        End If

        ' The variable is reused for the bottom root; the top root is already in the tree, so it
        ' is not lost.
        objTV = New TreeNode

        objTV.Tag = "L"
        objTV.Text = "Bottom"

        tvwToolbar.Nodes.Add(objTV)

        CountTB = 0

        If Not objTBBottom Is Nothing Then

            If objTBBottom.Items.Count > 0 Then
                For Each objToolbar In objTBBottom.Items
                    Dim objTVItem As New TreeNode("Toolbar")
                    objTVItem.Tag = objToolbar.Id
                    objTV.Nodes.Add(objTVItem)
                    CountTB += 1
                Next
            End If

            objTV.Expand()

        End If

        ' Attaches the add/remove toolbar menu to the tree; tvwToolbar_MouseDown selects the node
        ' under the cursor so the menu acts on it.
        tvwToolbar.ContextMenu = mnuToolbar

        ' Toolbar ListView erzeugen

        lvwAll.Clear()
        lvwAll.Columns.Add("", 120, HorizontalAlignment.Left)

        ' Steps two characters at a time, one palette entry per code; the entry's Tag keeps the
        ' raw code, which btnAddItem copies into the new ToolbarItem.
        For Ctr As Integer = 0 To Len(sToolbarAll) - 1 Step 2

            Dim sNum As String = sToolbarAll.Substring(Ctr, 2)

            Dim lvwItem As New ListViewItem

            lvwItem.Text = getItemName(sNum)
            lvwItem.Tag = sNum
            lvwItem.ImageIndex = getItemImage(sNum)

            lvwAll.Items.Add(lvwItem)

        Next

    End Function

    ''' <summary>
    ''' Closes without assigning Toolbar, so the caller's value is left as it was.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Showing a toolbar's items depends on the selected node's tag. A toolbar node's tag is its
    ''' id, so a lookup succeeds and its items are listed. A root tag finds no toolbar, which clears
    ''' selectedToolbarId and leaves lvwToolbar as it was.
    ''' </summary>
    Private Sub tvwToolbar_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwToolbar.AfterSelect

        ' Liste anzeigen

        Dim sObjTV As String = tvwToolbar.SelectedNode.Tag

        Dim objToolbar As Toolbar = GetSelectedToolbar(sObjTV)

        If Not objToolbar Is Nothing Then
            selectedToolbarId = objToolbar.Id
            ListToolbar(objToolbar)
        Else
            selectedToolbarId = ""
        End If

    End Sub

    ''' <summary>
    ''' Redraws lvwToolbar from the toolbar's items. Each list item's Tag is the ToolbarItem id, so
    ''' btnRemoveItem can pass the tag straight to Toolbar.Remove.
    ''' </summary>
    Private Sub ListToolbar(ByVal objToolbar As Toolbar)

        lvwToolbar.Clear()
        lvwToolbar.Columns.Add("", 120, HorizontalAlignment.Left)

        Dim objTBItem As ToolbarItem

        For Each objTBItem In objToolbar.Items

            Dim lvwItem As New ListViewItem

            lvwItem.Text = objTBItem.Name
            lvwItem.Tag = objTBItem.Id
            lvwItem.ImageIndex = objTBItem.Image

            lvwToolbar.Items.Add(lvwItem)

        Next

    End Sub

    ''' <summary>
    ''' Adds an empty toolbar under the root of the selected node: a root is used directly and a
    ''' toolbar node is replaced by its parent. The new node's tag and the new Toolbar share the
    ''' current toolbarNumber.
    ''' </summary>
    Private Sub mnuAddToolbar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddToolbar.Click

        Dim nodValue As New TreeNode
        Dim parNode As TreeNode

        If Not tvwToolbar.SelectedNode Is Nothing Then

            If tvwToolbar.SelectedNode.Parent Is Nothing Then
                parNode = tvwToolbar.SelectedNode
            Else
                parNode = tvwToolbar.SelectedNode.Parent
            End If

            Dim sObjTV As String = parNode.Tag

            ' The root tag picks which collection gets the new toolbar, keeping tree and model in
            ' step.
            If sObjTV = "U" Then
                nodValue.Text = "Toolbar"
                nodValue.Tag = toolbarNumber
                parNode.Nodes.Add(nodValue)
                objToolbarsTop.Add(New Toolbar(toolbarNumber))
            End If

            If sObjTV = "L" Then
                nodValue.Text = "Toolbar"
                nodValue.Tag = toolbarNumber
                parNode.Nodes.Add(nodValue)
                objToolbarsBottom.Add(New Toolbar(toolbarNumber))
            End If

            ' Advanced even if the root tag matched neither case, which only skips a number.
            toolbarNumber += 1

        End If

    End Sub

    ''' <summary>
    ''' Removes the selected toolbar node from the tree, then asks both collections to remove that
    ''' id, so the caller does not need to know which side the node was on.
    ''' </summary>
    Private Sub mnuRemoveToolbar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveToolbar.Click

        Dim nodValue As New TreeNode
        Dim nodInfo As TreeNode
        Dim CurrCtr As Integer

        If Not tvwToolbar.SelectedNode Is Nothing Then
            nodInfo = tvwToolbar.SelectedNode

            ' Roots are refused with a message so the Top/Bottom structure always stays.
            Select Case CStr(nodInfo.Tag)
                Case "U", "L"
                    MsgBox("Root nodes can't be removed !", MsgBoxStyle.Information, "pinEdit Toolbar Designer")
                    Exit Sub
                Case Else

                    nodInfo.Remove()
                    objToolbarsTop.Remove(nodInfo.Tag)
                    objToolbarsBottom.Remove(nodInfo.Tag)

                    Exit Select
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Serialises top then bottom with GetString, joined by ";", and then runs the checks. The
    ''' result is stored in Toolbar only if every check passes; any failure shows a message and
    ''' keeps the form open.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Dim sResult As String = ""

        If Not objToolbarsTop Is Nothing Then
            sResult += objToolbarsTop.GetString
        End If

        If Not objToolbarsBottom Is Nothing Then
            If Len(objToolbarsTop.GetString) > 0 Then sResult += ";"
            sResult += objToolbarsBottom.GetString
        End If

        ' Trims a trailing ";" left when the bottom part adds nothing.
        If sResult.EndsWith(";") Then sResult = sResult.Substring(0, Len(sResult) - 1)

        ' A layout with at least one item needs at least 3 characters, e.g. "T01"; anything
        ' shorter is refused.
        If Len(sResult) < 3 Then
            MsgBox("Please define a minimum of one toolbar item !", MsgBoxStyle.Exclamation, "pinEdit Toolbar Designer")
            Exit Sub
        End If

        ' Per getItemName, codes "50", "51" and "52" (Insert/Create/Remove Text) are each accepted
        ' only if "49" (Text Module) is also placed. The number 50 is converted to the string "50"
        ' for the String parameter.
        If IsItemUsed(50) And Not IsItemUsed("49") Then
            MsgBox("If you want to use the 'Insert text module' function please configure the 'text module' too !", MsgBoxStyle.Information, "pinEdit Toolbar Designer")
            Exit Sub
        End If

        If IsItemUsed(51) And Not IsItemUsed("49") Then
            MsgBox("If you want to use the 'Create text module' function please configure the 'text module' too !", MsgBoxStyle.Information, "pinEdit Toolbar Designer")
            Exit Sub
        End If

        If IsItemUsed(52) And Not IsItemUsed("49") Then
            MsgBox("If you want to use the 'Remove text module' function please configure the 'text module' too !", MsgBoxStyle.Information, "pinEdit Toolbar Designer")
            Exit Sub
        End If

        ' Goes through the property so the caller reads the new layout after Close.
        Toolbar = sResult

        Me.Close()

    End Sub

    ''' <summary>
    ''' Removes the selected entries in lvwToolbar from both the list and the current toolbar,
    ''' matching each by the item id stored in the entry's Tag.
    ''' </summary>
    Private Sub btnRemoveItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveItem.Click

        If lvwToolbar.SelectedItems.Count > 0 Then

            If selectedToolbarId = "" Then
                MsgBox("Please select a toolbar item !", MsgBoxStyle.Information, "pinEdit Toolbar Designer")
                Exit Sub
            End If

            Dim objLVItem As ListViewItem
            For Each objLVItem In lvwToolbar.SelectedItems

                ' The toolbar is looked up by selectedToolbarId, set in tvwToolbar_AfterSelect, so
                ' removal always targets the toolbar being displayed.
                Dim objToolbar As Toolbar = GetSelectedToolbar(selectedToolbarId)
                objToolbar.Remove(objLVItem.Tag)
                lvwToolbar.Items.Remove(objLVItem)
            Next

        Else
            MsgBox("Please select a toolbar item !", MsgBoxStyle.Information, "pinEdit Toolbar Designer")
        End If

    End Sub

    ''' <summary>
    ''' Copies each selected palette entry into the current toolbar. Each copy gets a new itemNumber
    ''' id, so the same code can appear more than once, e.g. several "SE" separators.
    ''' </summary>
    Private Sub btnAddItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddItem.Click

        If lvwAll.SelectedItems.Count > 0 Then

            If selectedToolbarId = "" Then
                MsgBox("Please select a toolbar item !", MsgBoxStyle.Information, "pinEdit Toolbar Designer")
                Exit Sub
            End If

            Dim objLVItem As ListViewItem
            For Each objLVItem In lvwAll.SelectedItems

                Dim lvNew As New ListViewItem

                lvNew.Text = objLVItem.Text
                ' The list entry and the new ToolbarItem share this id, which keeps a later
                ' btnRemoveItem able to find the model item.
                lvNew.Tag = itemNumber
                lvNew.ImageIndex = objLVItem.ImageIndex

                lvwToolbar.Items.Add(lvNew)

                ' The palette entry's Tag holds the two-character code, which becomes the item key
                ' that IsItemUsed and serialisation read.
                Dim objTB As New ToolbarItem(itemNumber, objLVItem.Tag, objLVItem.Text, objLVItem.ImageIndex)
                Dim objToolbar As Toolbar = GetSelectedToolbar(selectedToolbarId)
                objToolbar.Add(objTB)

                itemNumber += 1

            Next

        Else
            MsgBox("Please select an item !", MsgBoxStyle.Information, "pinEdit Toolbar Designer")
        End If

    End Sub

    ''' <summary>
    ''' Maps a two-character code to its display name. A code with no Case returns Nothing, because
    ''' there is no Case Else.
    ''' </summary>
    Private Function getItemName(ByVal sNumber As String) As String

        Select Case sNumber
            Case "SE"
                Return "Separator"
            Case "01"
                Return "New"
            Case "02"
                Return "Open"
            Case "03"
                Return "Save"
            Case "04"
                Return "Search"
            Case "05"
                Return "Print"
            Case "06"
                Return "Cut"
            Case "07"
                Return "Copy"
            Case "08"
                Return "Paste"
            Case "09"
                Return "Undo"
            Case "10"
                Return "Redo"
            Case "11"
                Return "Link"
            Case "12"
                Return "Image"
            Case "13"
                Return "Table"
            Case "14"
                Return "Rule"
            Case "15"
                Return "Character"
            Case "16"
                Return "Date"
            Case "17"
                Return "Time"
            Case "18"
                Return "Zoom"
            Case "19"
                Return "Style"
            Case "20"
                Return "Font"
            Case "21"
                Return "Fontsize"
            Case "22"
                Return "Bold"
            Case "23"
                Return "Italic"
            Case "24"
                Return "Underline"
            Case "25"
                Return "Superscript"
            Case "26"
                Return "Subscript"
            Case "27"
                Return "Justify left"
            Case "28"
                Return "Justify Center"
            Case "29"
                Return "Justify Right"
            Case "30"
                Return "Justify Full"
            Case "31"
                Return "Ordered List"
            Case "32"
                Return "Unordered List"
            Case "33"
                Return "Indent"
            Case "34"
                Return "Outdent"
            Case "35"
                Return "Forecolor"
            Case "36"
                Return "Backcolor"
            Case "37"
                Return "Remove Format"
            Case "38"
                Return "Insert Label"
            Case "39"
                Return "Insert Button"
            Case "40"
                Return "Insert Input"
            Case "41"
                Return "Insert check"
            Case "42"
                Return "Insert Option"
            Case "43"
                Return "Insert Combo"
            Case "44"
                Return "Insert List"
            Case "45"
                Return "Insert Area"
            Case "46"
                Return "Insert Container"
            Case "47"
                Return "Insert Subpage"
            Case "48"
                Return "Absolute"
            Case "49"
                Return "Text Module"
            Case "50"
                Return "Insert Text"
            Case "51"
                Return "Create Text"
            Case "52"
                Return "Remove Text"
            Case "53"
                Return "Edit Mode"
            Case "54"
                Return "HTML Mode"
            Case "55"
                Return "Preview Mode"
            Case "56"
                Return "Format"
            Case "57"
                Return "Page Break"
            Case "58"
                Return "Select All"
            Case "59"
                Return "Form"
            Case "60"
                Return "Anchor"
            Case "61"
                Return "Paste from Word"
            Case "62"
                Return "Marquee"
            Case "63"
                Return "Insert Hidden"
            Case "64"
                Return "Spell Checker"
            Case "65"
                Return "Save As"
            Case "66"
                Return "Upload"
            Case "67"
                Return "Insert Paragraph"
            Case "68"
                Return "Return Mode"
            Case "69"
                Return "Table Highlight"
            Case "70"
                Return "Flash"
            Case "71"
                Return "Media"
            Case "72"
                Return "Editable"
            Case "73"
                Return "Save local"
            Case "74"
                Return "Template"
            Case "75"
                Return "Page properties"
            Case "76"
                Return "Print preview"
            Case "77"
                Return "Paste text"
            Case "78"
                Return "Full size"
            Case "99"
                Return "Help"
        End Select

    End Function

    ''' <summary>
    ''' Maps a code to an image index for the list views. Several codes share an index, and unknown
    ''' codes fall back to 0, the same index as "SE".
    ''' </summary>
    Private Function getItemImage(ByVal sNumber As String) As Integer

        Select Case sNumber
            Case "SE"
                Return 0
            Case "01"
                Return 1
            Case "02"
                Return 2
            Case "03"
                Return 3
            Case "04"
                Return 4
            Case "05"
                Return 5
            Case "06"
                Return 6
            Case "07"
                Return 7
            Case "08"
                Return 8
            Case "09"
                Return 9
            Case "10"
                Return 10
            Case "11"
                Return 11
            Case "12"
                Return 12
            Case "13"
                Return 13
            Case "14"
                Return 14
            Case "15"
                Return 15
            Case "16"
                Return 16
            Case "17"
                Return 17
            Case "18"
                Return 39
            Case "19"
                Return 39
            Case "20"
                Return 39
            Case "21"
                Return 39
            Case "22"
                Return 18
            Case "23"
                Return 19
            Case "24"
                Return 20
            Case "25"
                Return 21
            Case "26"
                Return 22
            Case "27"
                Return 23
            Case "28"
                Return 24
            Case "29"
                Return 25
            Case "30"
                Return 26
            Case "31"
                Return 27
            Case "32"
                Return 28
            Case "33"
                Return 29
            Case "34"
                Return 30
            Case "35"
                Return 31
            Case "36"
                Return 32
            Case "37"
                Return 33
            Case "38"
                Return 34
            Case "39"
                Return 35
            Case "40"
                Return 36
            Case "41"
                Return 37
            Case "42"
                Return 38
            Case "43"
                Return 39
            Case "44"
                Return 40
            Case "45"
                Return 41
            Case "46"
                Return 42
            Case "47"
                Return 43
            Case "48"
                Return 44
            Case "49"
                Return 39
            Case "50"
                Return 45
            Case "51"
                Return 46
            Case "52"
                Return 47
            Case "53"
                Return 48
            Case "54"
                Return 49
            Case "55"
                Return 50
            Case "56"
                Return 39
            Case "57"
                Return 52
            Case "58"
                Return 53
            Case "59"
                Return 54
            Case "60"
                Return 55
            Case "61"
                Return 56
            Case "62"
                Return 57
            Case "63"
                Return 58
            Case "64"
                Return 59
            Case "65"
                Return 60
            Case "66"
                Return 61
            Case "67"
                Return 62
            Case "68"
                Return 63
            Case "69"
                Return 64
            Case "70"
                Return 65
            Case "71"
                Return 66
            Case "72"
                Return 67
            Case "73"
                Return 68
            Case "74"
                Return 69
            Case "75"
                Return 70
            Case "76"
                Return 71
            Case "77"
                Return 72
            Case "78"
                Return 73
            Case "99"
                Return 51
            Case Else
                Return 0
        End Select

    End Function

    ''' <summary>
    ''' Right-clicking does not select a node by itself, so mouse down selects the node under the
    ''' cursor. This lets the context menu and AfterSelect act on the clicked node.
    ''' </summary>
    Private Sub tvwToolbar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvwToolbar.MouseDown

        Dim objNode As TreeNode = tvwToolbar.GetNodeAt(e.X, e.Y)

        If objNode IsNot Nothing Then
            tvwToolbar.SelectedNode = objNode
            Dim sTag As String = tvwToolbar.SelectedNode.Tag
            ' Root tags "U"/"L" and numeric toolbar ids are told apart only by their first
            ' character. A toolbar node's tag such as "3" matches neither "U" nor "T", so it sets
            ' isBottom.
            If sTag.StartsWith("U") Or sTag.StartsWith("T") Then
                isTop = True
                isBottom = False
            Else
                isTop = False
                isBottom = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Linear search over every item of every top and bottom toolbar for a matching key; it returns
    ''' on the first hit and gives False when both collections hold no such item.
    ''' </summary>
    Private Function IsItemUsed(ByVal sNumber As String) As Boolean

        Dim objToolbar As Toolbar
        Dim objToolbarItem As ToolbarItem

        For Each objToolbar In objToolbarsTop.Items
            For Each objToolbarItem In objToolbar.Items
                If objToolbarItem.Key = sNumber Then Return True
            Next
        Next

        For Each objToolbar In objToolbarsBottom.Items
            For Each objToolbarItem In objToolbar.Items
                If objToolbarItem.Key = sNumber Then Return True
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' Finds a toolbar by id, searching top then bottom. Exit For ends only the current loop, so
    ''' the bottom loop still runs, and a later match there would replace the result. If nothing
    ''' matches, the function's default value Nothing is returned, which callers check or rely on.
    ''' </summary>
    Private Function GetSelectedToolbar(ByVal sToolbarId As String) As Toolbar

        Dim objToolbar As Toolbar

        For Each objToolbar In objToolbarsTop.Items
            If objToolbar.Id = sToolbarId Then
                GetSelectedToolbar = objToolbar
                Exit For
            End If
        Next

        For Each objToolbar In objToolbarsBottom.Items
            If objToolbar.Id = sToolbarId Then
                GetSelectedToolbar = objToolbar
                Exit For
            End If
        Next

    End Function

End Class
