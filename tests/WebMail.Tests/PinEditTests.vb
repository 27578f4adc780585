Imports System.Collections.Specialized
Imports System.Web.UI
Imports System.Windows.Forms.Design
Imports WinForms = System.Windows.Forms
Imports Solberix.Components.Web.pinEdit
Imports Xunit

''' <summary>
''' The pinEdit control's postback, its toolbar string and the design-time toolbar editor, which opens
''' under Mono's Windows Forms (./test runs the tests on an Xvfb display).
''' </summary>
Public Class PinEditTests

    ''' <summary>
    ''' The item IDs are the first ToolbarItem argument and the second is the key that appears in
    ''' the string. The asserts show that each toolbar's keys are joined behind a position letter,
    ''' and that toolbars are separated by ";".
    ''' </summary>
    <Fact>
    Public Sub ToolbarsJoinTheirItemKeysUnderTheirPosition()
        Dim oTop As New Toolbars
        Dim oFirst As New Toolbar("1")
        Dim oSecond As New Toolbar("2")

        oFirst.Add(New ToolbarItem("1", "01", "New", 1))
        oFirst.Add(New ToolbarItem("2", "SE", "Separator", 0))
        oFirst.Add(New ToolbarItem("3", "02", "Open", 2))
        ' Remove takes an item ID, so "02" drops out of the expected string while "SE" stays in.
        oFirst.Remove("3")
        oSecond.Add(New ToolbarItem("4", "53", "Edit mode", 48))
        oTop.Add(oFirst)
        oTop.Add(oSecond)
        ' With no Position set, the prefix is "B". After Position = "TOP" the asserted prefix
        ' becomes "T".
        Assert.Equal("B01SE;B53", oTop.GetString())
        oTop.Position = "TOP"
        Assert.Equal("T01SE;T53", oTop.GetString())
        ' Adding an item whose ID "1" is already in the toolbar must throw ArgumentException
        ' rather than replace the item.
        Dim oDuplicate As Action = Sub() oFirst.Add(New ToolbarItem("1", "03", "Save", 3))
        Assert.Throws(Of ArgumentException)(oDuplicate)
    End Sub

    <Fact>
    Public Sub PostedStateBecomesTheTextAndRaisesChangeWhenItDiffers()
        Dim oEditor As New pinEdit
        Dim oPost As New NameValueCollection
        Dim iChanges As Integer

        ' The ID names the posted field: "pinEditor" is read from "__pinEditor_State".
        oEditor.ID = "pinEditor"
        oEditor.Text = "<p>old</p>"
        AddHandler oEditor.Change, Sub(sender, e) iChanges += 1
        oPost("__pinEditor_State") = "<p>new</p>"
        Post(oEditor, oPost)
        Assert.Equal("<p>new</p>", oEditor.Text)
        Assert.Equal(1, iChanges)
        ' Posting the same state again must not raise Change. Post asserts True from LoadPostData
        ' on both posts, so it is the control that tells the unchanged text apart, not the return
        ' value.
        Post(oEditor, oPost)
        Assert.Equal(1, iChanges)
    End Sub

    ''' <summary>
    ''' Post takes the interface type so the test can call these two members, as the page framework
    ''' does on a postback.
    ''' </summary>
    Private Shared Sub Post(ByVal oEditor As IPostBackDataHandler, ByVal oPost As NameValueCollection)
        Assert.True(oEditor.LoadPostData("pinEditor", oPost))
        oEditor.RaisePostDataChangedEvent()
    End Sub

    <Fact>
    Public Sub ToolbarEditorHandsBackTheToolbarOnlyWhenItsChecksPass()
        Dim oDialog As New EditorService

        ' Insert text module (50) needs the text module (49): OK is refused until 49 is added.
        oDialog.Script = Sub(f)
                             ' The check fails here because 50 is on the toolbar without 49. The
                             ' message box opens inside PerformClick, and the service's timer
                             ' closes and counts it, which lets the click return.
                             Click(f, "btnOK")
                             Assert.Equal(1, oDialog.Messages)
                             Assert.True(f.Visible)
                             ' Item 49 is added only once the toolbar node is selected, and it
                             ' lands at the end: "T0150" becomes "T015049".
                             SelectToolbar(f)
                             SelectItem(f, "lvwAll", "49")
                             Click(f, "btnAddItem")
                             Click(f, "btnOK")
                         End Sub
        Assert.Equal("T015049", Edit(oDialog, "T0150"))
        Assert.False(oDialog.Form.Visible)

        ' A toolbar with no item left is refused; Cancel hands back the toolbar it was given.
        oDialog = New EditorService
        oDialog.Script = Sub(f)
                             SelectToolbar(f)
                             ' With Nothing as the tag, the first row is taken, which is the
                             ' toolbar's only item, 01. Removing it leaves an empty toolbar.
                             SelectItem(f, "lvwToolbar", Nothing)
                             Click(f, "btnRemoveItem")
                             Click(f, "btnOK")
                             Assert.Equal(1, oDialog.Messages)
                             Click(f, "btnCancel")
                         End Sub
        Assert.Equal("T01", Edit(oDialog, "T01"))

        ' Remove Toolbar takes the toolbar's node out of the tree as well.
        oDialog = New EditorService
        oDialog.Script = Sub(f)
                             Dim oTree As WinForms.TreeView = CType(f.Controls("tvwToolbar"), WinForms.TreeView)
                             ' Nodes(0) is the root, and its children are the toolbars in order,
                             ' so Nodes(1) is "T53". Context menu entry 1 is Remove Toolbar.
                             oTree.SelectedNode = oTree.Nodes(0).Nodes(1)
                             oTree.ContextMenu.MenuItems(1).PerformClick()
                             Assert.Equal(1, oTree.Nodes(0).Nodes.Count)
                             Click(f, "btnOK")
                         End Sub
        Assert.Equal("T01", Edit(oDialog, "T01;T53"))
    End Sub

    Private Shared Function Edit(ByVal oDialog As EditorService, ByVal sToolbar As String) As String
        ' There is no type descriptor context. The EditorService is both the service provider and
        ' the dialog service that EditValue reaches through it.
        Return CStr(New ToolbarEditor().EditValue(Nothing, oDialog, sToolbar))
    End Function

    Private Shared Sub Click(ByVal oForm As WinForms.Form, ByVal sButton As String)
        CType(oForm.Controls(sButton), WinForms.Button).PerformClick()
    End Sub

    Private Shared Sub SelectToolbar(ByVal oForm As WinForms.Form)
        Dim oTree As WinForms.TreeView = CType(oForm.Controls("tvwToolbar"), WinForms.TreeView)
        oTree.SelectedNode = oTree.Nodes(0).Nodes(0)
    End Sub

    ''' <summary>Selects the list's row with this tag (Nothing: its first row).</summary>
    Private Shared Sub SelectItem(ByVal oForm As WinForms.Form, ByVal sList As String, ByVal sTag As String)
        ' The loop stops at the first match. If no row matches, nothing is selected and the later
        ' clicks act on an empty selection.
        For Each oItem As WinForms.ListViewItem In CType(oForm.Controls(sList), WinForms.ListView).Items
            If sTag Is Nothing OrElse CStr(oItem.Tag) = sTag Then
                oItem.Selected = True
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows the form as the designer's dialog service would and runs the script on it; a timer closes
    ''' and counts each message box the form opens meanwhile.
    ''' </summary>
    Private Class EditorService
        Implements IServiceProvider, IWindowsFormsEditorService

        ''' <summary>
        ''' Script runs the whole interaction and must close or hide the form itself. ShowDialog
        ''' returns once Script returns.
        ''' </summary>
        Public Script As Action(Of WinForms.Form)
        Public Form As WinForms.Form
        ''' <summary>
        ''' Messages counts one for each form the timer closed, that is, each message box the dialog
        ''' raised.
        ''' </summary>
        Public Messages As Integer

        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            ' Only IWindowsFormsEditorService is served. Every other service type gets Nothing.
            Return If(serviceType Is GetType(IWindowsFormsEditorService), Me, Nothing)
        End Function

        Public Function ShowDialog(ByVal dialog As WinForms.Form) As WinForms.DialogResult Implements IWindowsFormsEditorService.ShowDialog
            Dim oTimer As New WinForms.Timer
            Form = dialog
            oTimer.Interval = 50
            ' A Windows Forms timer ticks on this thread only while messages are pumped, for
            ' instance inside a message box's modal loop. Each tick closes at most one form other
            ' than the dialog.
            AddHandler oTimer.Tick, Sub()
                                        For Each oOpen As WinForms.Form In WinForms.Application.OpenForms
                                            If oOpen IsNot dialog Then
                                                Messages += 1
                                                oOpen.Close()
                                                Exit For
                                            End If
                                        Next
                                    End Sub
            oTimer.Start()
            ' Show is used instead of ShowDialog so control comes straight back and Script can
            ' drive the form on the same thread.
            dialog.Show()
            Script(dialog)
            oTimer.Stop()
            ' The result is whatever DialogResult the form holds once Script ends.
            Return dialog.DialogResult
        End Function

        Public Sub CloseDropDown() Implements IWindowsFormsEditorService.CloseDropDown
        End Sub

        Public Sub DropDownControl(ByVal control As WinForms.Control) Implements IWindowsFormsEditorService.DropDownControl
        End Sub
    End Class

End Class
