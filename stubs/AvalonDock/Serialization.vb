' Stand-in for AvalonDock written for TalvaVel: saves a DockingManager's layout as XML and reads
' it back, re-attaching the contents already in the manager by their ContentId.
Imports System.Xml.Linq
Imports AvalonDock.Layout

Namespace AvalonDock.Layout.Serialization

    ''' <summary>
    ''' Writes and reads layouts in this form:
    ''' &lt;LayoutRoot&gt;&lt;LayoutPanel Orientation="Horizontal" DockWidth="*" DockHeight="*"&gt;
    '''   &lt;LayoutDocumentPane DockWidth="*" SelectedContentIndex="0"&gt;&lt;LayoutDocument ContentId="x" Title="t" /&gt;...
    '''   &lt;LayoutAnchorablePane DockWidth="300"&gt;&lt;LayoutAnchorable ContentId="y" Title="t" IsHidden="False" IsAutoHidden="False" /&gt;...
    ''' </summary>
    Public Class XmlLayoutSerializer

        Public Sub New(manager As DockingManager)
            Me.Manager = manager
        End Sub

        Private ReadOnly Property Manager As DockingManager

#Region "Serialize"

        Public Sub Serialize(writer As TextWriter)
            ToXml().Save(writer)
        End Sub

        ''' <summary>
        ''' Only the panel tree is written, with hidden and auto-hidden state kept as attributes on
        ''' each anchorable; AvalonDock also writes side groups, floating windows and a Hidden list
        ''' beside RootPanel.
        ''' </summary>
        Private Function ToXml() As XDocument
            Dim root As New XElement("LayoutRoot")
            Dim panel = Manager.Layout?.RootPanel
            If panel IsNot Nothing Then root.Add(Write(panel))
            Return New XDocument(New XDeclaration("1.0", "utf-8", Nothing), root)
        End Function

        Private Shared Function Write(e As LayoutElement) As XElement
            Dim x As New XElement(e.GetType().Name)
            Dim panel = TryCast(e, LayoutPanel)
            If panel IsNot Nothing Then x.SetAttributeValue("Orientation", panel.Orientation.ToString())
            Dim pos = TryCast(e, LayoutPositionableElement)
            If pos IsNot Nothing Then
                x.SetAttributeValue("DockWidth", LengthText(pos.DockWidth))
                x.SetAttributeValue("DockHeight", LengthText(pos.DockHeight))
            End If
            Dim pane = TryCast(e, LayoutPane)
            If pane IsNot Nothing Then x.SetAttributeValue("SelectedContentIndex", pane.SelectedContentIndex)
            Dim c = TryCast(e, LayoutContent)
            If c IsNot Nothing Then
                x.SetAttributeValue("ContentId", c.ContentId)
                x.SetAttributeValue("Title", c.Title)
            End If
            Dim a = TryCast(e, LayoutAnchorable)
            If a IsNot Nothing Then
                x.SetAttributeValue("IsHidden", a.IsHidden)
                x.SetAttributeValue("IsAutoHidden", a.IsAutoHidden)
            End If
            For Each child In e.ChildElements
                x.Add(Write(child))
            Next
            Return x
        End Function

        Private Shared Function LengthText(g As GridLength) As String
            Return New GridLengthConverter().ConvertToInvariantString(g)
        End Function

#End Region

#Region "Deserialize"

        Public Sub Deserialize(reader As TextReader)
            Load(Function() XDocument.Load(reader))
        End Sub

        ' State of one Deserialize call.
        Private _previous As List(Of LayoutContent)
        Private _used As HashSet(Of LayoutContent)

        ''' <summary>
        ''' Builds a new LayoutRoot from the file and gives it to the manager. A content found in the
        ''' current layout by ContentId is moved (the same object) into the new layout; contents the
        ''' file does not mention are appended to a pane of their kind so none is lost. A file that
        ''' is not XML or holds no known content leaves the layout as it is.
        ''' </summary>
        Private Sub Load(read As Func(Of XDocument))
            Dim doc As XDocument
            Try
                doc = read()
            Catch ex As XmlException
                Return
            End Try
            Dim oldRoot = Manager.Layout
            _previous = If(oldRoot Is Nothing, New List(Of LayoutContent), oldRoot.Descendents().OfType(Of LayoutContent)().ToList())
            _used = New HashSet(Of LayoutContent)
            Try
                Dim top = doc.Root
                If top Is Nothing Then Return
                ' Only the first panel-named element is read, so side groups, floating windows and
                ' a Hidden list from an AvalonDock file are ignored, and any contents listed there
                ' come back docked through PlaceLeftover.
                Dim panelX = If(IsPanelName(top.Name.LocalName), top, top.Elements().FirstOrDefault(Function(x) IsPanelName(x.Name.LocalName)))
                If panelX Is Nothing Then Return
                Dim panel = TryCast(ReadNode(panelX), LayoutPanel)
                If panel Is Nothing OrElse Not panel.Descendents().OfType(Of LayoutContent)().Any() Then Return
                Dim newRoot As New LayoutRoot(panel)
                For Each c In _previous.Where(Function(p) Not _used.Contains(p)).ToList()
                    PlaceLeftover(panel, c)
                Next
                Manager.Layout = newRoot
            Finally
                _previous = Nothing
                _used = Nothing
            End Try
        End Sub

        Private Shared Function IsPanelName(n As String) As Boolean
            Return n = "LayoutPanel" OrElse n = "RootPanel" OrElse n.EndsWith("PaneGroup", StringComparison.Ordinal)
        End Function

        Private Function ReadNode(x As XElement) As LayoutElement
            Dim n = x.Name.LocalName
            Dim result As LayoutPositionableElement
            If IsPanelName(n) Then
                Dim panel As New LayoutPanel()
                Dim o As Orientation
                If [Enum].TryParse(CStr(x.Attribute("Orientation")), o) Then panel.Orientation = o
                For Each cx In x.Elements()
                    Dim child = TryCast(ReadNode(cx), ILayoutPanelElement)
                    If child IsNot Nothing Then panel.Children.Add(child)
                Next
                result = panel
            ElseIf n = "LayoutDocumentPane" Then
                Dim pane As New LayoutDocumentPane()
                For Each cx In x.Elements()
                    Dim c = ReadContent(cx)
                    If c IsNot Nothing Then pane.Children.Add(c)
                Next
                result = pane
            ElseIf n = "LayoutAnchorablePane" Then
                Dim pane As New LayoutAnchorablePane()
                For Each cx In x.Elements().Where(Function(e) e.Name.LocalName = "LayoutAnchorable")
                    Dim c = TryCast(ReadContent(cx), LayoutAnchorable)
                    If c IsNot Nothing Then
                        pane.Children.Add(c)
                        ReadFlags(c, cx)
                    End If
                Next
                result = pane
            Else
                Return Nothing
            End If
            Dim g As GridLength
            If TryLength(x, "DockWidth", g) Then result.DockWidth = g
            If TryLength(x, "DockHeight", g) Then result.DockHeight = g
            Dim p = TryCast(result, LayoutPane)
            Dim i As Integer
            If p IsNot Nothing AndAlso Integer.TryParse(CStr(x.Attribute("SelectedContentIndex")), i) Then p.SelectedContentIndex = i
            Return result
        End Function

        Private Function ReadContent(x As XElement) As LayoutContent
            Dim n = x.Name.LocalName
            If n <> "LayoutDocument" AndAlso n <> "LayoutAnchorable" Then Return Nothing
            Dim id = CStr(x.Attribute("ContentId"))
            Dim found As LayoutContent = Nothing
            If Not String.IsNullOrEmpty(id) Then
                found = _previous.FirstOrDefault(Function(p) p.ContentId = id AndAlso p.GetType().Name = n AndAlso Not _used.Contains(p))
            End If
            Dim model = found
            If model Is Nothing Then
                model = If(n = "LayoutDocument", CType(New LayoutDocument(), LayoutContent), New LayoutAnchorable())
                model.ContentId = id
                model.Title = CStr(x.Attribute("Title"))
            End If
            ' There is no LayoutSerializationCallback here, and a newly made model never has
            ' Content, so an entry whose ContentId matches no current content is always dropped;
            ' AvalonDock would let the program supply that content.
            If found Is Nothing AndAlso model.Content Is Nothing Then Return Nothing
            If found IsNot Nothing Then _used.Add(found)
            Return model
        End Function

        ''' <summary>Restores the saved flags of an anchorable once it stands in its pane.</summary>
        Private Shared Sub ReadFlags(a As LayoutAnchorable, x As XElement)
            Dim b As Boolean
            If Boolean.TryParse(CStr(x.Attribute("IsHidden")), b) Then a.IsHidden = b
            If Boolean.TryParse(CStr(x.Attribute("IsAutoHidden")), b) Then a.IsAutoHidden = b
        End Sub

        Private Shared Function TryLength(x As XElement, name As String, ByRef g As GridLength) As Boolean
            Dim s = CStr(x.Attribute(name))
            If String.IsNullOrEmpty(s) Then Return False
            Try
                g = CType(New GridLengthConverter().ConvertFromInvariantString(s), GridLength)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Puts a content the file did not mention into the first pane of its kind.</summary>
        Private Shared Sub PlaceLeftover(panel As LayoutPanel, c As LayoutContent)
            Dim anch = TryCast(c, LayoutAnchorable)
            If anch IsNot Nothing Then
                Dim ap = panel.Descendents().OfType(Of LayoutAnchorablePane)().FirstOrDefault()
                If ap Is Nothing Then
                    ap = New LayoutAnchorablePane()
                    panel.Children.Add(ap)
                End If
                ap.Children.Add(anch)
            Else
                Dim dp = panel.Descendents().OfType(Of LayoutDocumentPane)().FirstOrDefault()
                If dp Is Nothing Then
                    dp = New LayoutDocumentPane()
                    panel.Children.Add(dp)
                End If
                dp.Children.Add(c)
            End If
        End Sub

#End Region

    End Class

End Namespace
