''' <summary>
''' Holds one toolbar entry whose id, key, name and image number are fixed by the constructor and
''' only read afterwards. Toolbars.GetString appends each item's Key straight after a T or B prefix,
''' without a separator.
''' </summary>
Public Class ToolbarItem
    Private m_sKey As String
    Private m_sName As String
    Private m_iImage As Integer
    Private m_sId As String

#Region "Properites"
    ReadOnly Property Id() As String
        Get
            Id = m_sId
        End Get
    End Property

    ReadOnly Property Name() As String
        Get
            Name = m_sName
        End Get
    End Property


    ReadOnly Property Key() As String
        Get
            Key = m_sKey
        End Get
    End Property

    ReadOnly Property Image() As Integer
        Get
            Image = m_iImage
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Arguments come in the order id, key, name, image, not in field order. Nothing is checked, so
    ''' empty or Nothing strings are stored as given.
    ''' </summary>
    Public Sub New(ByVal sId As String, ByVal sKey As String, ByVal sName As String, ByVal iImage As Integer)
        m_sKey = sKey
        m_sName = sName
        m_iImage = iImage
        m_sId = sId
    End Sub
#End Region

End Class
