Option Strict Off
Option Explicit On

''' <summary>
''' A container for the tree view nodes
''' </summary>
''' <remarks>This class provides a collection of nodes</remarks>
Public Class ASPNodes
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' Deepest Level reached by any node added under a relative. It starts at 0, and top-level
    ''' nodes never raise it.
    ''' </summary>
    Private m_LastLevel As Integer
    Private mCol As New Collection
    ''' <summary>
    ''' The node from the previous call to Add. The next Add starts its search from here, and
    ''' only the normal path through Add overwrites it.
    ''' </summary>
    Private objPrevNode As ASPNode

    Friend ReadOnly Property LastLevel() As Integer
        Get
            LastLevel = m_LastLevel
        End Get
    End Property

    ''' <summary>
    ''' Method to return the node specified by the index key
    ''' </summary>
    ''' <param name="vntIndexKey">Search key for this collection</param>
    ''' <returns>The ASPNode requested or Nothing if not found</returns>
    ''' <remarks>If the node is not found, an error is not generated!</remarks>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As ASPNode
        Get
            'used when retrieving a node from a collecion
            'vntIndexKey contains either the Index or Key to the collection,
            'this is why it is declared as a Variant
            'Syntax: Set foo = x.Item(xyz) or Set foo = x.Item(5)
            On Error Resume Next
            ' With errors suppressed, an unknown key or an out-of-range index returns Nothing
            ' instead of raising. Numeric indexes are 1-based.
            Item = CType(mCol.Item(vntIndexKey), ASPNode)
        End Get
    End Property

    ''' <summary>
    ''' Total number of nodes in this collection
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count()

        End Get
    End Property

    ''' <summary>
    ''' Enable enumeration of nodes in for-each loop
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator()
    End Function

    ''' <summary>
    ''' Returns the live inner collection, so anything added or removed through it skips the
    ''' Index, Level and LastLevel bookkeeping done by Add.
    ''' </summary>
    Public Function GetNodes() As Microsoft.VisualBasic.Collection
        GetNodes = mCol
    End Function

    ''' <summary>
    ''' Method to add ASPNode nodes to the collection
    ''' </summary>
    ''' <param name="Relative">The node to which this node is related</param>
    ''' <param name="Relationship">The type of relationship used to place this node</param>
    ''' <param name="Key">The unique key for this node</param>
    ''' <param name="Text">Caption for the node</param>
    ''' <param name="Image">The image for the node</param>
    ''' <param name="ExpandedImage">The ExpandedImage for this node</param>
    ''' <param name="URL">URL for the destination page</param>
    ''' <param name="Target">The target for the URL destination</param>
    ''' <param name="ToolTipText">The tooltip displayed when moving over the node with the mouse</param>
    ''' <returns>A newly created ASPNode object</returns>
    ''' <remarks>Requires at least one parameter</remarks>
    Public Function Add(Optional ByRef Relative As Object = Nothing, Optional ByRef Relationship As ASPTreeView.ASPCCTreeRelationship = Nothing, Optional ByRef Key As Object = Nothing, Optional ByRef Text As Object = Nothing, Optional ByRef Image As Object = Nothing, Optional ByRef ExpandedImage As Object = Nothing, Optional ByRef URL As Object = Nothing, Optional ByRef Target As Object = Nothing, Optional ByRef ToolTipText As Object = Nothing) As ASPNode

        'create a new object
        Dim objNewMember As ASPNode
        Dim i As Integer
        Dim objRelative As ASPNode
        Dim objTmpNode As ASPNode

        objNewMember = New ASPNode

        'set the properties passed into the method
        On Error Resume Next
        ' A conversion that fails here leaves that property at its default instead of aborting
        ' the add.
        objNewMember.Relative = CStr(Relative)
        objNewMember.Relationship = CType(Relationship, ASPTreeView.ASPCCTreeRelationship)
        objNewMember.Key = CStr(Key)
        objNewMember.Text = CStr(Text)
        objNewMember.Image = CStr(Image)
        objNewMember.ExpandedImage = CStr(ExpandedImage)
        objNewMember.URL = CStr(URL)
        objNewMember.Target = CStr(Target)
        objNewMember.ToolTipText = CStr(ToolTipText)

        On Error GoTo 0

        ' Index is fixed at creation as Count + 1 and existing nodes are never renumbered. For
        ' example, the fourth node added gets Index 4 even when it is placed at position 2.
        objNewMember.Index = mCol.Count + 1

        ' An empty key falls back to the index as text, for example "4". A key already in the
        ' collection makes Collection.Add raise.
        If objNewMember.Key = "" Then objNewMember.Key = CStr(objNewMember.Index)
        ' Root is whatever node sits at position 1 at this moment. The first node added gets
        ' no Root.
        If mCol.Count > 0 Then objNewMember.Root = CType(mCol.Item(1), ASPNode)

        If objNewMember.Relative <> "" Then

            ' If the relative key is unknown, or placement fails, ErrRelative returns the node
            ' without storing it, and objPrevNode keeps its old value.
            On Error GoTo ErrRelative
            objRelative = CType(mCol.Item(objNewMember.Relative), ASPNode)
            ' Children is counted before the node is placed, and Child keeps only the first
            ' child ever added.
            objRelative.Children += 1
            ' Top-level nodes stay at Level 0. Each step down adds 1.
            objNewMember.Level = objRelative.Level + 1
            If objNewMember.Level > m_LastLevel Then m_LastLevel = objNewMember.Level
            objNewMember.Parent = objRelative
            If objRelative.Children = 1 Then
                objRelative.Child = objNewMember
            End If

            Select Case objNewMember.Relationship
                Case ASPTreeView.ASPCCTreeRelationship.tvwLast, ASPTreeView.ASPCCTreeRelationship.tvwNext, ASPTreeView.ASPCCTreeRelationship.tvwPrevious, ASPTreeView.ASPCCTreeRelationship.tvwChild

                    ' Fast path. If the previous node is a sibling or the relative itself, the
                    ' new node goes straight after it, so siblings added in a row keep their
                    ' order.
                    If objNewMember.Relative = objPrevNode.Relative Then
                        'both are children of the same relative
                        mCol.Add(objNewMember, objNewMember.Key,  , objPrevNode.Key)
                    ElseIf objNewMember.Relative = objPrevNode.Key Then
                        mCol.Add(objNewMember, objNewMember.Key,  , objPrevNode.Key)
                    Else

                        'loop back from the last index until the parent is found
                        'this will save some time if the parent was found recently
                        For i = mCol.Count To 1 Step -1
                            If i Then
                                objPrevNode = CType(mCol.Item(i), ASPNode)
                                If objPrevNode.Relative = objNewMember.Relative Then Exit For
                            End If
                        Next i

                        ' i = 0 means no sibling was found searching backwards, so placement
                        ' starts from the relative itself.
                        If i = 0 Then objPrevNode = CType(mCol.Item(objNewMember.Relative), ASPNode)


                        If objPrevNode.Children = 0 Then
                            'relative has no children
                            mCol.Add(objNewMember, objNewMember.Key,  , objPrevNode.Key)
                        Else
                            If i = 0 Then
                                'no siblings found
                                mCol.Add(objNewMember, objNewMember.Key,  , objPrevNode.Key)
                            Else

                                'siblings have been found, check for last sibling
                                i = i + 1

                                ' Skip the last sibling's descendants, which have a greater
                                ' Level, and stop at the first node with the same or a lower
                                ' Level. For example, a sibling at position 4 with children at
                                ' 5 and 6 and a Level-1 node at 7 stops the scan at 7.
                                For i = i To mCol.Count
                                    objPrevNode = CType(mCol.Item(i), ASPNode)
                                    If objPrevNode.Level <= objNewMember.Level Then
                                        Exit For
                                    End If
                                Next i

                                ' The scan ran past the end (i = Count + 1), so no node
                                ' follows the subtree and the new node goes last.
                                If mCol.Count = i - 1 Then
                                    'means it is last node in collection
                                    mCol.Add(objNewMember, objNewMember.Key,  , objPrevNode.Key)
                                Else
                                    ' Insert before the node where the scan stopped, which
                                    ' keeps the new node right after its siblings' subtrees.
                                    mCol.Add(objNewMember, objNewMember.Key, objPrevNode.Key, )
                                End If
                            End If
                        End If

                    End If
            End Select

        Else
            ' Nodes without a relative are always appended at the end.
            mCol.Add(objNewMember, objNewMember.Key,  ,)
        End If
        objPrevNode = objNewMember
        'return a reference to the object just added
        Add = objNewMember

