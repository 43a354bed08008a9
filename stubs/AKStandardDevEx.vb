' Stand-in for AK.Standard.DevEx.clsRibbon (the maker's ribbon helper, not to be had): builds
' pages, groups, buttons and the style menu on the DevExpress stand-in. Icons are not drawn
' (missing art); key tips and help ids are taken and not used.
Imports AK.Standard.RessourcenFiles
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

Namespace AK.Standard.DevEx

    Public Class clsRibbon

        ''' <summary>The ids of the style menu's entries, apart from the program's menu ids.</summary>
        Public Enum eStyles
            Black = 9001
            Blue = 9002
        End Enum

        Private Const cStyleMenuId As Integer = 9000
        Private ReadOnly _Ribbon As RibbonControl

        Public Sub New(ribbon As RibbonControl)
            _Ribbon = ribbon
        End Sub

        Public Function AddTab(caption As String, id As Integer, name As String, keyTip As String, description As String, accessibleName As String, accessibleRole As AccessibleRole, visible As Boolean) As RibbonPage
            Dim page As New RibbonPage With {.Text = caption, .Name = name, .Visible = visible}
            _Ribbon.Pages.Add(page)
            Return page
        End Function

        Public Function AddGroup(page As RibbonPage, caption As String, id As Integer, helpId As Integer, icon As eIcons32, description As String, visible As Boolean) As RibbonPageGroup
            Dim group As New RibbonPageGroup With {.Text = caption, .Name = "Group" & id, .Visible = visible}
            page.Groups.Add(group)
            Return group
        End Function

        Public Function AddBigButton(group As RibbonPageGroup, caption As String, id As Integer, helpId As Integer, icon16 As eIcons16, icon32 As eIcons32, description As String, accessibleName As String, shortcut As Keys, keyTip As String, visibility As BarItemVisibility, enabled As Boolean, clickHandler As EventHandler, isLast As Boolean) As BarButtonItem
            Dim button As New BarButtonItem With {.Caption = caption, .Id = id, .AccessibleDescription = description, .AccessibleName = accessibleName,
                .ItemShortcut = shortcut, .Visibility = visibility, .Enabled = enabled}
            AddItem(group.ItemLinks, button, clickHandler)
            Return button
        End Function

        Public Function AddSmallButton(group As RibbonPageGroup, caption As String, id As Integer, helpId As Integer, icon16 As eIcons16, icon32 As eIcons32, description As String, accessibleName As String, shortcut As Keys, keyTip As String, visibility As BarItemVisibility, enabled As Boolean, clickHandler As EventHandler, isLast As Boolean) As BarButtonItem
            Return AddBigButton(group, caption, id, helpId, icon16, icon32, description, accessibleName, shortcut, keyTip, visibility, enabled, clickHandler, isLast)
        End Function

        ''' <summary>A drop-down with a check entry for each eStyles member; each entry's id is its eStyles value.</summary>
        Public Sub AddStyleMenu(group As RibbonPageGroup, clickHandler As EventHandler)
            Dim menu As New BarSubItem With {.Caption = "Design", .Id = cStyleMenuId, .AccessibleName = "Design"}
            For Each style As eStyles In [Enum].GetValues(GetType(eStyles))
                AddItem(menu.ItemLinks, New BarButtonItem With {.Caption = style.ToString, .Id = style}, clickHandler)
            Next
            AddItem(group.ItemLinks, menu, Nothing)
        End Sub

        Private Sub AddItem(links As BarItemLinkCollection, item As BarItem, clickHandler As EventHandler)
            AddHandler item.ItemClick, clickHandler
            _Ribbon.Items.Add(item)
            links.Add(item)
        End Sub

        Public WriteOnly Property ButtonIsEnabled(id As Integer) As Boolean
            Set(value As Boolean)
                GetButton(id).Enabled = value
            End Set
        End Property

        Public WriteOnly Property ButtonIsChecked(id As Integer) As Boolean
            Set(value As Boolean)
                DirectCast(GetButton(id), BarBaseButtonItem).Down = value
            End Set
        End Property

        Public Function GetButton(id As Integer) As BarItem
            Return _Ribbon.Items.FirstOrDefault(Function(item) item.Id = id)
        End Function

        ''' <summary>The id of the clicked item, which is the sender of ItemClick.</summary>
        Public Function GetMenuConstants(sender As Object, e As EventArgs) As Integer
            Return DirectCast(sender, BarItem).Id
        End Function

        ''' <summary>The SkinStyle of a style entry; Nothing for any other id.</summary>
        Public Function GetRibbonStyle(id As Integer) As SkinStyle
            Select Case id
                Case eStyles.Black
                    Return SkinStyle.Black
                Case eStyles.Blue
                    Return SkinStyle.Blue
            End Select
            Return Nothing
        End Function

    End Class

End Namespace
