' Stand-in for AvalonDock written for TalvaVel: the layout model (root, panels, panes, contents).
' Hidden and auto-hidden anchorables stay in their pane with a flag set; the view leaves them out.
' Adding an anchorable to a pane docks it.
Namespace AvalonDock.Layout

    ''' <summary>Base of every layout element: parent link, change notice and tree walk.</summary>
    Public MustInherit Class LayoutElement
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _parent As LayoutElement

        ''' <summary>The element holding this one, or Nothing.</summary>
        Friend Property Parent As LayoutElement
            Get
                Return _parent
            End Get
            Set(value As LayoutElement)
                _parent = value
            End Set
        End Property

        ''' <summary>The LayoutRoot at the top of the tree, or Nothing when detached.</summary>
        Friend ReadOnly Property Root As LayoutRoot
            Get
                Dim e As LayoutElement = Me
                While e IsNot Nothing AndAlso TypeOf e IsNot LayoutRoot
                    e = e.Parent
                End While
                Return DirectCast(e, LayoutRoot)
            End Get
        End Property

        ''' <summary>The direct children (empty for contents).</summary>
        Friend Overridable ReadOnly Property ChildElements As IEnumerable(Of LayoutElement)
            Get
                Return Array.Empty(Of LayoutElement)()
            End Get
        End Property

        ''' <summary>Every element below this one, depth first, parents before children.</summary>
        Public Iterator Function Descendents() As IEnumerable(Of LayoutElement)
            For Each c In ChildElements.ToList()
                Yield c
                For Each d In c.Descendents()
                    Yield d
                Next
            Next
        End Function

        ''' <summary>Takes a child out of this element (used when the child moves elsewhere).</summary>
        Friend Overridable Sub RemoveChild(child As LayoutElement)
        End Sub

        ''' <summary>Sets a field and tells listeners; reshape also asks the manager to rebuild.</summary>
        Protected Sub SetField(Of T)(ByRef field As T, value As T, name As String, Optional reshape As Boolean = False)
            If EqualityComparer(Of T).Default.Equals(field, value) Then Return
            field = value
            RaisePropertyChanged(name)
            If reshape Then NotifyLayoutChanged()
        End Sub

        Protected Sub RaisePropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

        ''' <summary>Tells the root (and so the manager) that the shape of the layout changed.</summary>
        Protected Friend Sub NotifyLayoutChanged()
            Root?.RaiseUpdated()
        End Sub

        ''' <summary>Makes this element the parent of child, taking it from its old parent first.</summary>
        Friend Sub Adopt(child As LayoutElement)
            If child Is Nothing Then Return
            If child.Parent IsNot Nothing AndAlso child.Parent IsNot Me Then child.Parent.RemoveChild(child)
            child.Parent = Me
        End Sub
    End Class

    ''' <summary>An element with a size inside its LayoutPanel.</summary>
    Public MustInherit Class LayoutPositionableElement
        Inherits LayoutElement

        Private _dockWidth As New GridLength(1, GridUnitType.Star)
        Private _dockHeight As New GridLength(1, GridUnitType.Star)

        ''' <summary>Width of this element's column when its panel is horizontal. Default 1*.</summary>
        Public Property DockWidth As GridLength
            Get
                Return _dockWidth
            End Get
            Set(value As GridLength)
                SetField(_dockWidth, value, NameOf(DockWidth), True)
            End Set
        End Property

        ''' <summary>Height of this element's row when its panel is vertical. Default 1*.</summary>
        Friend Property DockHeight As GridLength
            Get
                Return _dockHeight
            End Get
            Set(value As GridLength)
                SetField(_dockHeight, value, NameOf(DockHeight), True)
            End Set
        End Property
    End Class

    ''' <summary>Marks what a LayoutPanel may hold: panels and panes.</summary>
    Public Interface ILayoutPanelElement
    End Interface

    ''' <summary>
    ''' Observable children list that keeps the Parent links and passes changes to the root.
    ''' Adding an element that sits in another container moves it here.
    ''' </summary>
    Public Class LayoutElementCollection(Of T)
        Inherits ObservableCollection(Of T)

        Private ReadOnly _owner As LayoutElement

        Friend Sub New(owner As LayoutElement)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            Dim el = AsElement(item)
            If el.Parent Is _owner AndAlso Contains(item) Then
                Dim old = IndexOf(item)
                MyBase.RemoveItem(old)
                If old < index Then index -= 1
            End If
            _owner.Adopt(el)
            MyBase.InsertItem(Math.Min(index, Count), item)
            ' An anchorable put into a pane is docked there.
            If TypeOf _owner Is LayoutAnchorablePane Then DirectCast(el, LayoutAnchorable).IsAutoHidden = False
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As T)
            Dim el = AsElement(item)
            If Contains(item) Then Return
            AsElement(Me(index)).Parent = Nothing
            _owner.Adopt(el)
            MyBase.SetItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            AsElement(Me(index)).Parent = Nothing
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each i In Me
                AsElement(i).Parent = Nothing
            Next
            MyBase.ClearItems()
        End Sub

        Protected Overrides Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
            MyBase.OnCollectionChanged(e)
            _owner.NotifyLayoutChanged()
        End Sub

        Private Shared Function AsElement(item As T) As LayoutElement
            Dim el = TryCast(CObj(item), LayoutElement)
            If el Is Nothing Then Throw New ArgumentException("Only layout elements can be added.")
            Return el
        End Function
    End Class

    ''' <summary>Top of a layout: holds one LayoutPanel (RootPanel).</summary>
    <ContentProperty("RootPanel")>
    Public Class LayoutRoot
        Inherits LayoutElement

        Private _rootPanel As LayoutPanel

        ''' <summary>Raised whenever anything below changes shape (children, sizes, visibility).</summary>
        Friend Event Updated As EventHandler

        Public Sub New()
        End Sub

        Friend Sub New(panel As LayoutPanel)
            RootPanel = panel
        End Sub

        Public Property RootPanel As LayoutPanel
            Get
                Return _rootPanel
            End Get
            Set(value As LayoutPanel)
                If value Is _rootPanel Then Return
                If _rootPanel IsNot Nothing Then _rootPanel.Parent = Nothing
                Adopt(value)
                _rootPanel = value
                RaisePropertyChanged(NameOf(RootPanel))
                RaiseUpdated()
            End Set
        End Property

        Friend Overrides ReadOnly Property ChildElements As IEnumerable(Of LayoutElement)
            Get
                If _rootPanel Is Nothing Then Return Array.Empty(Of LayoutElement)()
                Return {CType(_rootPanel, LayoutElement)}
            End Get
        End Property

        Friend Overrides Sub RemoveChild(child As LayoutElement)
            If child Is _rootPanel Then RootPanel = Nothing
        End Sub

        Friend Sub RaiseUpdated()
            RaiseEvent Updated(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>Lays its children side by side (Horizontal) or one above another (Vertical).</summary>
    <ContentProperty("Children")>
    Public Class LayoutPanel
        Inherits LayoutPositionableElement
        Implements ILayoutPanelElement

        Private _orientation As Orientation = Orientation.Horizontal

        Public Sub New()
            Children = New LayoutElementCollection(Of ILayoutPanelElement)(Me)
        End Sub

        Friend Sub New(firstChild As ILayoutPanelElement)
            Me.New()
            Children.Add(firstChild)
        End Sub

        Public ReadOnly Property Children As LayoutElementCollection(Of ILayoutPanelElement)


        Public Property Orientation As Orientation
            Get
                Return _orientation
            End Get
            Set(value As Orientation)
                SetField(_orientation, value, NameOf(Orientation), True)
            End Set
        End Property

        Friend Overrides ReadOnly Property ChildElements As IEnumerable(Of LayoutElement)
            Get
                Return Children.Cast(Of LayoutElement)()
            End Get
        End Property

        Friend Overrides Sub RemoveChild(child As LayoutElement)
            Dim c = TryCast(child, ILayoutPanelElement)
            If c IsNot Nothing Then Children.Remove(c)
        End Sub
    End Class

    ''' <summary>Base of the two pane kinds: a tab group of contents.</summary>
    Public MustInherit Class LayoutPane
        Inherits LayoutPositionableElement
        Implements ILayoutPanelElement

        Private _selectedIndex As Integer

        ''' <summary>The contents of the pane, in tab order.</summary>
        Friend MustOverride ReadOnly Property Contents As IList(Of LayoutContent)

        ''' <summary>Index in Children of the selected tab. Changing it does not rebuild the view.</summary>
        Friend Property SelectedContentIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                SetField(_selectedIndex, value, NameOf(SelectedContentIndex))
            End Set
        End Property

        Friend ReadOnly Property SelectedContent As LayoutContent
            Get
                Dim list = Contents
                If _selectedIndex >= 0 AndAlso _selectedIndex < list.Count Then Return list(_selectedIndex)
                Return Nothing
            End Get
        End Property


        Friend Overrides ReadOnly Property ChildElements As IEnumerable(Of LayoutElement)
            Get
                Return Contents.Cast(Of LayoutElement)()
            End Get
        End Property
    End Class

    ''' <summary>Pane holding documents (it also accepts anchorables).</summary>
    <ContentProperty("Children")>
    Public Class LayoutDocumentPane
        Inherits LayoutPane

        Public Sub New()
            Children = New LayoutElementCollection(Of LayoutContent)(Me)
        End Sub

        Public ReadOnly Property Children As LayoutElementCollection(Of LayoutContent)

        Friend Overrides ReadOnly Property Contents As IList(Of LayoutContent)
            Get
                Return Children
            End Get
        End Property

        Friend Overrides Sub RemoveChild(child As LayoutElement)
            Dim c = TryCast(child, LayoutContent)
            If c IsNot Nothing Then Children.Remove(c)
        End Sub
    End Class

    ''' <summary>Pane holding anchorables (tool windows).</summary>
    <ContentProperty("Children")>
    Public Class LayoutAnchorablePane
        Inherits LayoutPane

        Public Sub New()
            Children = New LayoutElementCollection(Of LayoutAnchorable)(Me)
        End Sub

        Public ReadOnly Property Children As LayoutElementCollection(Of LayoutAnchorable)

        Friend Overrides ReadOnly Property Contents As IList(Of LayoutContent)
            Get
                Return Children.Cast(Of LayoutContent)().ToList()
            End Get
        End Property

        Friend Overrides Sub RemoveChild(child As LayoutElement)
            Dim c = TryCast(child, LayoutAnchorable)
            If c IsNot Nothing Then Children.Remove(c)
        End Sub
    End Class

    ''' <summary>
    ''' One tab: an id for saving layouts, a title for the tab header and the Content shown in it.
    ''' </summary>
    <ContentProperty("Content")>
    Public MustInherit Class LayoutContent
        Inherits LayoutElement

        Private _title As String
        Private _content As Object
        Private _toolTip As Object
        Private _contentId As String

        ''' <summary>Key used by XmlLayoutSerializer to re-attach the content on load.</summary>
        Public Property ContentId As String
            Get
                Return _contentId
            End Get
            Set(value As String)
                _contentId = value
                RaisePropertyChanged(NameOf(ContentId))
            End Set
        End Property

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                SetField(_title, value, NameOf(Title))
            End Set
        End Property

        ''' <summary>What the tab shows; usually a UIElement.</summary>
        Public Property Content As Object
            Get
                Return _content
            End Get
            Set(value As Object)
                SetField(_content, value, NameOf(Content), True)
            End Set
        End Property

        Public Property ToolTip As Object
            Get
                Return _toolTip
            End Get
            Set(value As Object)
                _toolTip = value
                RaisePropertyChanged(NameOf(ToolTip))
            End Set
        End Property

        Public Property CanClose As Boolean = True
        Public Property CanFloat As Boolean = True
    End Class

    Public Class LayoutDocument
        Inherits LayoutContent
    End Class

    ''' <summary>A tool window that can also be hidden or auto-hidden.</summary>
    Public Class LayoutAnchorable
        Inherits LayoutContent

        Private _isHidden As Boolean
        Private _isAutoHidden As Boolean

        Public Property CanHide As Boolean = True
        Public Property CanAutoHide As Boolean = True

        ''' <summary>A hidden anchorable stays in its pane but is not shown.</summary>
        Friend Property IsHidden As Boolean
            Get
                Return _isHidden
            End Get
            Set(value As Boolean)
                SetField(_isHidden, value, NameOf(IsHidden))
                NotifyLayoutChanged()
            End Set
        End Property

        ''' <summary>An auto-hidden anchorable shows only as a button on the manager's side strip.</summary>
        Public Property IsAutoHidden As Boolean
            Get
                Return _isAutoHidden
            End Get
            Friend Set(value As Boolean)
                SetField(_isAutoHidden, value, NameOf(IsAutoHidden), True)
            End Set
        End Property

        ''' <summary>Docks an auto-hidden anchorable again, or auto-hides a docked one (if CanAutoHide).</summary>
        Public Sub ToggleAutoHide()
            If _isAutoHidden Then
                IsAutoHidden = False
            ElseIf CanAutoHide Then
                IsAutoHidden = True
            End If
        End Sub
    End Class

End Namespace
