Public Class Toolbars
    ' local variable to hold collection
    Private objToolbars As New Collection

    Private m_sPosition As String

#Region "Properties"
    Property Position() As String
        Get
            Position = m_sPosition
        End Get
        Set(ByVal Value As String)
            m_sPosition = Value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Id is the collection key, so adding a duplicate Id raises an error.
    ''' </summary>
    Function Add(ByVal objToolbar As Toolbar)
        ' add the object to the collection
        objToolbars.Add(objToolbar, objToolbar.Id)

    End Function

    Function Items() As Collection
        ' this allows you to enumerate
        ' this collection with the For...Each syntax
        Items = objToolbars
    End Function


    Function Remove(ByVal sID As String)
        ' find the object passed and remove it from the collection
        On Error Resume Next
        ' An unknown Id is ignored instead of raising.
        objToolbars.Remove(sID)
    End Function

    Function GetString()
        Dim I As Integer
        Dim objToolbar As Toolbar
        Dim objToolbarItem As ToolbarItem
        Dim sToolbars As String
        Dim sKey As String

        sToolbars = ""
        sKey = ""

        ' E.g. Position "TOP" with item keys "a","b" then "c" gives "Tab;Tc"; no toolbars gives
        ' "".
        For Each objToolbar In objToolbars
            If I > 0 Then sToolbars &= ";"

            ' Only exactly "TOP" gives "T"; any other value, even unset, gives "B", for every
            ' toolbar.
            If m_sPosition = "TOP" Then sKey = "T" Else sKey = "B"
            sToolbars &= sKey

            For Each objToolbarItem In objToolbar.Items()
                sToolbars &= objToolbarItem.Key
            Next

            I += 1
        Next

        GetString = sToolbars
    End Function
#End Region

End Class
