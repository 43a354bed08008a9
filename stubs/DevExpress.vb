' Stand-in for the DevExpress WinForms controls (not served): the ribbon form, ribbon, status bar,
' bar items, memo edit and look-and-feel that src calls, drawn with plain Windows Forms controls.
Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum

End Namespace

Namespace DevExpress.LookAndFeel

    Public Class SkinStyle
        Public Shared ReadOnly Black As New SkinStyle(Color.FromArgb(64, 64, 64), Color.White)
        Public Shared ReadOnly Blue As New SkinStyle(Color.FromArgb(191, 219, 255), Color.Black)

        Public ReadOnly Property BackColor As Color
        Public ReadOnly Property ForeColor As Color

        Private Sub New(backColor As Color, foreColor As Color)
            Me.BackColor = backColor
            Me.ForeColor = foreColor
        End Sub
    End Class

    Public Class UserLookAndFeel
        Public Shared ReadOnly Property [Default] As New UserLookAndFeel
        Public Property ActiveStyle As SkinStyle = SkinStyle.Blue

        ''' <summary>Sets the style and recolours the ribbon and status bar of the open ribbon forms.</summary>
        Public Sub SetSkinStyle(style As SkinStyle)
            ActiveStyle = style
            ' Only the ribbon and status bar of ribbon forms take the new colours in this stub,
            ' whereas DevExpress reskins every control that follows the default look and feel.
            For Each form In Application.OpenForms.OfType(Of XtraBars.Ribbon.RibbonForm)()
                form.ApplySkin()
            Next
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars

    Public Enum BarItemVisibility
        Always
        Never
    End Enum

    Public Enum BarItemLinkAlignment
        [Default]
        Left
        Right
    End Enum

    Public Class BarItem
        Private _Enabled As Boolean = True

        Public Event ItemClick As EventHandler
        Friend Event Changed As EventHandler

        Public Property Id As Integer
        Public Property Caption As String = ""
        Public Property Visibility As BarItemVisibility
        Public Property ItemShortcut As Keys
        Public Property Alignment As BarItemLinkAlignment
        Public Property AccessibleName As String
        Public Property AccessibleDescription As String
        Public Property AccessibleRole As AccessibleRole

        Public Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value
                OnChanged()
            End Set
        End Property

        ''' <summary>Raises ItemClick, as a click on the item's button does; a disabled item takes no click.</summary>
        Public Sub PerformClick()
            If Enabled Then RaiseEvent ItemClick(Me, EventArgs.Empty)
        End Sub

        Protected Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class BarBaseButtonItem
        Inherits BarItem
        Private _Down As Boolean

        Public Property Down As Boolean
            Get
                Return _Down
            End Get
            Set(value As Boolean)
                _Down = value
                OnChanged()
            End Set
        End Property
    End Class

    Public Class BarButtonItem
        Inherits BarBaseButtonItem
    End Class

    Public Class BarStaticItem
        Inherits BarItem
    End Class

    Public Class BarSubItem
        Inherits BarItem
        Public ReadOnly Property ItemLinks As New BarItemLinkCollection
    End Class

    Public Class BarItemLink
        Public ReadOnly Property Item As BarItem

        Friend Sub New(item As BarItem)
            Me.Item = item
        End Sub
    End Class

    Public Class BarButtonItemLink
        Inherits BarItemLink

        Friend Sub New(item As BarItem)
            MyBase.New(item)
        End Sub
    End Class

    Public Class BarItemLinkCollection
        Inherits Collections.ObjectModel.Collection(Of BarItemLink)

        Public Overloads Function Add(item As BarItem) As BarItemLink
            Dim link As BarItemLink = If(TypeOf item Is BarButtonItem, New BarButtonItemLink(item), New BarItemLink(item))
            Add(link)
            Return link
        End Function
    End Class

    Public Class HighlightedLinkChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Link As BarItemLink

        Friend Sub New(link As BarItemLink)
            Me.Link = link
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars.Ribbon

    Public Enum RibbonQuickAccessToolbarLocation
        [Default]
        Hidden
    End Enum

    Public Class RibbonPage
        Public Property Text As String
        Public Property Name As String
        Public Property Visible As Boolean = True
        Public ReadOnly Property Groups As New List(Of RibbonPageGroup)
    End Class

    Public Class RibbonPageGroup
        Public Property Text As String
        Public Property Name As String
        Public Property Visible As Boolean = True
        Public ReadOnly Property ItemLinks As New BarItemLinkCollection
    End Class

    Public Class RibbonBarManager
        Public Event HighlightedLinkChanged As EventHandler(Of HighlightedLinkChangedEventArgs)

        Friend Sub OnHighlightedLinkChanged(link As BarItemLink)
            RaiseEvent HighlightedLinkChanged(Me, New HighlightedLinkChangedEventArgs(link))
        End Sub
    End Class

    Public Class RibbonForm
        Inherits Form

        Public Property Ribbon As RibbonControl
        Public Property StatusBar As RibbonStatusBar
        Public ReadOnly Property IconOptions As FormIconOptions

        Public Sub New()
            IconOptions = New FormIconOptions(Me)
        End Sub

        ''' <summary>A key equal to an item's shortcut clicks that item.</summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            Dim item = Ribbon?.Items.FirstOrDefault(Function(i) i.ItemShortcut <> Keys.None AndAlso i.ItemShortcut = keyData)
            If item Is Nothing Then Return MyBase.ProcessCmdKey(msg, keyData)
            item.PerformClick()
            Return True
        End Function

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            ApplySkin()
        End Sub

        Friend Sub ApplySkin()
            Dim style = LookAndFeel.UserLookAndFeel.Default.ActiveStyle
            For Each bar In New Control() {Ribbon, StatusBar}
                If bar IsNot Nothing Then bar.BackColor = style.BackColor : bar.ForeColor = style.ForeColor
            Next
        End Sub
    End Class

    Public Class FormIconOptions
        Private ReadOnly _Form As Form

        Friend Sub New(form As Form)
            _Form = form
        End Sub

        Public Property Icon As Icon
            Get
                Return _Form.Icon
            End Get
            Set(value As Icon)
                _Form.Icon = value
            End Set
        End Property
    End Class

    ''' <summary>Shows each visible page's visible groups, each with its caption and item buttons.</summary>
    Public Class RibbonControl
        Inherits FlowLayoutPanel
        Implements ISupportInitialize

        Public ReadOnly Property Items As New List(Of BarItem)
        Public ReadOnly Property Pages As New List(Of RibbonPage)
        Public ReadOnly Property Manager As New RibbonBarManager
        Public ReadOnly Property ExpandCollapseItem As New BarButtonItem With {.Visibility = BarItemVisibility.Never}
        Public Property MaxItemId As Integer
        Public Property StatusBar As RibbonStatusBar
        ''' <summary>
        ''' These ribbon settings are only stored in this stub and change nothing that is shown,
        ''' whereas DevExpress applies each of them to the ribbon.
        ''' </summary>
        Public Property ShowApplicationButton As Utils.DefaultBoolean
        Public Property ApplicationButtonText As String
        Public Property ApplicationCaption As String
        Public Property ShowToolbarCustomizeItem As Boolean
        Public Property ToolbarLocation As RibbonQuickAccessToolbarLocation
        Public Property AllowCustomization As Boolean
        Public Property ShowDisplayOptionsMenuButton As Utils.DefaultBoolean

        Public Sub New()
            Dock = DockStyle.Top
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            ' The layout is built once, when the handle is created, so pages, groups or items
            ' added or made visible later never appear here. This stub also lays every visible
            ' page's groups side by side, whereas DevExpress shows one selected page under tabs
            ' and updates it as pages and items change.
            If Controls.Count > 0 Then Return
            For Each page In Pages.Where(Function(p) p.Visible)
                For Each group In page.Groups.Where(Function(g) g.Visible)
                    Dim buttons As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Location = New Point(3, 16)}
                    For Each link In group.ItemLinks.Where(Function(l) l.Item.Visibility <> BarItemVisibility.Never)
                        buttons.Controls.Add(CreateButton(link))
                    Next
                    Dim box As New GroupBox With {.Text = group.Text, .Size = buttons.PreferredSize + New Size(8, 26)}
                    box.Controls.Add(buttons)
                    Controls.Add(box)
                Next
            Next
        End Sub

        ''' <summary>A button that follows the item's caption, Enabled and Down, and reports the mouse to Manager.</summary>
        Private Function CreateButton(link As BarItemLink) As Control
            Dim item = link.Item
            Dim button As New CheckBox With {.Appearance = Appearance.Button, .AutoCheck = False, .AutoSize = True,
                .BackColor = SystemColors.Control, .ForeColor = SystemColors.ControlText,
                .AccessibleName = item.AccessibleName, .AccessibleDescription = item.AccessibleDescription}
            Dim show = Sub()
                           button.Text = item.Caption
                           button.Enabled = item.Enabled
                           button.Checked = If(TryCast(item, BarBaseButtonItem)?.Down, False)
                       End Sub
            show()
            ' Only Enabled and Down raise Changed, so a Caption set after the button exists is not
            ' shown in this stub, unlike DevExpress, which redraws an item when its caption
            ' changes.
            AddHandler item.Changed, Sub() show()
            AddHandler button.Click, Sub() If TypeOf item Is BarSubItem Then ShowSubMenu(DirectCast(item, BarSubItem), button) Else item.PerformClick()
            AddHandler button.MouseEnter, Sub() Manager.OnHighlightedLinkChanged(link)
            AddHandler button.MouseLeave, Sub() Manager.OnHighlightedLinkChanged(Nothing)
            Return button
        End Function

        Private Sub ShowSubMenu(subItem As BarSubItem, button As Control)
            Dim menu As New ContextMenuStrip
            For Each link In subItem.ItemLinks
                Dim entry As New ToolStripMenuItem(link.Item.Caption) With {.Enabled = link.Item.Enabled, .Checked = If(TryCast(link.Item, BarBaseButtonItem)?.Down, False)}
                AddHandler entry.Click, AddressOf link.Item.PerformClick
                menu.Items.Add(entry)
            Next
            menu.Show(button, 0, button.Height)
        End Sub
    End Class

    Public Class RibbonStatusBar
        Inherits Panel

        Public Property Ribbon As RibbonControl
        Public ReadOnly Property ItemLinks As New BarItemLinkCollection

        Public Sub New()
            Dock = DockStyle.Bottom
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            ' The labels are made once, when the handle is created, and take no clicks. Status
            ' items or captions added or changed later don't show here, unlike the DevExpress
            ' status bar, whose items update and raise ItemClick.
            If Controls.Count > 0 Then Return
            For Each link In ItemLinks
                Controls.Add(New Label With {.Text = link.Item.Caption, .AutoSize = True, .Padding = New Padding(4),
                    .Dock = If(link.Item.Alignment = BarItemLinkAlignment.Right, DockStyle.Right, DockStyle.Left),
                    .AccessibleName = link.Item.AccessibleName, .AccessibleDescription = link.Item.AccessibleDescription})
            Next
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraEditors

    ''' <summary>A multi-line text box with a vertical scroll bar.</summary>
    Public Class MemoEdit
        Inherits TextBox

        ''' <summary>
        ''' Properties is an empty holder here, so no memo setting reaches the text box, unlike
        ''' DevExpress, where the RepositoryItemMemoEdit options shape the editor.
        ''' </summary>
        Public ReadOnly Property Properties As New RepositoryItemMemoEdit
        Public Property MenuManager As Object

        Public Sub New()
            Multiline = True
            ScrollBars = ScrollBars.Vertical
        End Sub
    End Class

    Public Class RepositoryItemMemoEdit
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
