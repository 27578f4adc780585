' Holds the state of one tree view node: caption, images, link and target, styling, checkbox
' settings and links to its first child, its parent and the collection's first node. Nearly every
' member is a plain get/set over a private field. ASPNodes.Add fills in Key, Index, Level, Parent,
' Child, Children and Root when it places a node. The DHTML and CheckBoxDHTML setters insert the
' node's current Key into their text, so Key must be set before them. EnsureVisible and Expanded
' read and write the same flag, and Unload clears the links to other nodes.
Option Explicit On
Option Strict On

''' <summary>
''' Defines a node object
''' </summary>
Public Class ASPNode

    ''' <summary>
    ''' Key of the node this one is placed under. ASPNodes.Add looks it up in the collection to find
    ''' the parent; when it is blank, the node is added as a top-level entry at the end.
    ''' </summary>
    Private m_Relative As String
    Private m_Relationship As ASPTreeView.ASPCCTreeRelationship
    Private m_Key As String
    Private m_Text As String
    Private m_Image As String
    Private m_ExpandedImage As String
    Private m_URL As String
    Private m_Target As String
    Private m_ToolTipText As String
    ''' <summary>
    ''' Number of child nodes. ASPNodes.Add adds one for each node placed under this one, and takes
    ''' it back off if placing that node raises an error.
    ''' </summary>
    Private m_Children As Integer
    ''' <summary>
    ''' Depth in the tree, set to the relative's level plus one. A node added without a relative
    ''' stays at 0, its children get 1, and their children get 2.
    ''' </summary>
    Private m_Level As Integer
    Private m_ForeColor As String
    Private m_FullPath As String
    Private m_Bold As Boolean
    Private m_Expanded As Boolean
    Private m_DHTML As String
    Private m_Checked As Boolean
    Private m_HasCheckBox As Boolean
    Private m_CheckBoxDHTML As String
    Private m_Class As String
    Private m_IsInQueryString As Boolean
    Private m_URLKeepTreeState As Boolean
    Private m_URLNavigateTree As Boolean
    ''' <summary>
    ''' First node of the collection at the time this node was added. It is left unset for the very
    ''' first node, because the collection was still empty then.
    ''' </summary>
    Private m_Root As ASPNode
    Private m_Parent As ASPNode
    ''' <summary>
    ''' Holds only the first child. ASPNodes.Add sets it when Children reaches 1, so later siblings
    ''' are not linked here.
    ''' </summary>
    Private m_Child As ASPNode
    Private m_LastNode As Boolean
    Private m_ReIndex As Integer
    ''' <summary>
    ''' One-based position at the time of adding (collection count plus one). It is also used as the
    ''' key when none is given; for example, the third node added without a key gets Index 3 and Key
    ''' "3".
    ''' </summary>
    Private m_Index As Integer

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property URLNavigateTree() As Boolean
        Get
            URLNavigateTree = m_URLNavigateTree
        End Get
        Set(ByVal Value As Boolean)
            m_URLNavigateTree = Value
        End Set
    End Property

    Public Property URLKeepTreeState() As Boolean
        Get
            URLKeepTreeState = m_URLKeepTreeState
        End Get
        Set(ByVal Value As Boolean)
            m_URLKeepTreeState = Value
        End Set
    End Property

    ''' <summary>
    ''' Property for node's cascading style sheet class name. To style the all the nodes
    ''' in the TreeView at once, use the cascading style sheet  class attribute of the TreeView.
    ''' This property is used to style individual nodes.
    ''' </summary>
    Public Property [CSS_Class]() As String
        Get
            [CSS_Class] = m_Class
        End Get
        Set(ByVal Value As String)
            m_Class = Value
        End Set
    End Property

    Friend Property HasCheckBox() As Boolean
        Get
            HasCheckBox = m_HasCheckBox
        End Get
        Set(ByVal Value As Boolean)
            m_HasCheckBox = Value
        End Set
    End Property

    Friend Property IsInQueryString() As Boolean
        Get
            IsInQueryString = m_IsInQueryString
        End Get
        Set(ByVal Value As Boolean)
            m_IsInQueryString = Value
        End Set
    End Property

    Public Property CheckBoxDHTML() As String
        Get
            CheckBoxDHTML = m_CheckBoxDHTML
        End Get
        Set(ByVal Value As String)
            m_CheckBoxDHTML = Value
            ' Both the #TVK# and #TV# tokens are replaced with the key held at this moment, so Key
            ' must be assigned first. Changing Key later does not update text already stored. For
            ' example, with Key "n7", the text "chk_#TV#" is stored as "chk_n7".
            m_CheckBoxDHTML = Replace(m_CheckBoxDHTML, "#TVK#", m_Key)
            m_CheckBoxDHTML = Replace(m_CheckBoxDHTML, "#TV#", m_Key)
        End Set
    End Property

    ''' <summary>
    ''' Property runtime setting or retrieve whether a node's checkbox is selected or not
    ''' </summary>
    ''' <returns>True or False</returns>
    ''' <remarks>Use of Checked property is optional, should only be set if TreeView has CheckBoxes = true</remarks>
    Public Property Checked() As Boolean
        Get
            Checked = m_Checked
        End Get
        Set(ByVal Value As Boolean)
            m_Checked = Value
        End Set
    End Property

    Public Property [DHTML]() As String
        Get
            [DHTML] = m_DHTML
        End Get
        Set(ByVal Value As String)
            m_DHTML = Value
            ' Same substitution as CheckBoxDHTML: the key current at assignment time replaces both
            ' tokens, so set Key before this property.
            m_DHTML = Replace(m_DHTML, "#TVK#", m_Key)
            m_DHTML = Replace(m_DHTML, "#TV#", m_Key)
        End Set
    End Property

    Friend Property LastNode() As Boolean
        Get
            LastNode = m_LastNode
        End Get
        Set(ByVal Value As Boolean)
            m_LastNode = Value
        End Set
    End Property

    Friend Property ReIndex() As Integer
        Get
            ReIndex = m_ReIndex
        End Get
        Set(ByVal Value As Integer)
            m_ReIndex = Value
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Index = m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Public Property Child() As ASPNode
        Get
            Child = m_Child
        End Get
        Set(ByVal Value As ASPNode)
            m_Child = Value
        End Set
    End Property

    Public Property Parent() As ASPNode
        Get
            Parent = m_Parent
        End Get
        Set(ByVal Value As ASPNode)
            m_Parent = Value
        End Set
    End Property

    Public Property Root() As ASPNode
        Get
            Root = m_Root
        End Get
        Set(ByVal Value As ASPNode)
            m_Root = Value
        End Set
    End Property

    Public Property Expanded() As Boolean
        Get
            Expanded = m_Expanded
        End Get
        Set(ByVal Value As Boolean)
            m_Expanded = Value
        End Set
    End Property

    Public Property Bold() As Boolean
        Get
            Bold = m_Bold
        End Get
        Set(ByVal Value As Boolean)
            m_Bold = Value
        End Set
    End Property

    Public Property ExpandedImage() As String
        Get
            ExpandedImage = m_ExpandedImage
        End Get
        Set(ByVal Value As String)
            m_ExpandedImage = Value
        End Set
    End Property

    Public Property FullPath() As String
        Get
            FullPath = m_FullPath
        End Get
        Set(ByVal Value As String)
            m_FullPath = Value
        End Set
    End Property

    Public Property ForeColor() As String
        Get
            ForeColor = m_ForeColor
        End Get
        Set(ByVal Value As String)
            m_ForeColor = Value
        End Set
    End Property

    Public Property Level() As Integer
        Get
            Level = m_Level
        End Get
        Set(ByVal Value As Integer)
            m_Level = Value
        End Set
    End Property

    Public Property Children() As Integer
        Get
            Children = m_Children
        End Get
        Set(ByVal Value As Integer)
            m_Children = Value
        End Set
    End Property

    Public Property Target() As String
        Get
            Target = m_Target
        End Get
        Set(ByVal Value As String)
            m_Target = Value
        End Set
    End Property

    Public Property URL() As String
        Get
            URL = m_URL
        End Get
        Set(ByVal Value As String)
            m_URL = Value
        End Set
    End Property

    Public Property Image() As String
        Get
            Image = m_Image
        End Get
        Set(ByVal Value As String)
            m_Image = Value
        End Set
    End Property

    Public Property Text() As String
        Get
            Text = m_Text
        End Get
        Set(ByVal Value As String)
            m_Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Key under which the node is stored in the collection. ASPNodes.Add sets it to the index
    ''' number when blank, and other nodes name it in their Relative to be placed under this one.
    ''' </summary>
    Public Property Key() As String
        Get
            Key = m_Key
        End Get
        Set(ByVal Value As String)
            m_Key = Value
        End Set
    End Property

    Public Property ToolTipText() As String
        Get
            ToolTipText = m_ToolTipText
        End Get
        Set(ByVal Value As String)
            m_ToolTipText = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by ASPNodes.Add, which places the node under its relative when the value is tvwLast,
    ''' tvwNext, tvwPrevious or tvwChild.
    ''' </summary>
    Friend Property Relationship() As ASPTreeView.ASPCCTreeRelationship
        Get
            Relationship = m_Relationship
        End Get
        Set(ByVal Value As ASPTreeView.ASPCCTreeRelationship)
            m_Relationship = Value
        End Set
    End Property

    Public Property Relative() As String
        Get
            Relative = m_Relative
        End Get
        Set(ByVal Value As String)
            m_Relative = Value
        End Set
    End Property

    '!--- The following code is for backwards compactibility.
    '!--- All properties and methods are now in the ASPNode OBJECT

    Public Property EnsureVisible() As Boolean
        Get
            ' Alias of Expanded: it reads and writes m_Expanded, so setting either property
            ' changes both.
            EnsureVisible = m_Expanded
        End Get
        Set(ByVal Value As Boolean)
            m_Expanded = Value
        End Set
    End Property

    Friend Sub Unload()

        ' Drops the references to other nodes. ASPNodes.Unload calls this on every node in the
        ' collection, and on its remembered previous node, before discarding the collection.
        m_Root = Nothing
        m_Parent = Nothing
        m_Child = Nothing

    End Sub

End Class
