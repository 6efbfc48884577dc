' Stand-in for MaterialDesignThemes.Wpf (the MaterialDesignInXaml library), written for TalvaVel.
' Snackbar, its message queue and the {MessageQueue} markup extension.

Namespace MaterialDesignThemes.Wpf

    ''' <summary>A bar that shows messages from its MessageQueue one at a time.</summary>
    Public Class Snackbar
        Inherits ContentControl

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(Snackbar), New FrameworkPropertyMetadata(GetType(Snackbar)))
        End Sub

        Public Shared ReadOnly MessageQueueProperty As DependencyProperty = DependencyProperty.Register(
            "MessageQueue", GetType(SnackbarMessageQueue), GetType(Snackbar),
            New FrameworkPropertyMetadata(Nothing, AddressOf OnMessageQueueChanged))

        Public Shared ReadOnly IsActiveProperty As DependencyProperty = DependencyProperty.Register(
            "IsActive", GetType(Boolean), GetType(Snackbar), New FrameworkPropertyMetadata(False))

        Public Property MessageQueue As SnackbarMessageQueue
            Get
                Return CType(GetValue(MessageQueueProperty), SnackbarMessageQueue)
            End Get
            Set(value As SnackbarMessageQueue)
                SetValue(MessageQueueProperty, value)
            End Set
        End Property

        ''' <summary>True while a message is shown.</summary>
        Public Property IsActive As Boolean
            Get
                Return CBool(GetValue(IsActiveProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsActiveProperty, value)
            End Set
        End Property

        Private Shared Sub OnMessageQueueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim bar = DirectCast(d, Snackbar)
            Dim oldQueue = TryCast(e.OldValue, SnackbarMessageQueue)
            If oldQueue IsNot Nothing Then oldQueue.Detach(bar)
            Dim newQueue = TryCast(e.NewValue, SnackbarMessageQueue)
            If newQueue IsNot Nothing Then newQueue.Attach(bar)
        End Sub

        Friend Sub ShowMessage(message As Object)
            Content = message
            IsActive = True
        End Sub

        Friend Sub HideMessage()
            IsActive = False
            Content = Nothing
        End Sub
    End Class

    ''' <summary>Queues messages and shows each in its Snackbar for a few seconds, one after another.</summary>
    Public Class SnackbarMessageQueue
        Private ReadOnly _dispatcher As Dispatcher
        Private ReadOnly _messages As New Queue(Of Object)
        Private _bar As Snackbar
        Private _running As Boolean

        Public Sub New()
            Me.New(TimeSpan.FromSeconds(3))
        End Sub

        Public Sub New(messageDuration As TimeSpan)
            Duration = messageDuration
            _dispatcher = If(Application.Current IsNot Nothing, Application.Current.Dispatcher, Dispatcher.CurrentDispatcher)
        End Sub

        ''' <summary>How long each message stays.</summary>
        Public Property Duration As TimeSpan

        ''' <summary>Adds a message; it is shown once the messages before it are done. Any thread.</summary>
        Public Sub Enqueue(message As Object)
            _dispatcher.BeginInvoke(New Action(Sub()
                                                   _messages.Enqueue(message)
                                                   Pump()
                                               End Sub))
        End Sub

        Friend Sub Attach(bar As Snackbar)
            _bar = bar
            Pump()
        End Sub

        Friend Sub Detach(bar As Snackbar)
            If _bar Is bar Then
                bar.HideMessage()
                _bar = Nothing
            End If
        End Sub

        Private Async Sub Pump()
            If _running Then Return
            _running = True
            Try
                While _bar IsNot Nothing AndAlso _messages.Count > 0
                    Dim bar = _bar
                    bar.ShowMessage(_messages.Dequeue())
                    ' Each message stays for the whole Duration through a plain delay. The
                    ' library's queue instead pauses that time while the mouse is over the bar.
                    Await Task.Delay(Duration)
                    bar.HideMessage()
                    Await Task.Delay(300)
                End While
            Finally
                _running = False
            End Try
        End Sub
    End Class

    ''' <summary>{MessageQueue} in XAML: a new SnackbarMessageQueue.</summary>
    <MarkupExtensionReturnType(GetType(SnackbarMessageQueue))>
    Public Class MessageQueueExtension
        Inherits MarkupExtension

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return New SnackbarMessageQueue()
        End Function
    End Class

End Namespace