ExitAdd:
        ' Only local references are cleared here. The caller still holds the node through the
        ' return value.
        On Error Resume Next
        objNewMember = Nothing
        objRelative = Nothing
        objTmpNode = Nothing
        Exit Function

ErrRelative:
        ' The node goes back to the caller even though it is not in the collection.
        If Not objRelative Is Nothing Then
            objRelative.Children -= 1
            If objRelative.Child Is objNewMember Then objRelative.Child = Nothing
        End If
        Add = objNewMember
        Resume ExitAdd

    End Function

    ''' <summary>
    ''' Method to remove a node from the collection
    ''' </summary>
    ''' <param name="vntIndexKey">The key or index to the node to remove</param>
    Public Sub Remove(ByRef vntIndexKey As Object)
        'used when removing an element from the collection
        'vntIndexKey contains either the Index or Key, which is why
        'it is declared as a Variant
        'Syntax: x.Remove(xyz)

        mCol.Remove(vntIndexKey)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Breaks the Root, Parent and Child links between nodes, then drops the collection. The
    ''' instance cannot be used after this.
    ''' </summary>
    Friend Sub Unload()
        Dim objNode As ASPNode

        'need to loop and dereference all CHILD,PARENT,ROOT nodes
        For Each objNode In mCol
            objNode.Unload()


        Next
        '!--- Clear the private varible containing prevnode
        If Not objPrevNode Is Nothing Then objPrevNode.Unload()
        objPrevNode = Nothing

        'destroy collection variable
        mCol = Nothing
        objNode = Nothing

    End Sub

End Class
