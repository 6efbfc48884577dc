' Stand-in for MaterialDesignThemes.Wpf (the MaterialDesignInXaml library), written for TalvaVel.
' DialogHost: shows a dialog over its content and hands back the value it was closed with.

Namespace MaterialDesignThemes.Wpf

    ''' <summary>
    ''' Hosts content and, on request, a modal dialog in a popup over it, the content dimmed.
    ''' DialogHost.Show(content, identifier) opens content in the loaded host with that Identifier;
    ''' the task completes with the CommandParameter
    ''' of CloseDialogCommand, or Nothing when the dialog is closed by a click away or by IsOpen=False.
    ''' Setting IsOpen (or executing OpenDialogCommand inside the host) shows DialogContent.
    ''' </summary>
    <TemplatePart(Name:="PART_Overlay", Type:=GetType(FrameworkElement))>
    <TemplatePart(Name:="PART_DialogPresenter", Type:=GetType(ContentPresenter))>
    <TemplatePart(Name:="PART_Popup", Type:=GetType(Popup))>
    Public Class DialogHost
        Inherits ContentControl

        Public Shared ReadOnly CloseDialogCommand As New RoutedCommand("CloseDialog", GetType(DialogHost))
        Public Shared ReadOnly OpenDialogCommand As New RoutedCommand("OpenDialog", GetType(DialogHost))

        Private Shared ReadOnly LoadedHosts As New List(Of WeakReference(Of DialogHost))

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(DialogHost), New FrameworkPropertyMetadata(GetType(DialogHost)))
        End Sub

        Public Shared ReadOnly IdentifierProperty As DependencyProperty = DependencyProperty.Register(
            "Identifier", GetType(Object), GetType(DialogHost), New FrameworkPropertyMetadata(Nothing))

        Public Shared ReadOnly DialogContentProperty As DependencyProperty = DependencyProperty.Register(
            "DialogContent", GetType(Object), GetType(DialogHost), New FrameworkPropertyMetadata(Nothing))

        Public Shared ReadOnly CloseOnClickAwayProperty As DependencyProperty = DependencyProperty.Register(
            "CloseOnClickAway", GetType(Boolean), GetType(DialogHost), New FrameworkPropertyMetadata(False))

        Public Shared ReadOnly IsOpenProperty As DependencyProperty = DependencyProperty.Register(
            "IsOpen", GetType(Boolean), GetType(DialogHost),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsOpenChanged))

        Public Property Identifier As Object
            Get
                Return GetValue(IdentifierProperty)
            End Get
            Set(value As Object)
                SetValue(IdentifierProperty, value)
            End Set
        End Property

        Public Property DialogContent As Object
            Get
                Return GetValue(DialogContentProperty)
            End Get
            Set(value As Object)
                SetValue(DialogContentProperty, value)
            End Set
        End Property

        Public Property CloseOnClickAway As Boolean
            Get
                Return CBool(GetValue(CloseOnClickAwayProperty))
            End Get
            Set(value As Boolean)
                SetValue(CloseOnClickAwayProperty, value)
            End Set
        End Property

        Public Property IsOpen As Boolean
            Get
                Return CBool(GetValue(IsOpenProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsOpenProperty, value)
            End Set
        End Property

        Private _overlay As FrameworkElement
        Private _presenter As ContentPresenter
        Private _popup As Popup
        Private _shownContent As Object
        Private _pending As TaskCompletionSource(Of Object)
        Private _result As Object

        Public Sub New()
            CommandBindings.Add(New CommandBinding(CloseDialogCommand, AddressOf OnCloseExecuted, AddressOf OnCloseCanExecute))
            CommandBindings.Add(New CommandBinding(OpenDialogCommand, AddressOf OnOpenExecuted))
            AddHandler Loaded, Sub(s, e) Register(Me)
            AddHandler Unloaded, Sub(s, e) Unregister(Me)
        End Sub

        ''' <summary>Shows content in the loaded DialogHost whose Identifier equals identifier.</summary>
        Public Shared Function Show(content As Object, identifier As Object) As Task(Of Object)
            Dim host = FindHost(identifier)
            If host Is Nothing Then
                Throw New InvalidOperationException($"No loaded DialogHost has the Identifier '{identifier}'.")
            End If
            Return host.ShowDialog(content)
        End Function

        ''' <summary>Shows content in the only loaded DialogHost.</summary>
        Public Shared Function Show(content As Object) As Task(Of Object)
            Return Show(content, Nothing)
        End Function

        ''' <summary>True when the loaded DialogHost with this Identifier shows a dialog.</summary>
        Public Shared Function IsDialogOpen(identifier As Object) As Boolean
            Dim host = FindHost(identifier)
            ' When no loaded host matches, this stub answers False, while the library throws
            ' InvalidOperationException because no loaded DialogHost is found.
            Return host IsNot Nothing AndAlso host.IsOpen
        End Function

        ''' <summary>Closes the dialog of the DialogHost with this Identifier, completing it with parameter.</summary>
        Public Shared Sub Close(identifier As Object, Optional parameter As Object = Nothing)
            Dim host = FindHost(identifier)
            ' When no host matches or the host shows no dialog, this stub does nothing, while the
            ' library throws InvalidOperationException, for example "DialogHost is not open.".
            If host IsNot Nothing Then host.CloseDialog(parameter)
        End Sub

        Private Shared Function FindHost(identifier As Object) As DialogHost
            Dim found As New List(Of DialogHost)
            For Each w In LoadedHosts.ToArray()
                Dim h As DialogHost = Nothing
                If w.TryGetTarget(h) Then
                    If identifier Is Nothing OrElse Object.Equals(h.Identifier, identifier) Then found.Add(h)
                Else
                    LoadedHosts.Remove(w)
                End If
            Next
            If identifier Is Nothing AndAlso found.Count <> 1 Then Return Nothing
            Return found.FirstOrDefault()
        End Function

        Private Shared Sub Register(host As DialogHost)
            Unregister(host)
            LoadedHosts.Add(New WeakReference(Of DialogHost)(host))
        End Sub

        Private Shared Sub Unregister(host As DialogHost)
            LoadedHosts.RemoveAll(Function(w)
                                      Dim h As DialogHost = Nothing
                                      Return Not w.TryGetTarget(h) OrElse h Is host
                                  End Function)
        End Sub

        Private Function ShowDialog(content As Object) As Task(Of Object)
            If IsOpen Then Throw New InvalidOperationException("The DialogHost already shows a dialog.")
            _pending = New TaskCompletionSource(Of Object)()
            Dim task = _pending.Task
            _shownContent = content
            SetCurrentValue(IsOpenProperty, True)
            Return task
        End Function

        ''' <summary>Closes the open dialog, completing Show with parameter.</summary>
        Public Sub CloseDialog(Optional parameter As Object = Nothing)
            If Not IsOpen Then Return
            _result = parameter
            SetCurrentValue(IsOpenProperty, False)
        End Sub

        Private Shared Sub OnIsOpenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim host = DirectCast(d, DialogHost)
            If CBool(e.NewValue) Then
                If host._shownContent Is Nothing Then host._shownContent = host.DialogContent
                host.UpdateVisuals()
            Else
                Dim pending = host._pending
                Dim result = host._result
                host._pending = Nothing
                host._result = Nothing
                host._shownContent = Nothing
                host.UpdateVisuals()
                If pending IsNot Nothing Then pending.TrySetResult(result)
            End If
        End Sub

        Public Overrides Sub OnApplyTemplate()
            If _overlay IsNot Nothing Then RemoveHandler _overlay.MouseLeftButtonDown, AddressOf Overlay_MouseDown
            MyBase.OnApplyTemplate()
            _overlay = TryCast(GetTemplateChild("PART_Overlay"), FrameworkElement)
            _presenter = TryCast(GetTemplateChild("PART_DialogPresenter"), ContentPresenter)
            _popup = TryCast(GetTemplateChild("PART_Popup"), Popup)
            If _overlay IsNot Nothing Then AddHandler _overlay.MouseLeftButtonDown, AddressOf Overlay_MouseDown
            UpdateVisuals()
        End Sub

        Private Sub UpdateVisuals()
            If _presenter IsNot Nothing Then _presenter.Content = If(IsOpen, _shownContent, Nothing)
            If _overlay IsNot Nothing Then _overlay.Visibility = If(IsOpen, Visibility.Visible, Visibility.Collapsed)
            If _popup IsNot Nothing Then _popup.IsOpen = IsOpen
            If IsOpen AndAlso _presenter IsNot Nothing Then
                Dispatcher.BeginInvoke(DispatcherPriority.Input, New Action(Sub() _presenter.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))))
            End If
        End Sub

        Private Sub Overlay_MouseDown(sender As Object, e As MouseButtonEventArgs)
            ' Only a click on the dimmed backdrop itself counts as a click away.
            If e.OriginalSource Is _overlay AndAlso CloseOnClickAway Then
                CloseDialog(Nothing)
                e.Handled = True
            End If
        End Sub

        Private Sub OnCloseCanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = IsOpen
            e.Handled = True
        End Sub

        Private Sub OnCloseExecuted(sender As Object, e As ExecutedRoutedEventArgs)
            CloseDialog(e.Parameter)
            e.Handled = True
        End Sub

        Private Sub OnOpenExecuted(sender As Object, e As ExecutedRoutedEventArgs)
            If IsOpen Then Return
            _shownContent = If(e.Parameter, DialogContent)
            SetCurrentValue(IsOpenProperty, True)
            e.Handled = True
        End Sub
    End Class

End Namespace
