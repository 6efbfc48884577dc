''' <summary>
''' Holds one application entry: an integer ID, a name, a directory, a type, and a user and password
''' pair stored as plain strings. Each property is backed by a private field, and each setter writes
''' only when the new value differs from the stored one. No change event is raised.
''' </summary>
Public Class AppList
    Private _AppID As Integer
    Private _AppName As String
    Private _AppDir As String
    Private _AppType As String
    Private _User As String
    Private _Password As String
    Public Property AppID As Integer
        Get
            Return _AppID
        End Get
        Set(value As Integer)
            ' Assigning an equal value leaves the field untouched, so setting the ID to its
            ' current value does nothing.
            If _AppID <> value Then _AppID = value
        End Set
    End Property
    Public Property AppName As String
        Get
            Return _AppName
        End Get
        Set(value As String)
            ' String.Equals is ordinal and treats two Nothing values as equal, but Nothing and ""
            ' as different, so setting "" over Nothing stores it.
            If Not String.Equals(_AppName, value) Then _AppName = value
        End Set
    End Property
    Public Property AppDir As String
        Get
            Return _AppDir
        End Get
        Set(value As String)
            If Not String.Equals(_AppDir, value) Then _AppDir = value
        End Set
    End Property
    Public Property AppType As String
        Get
            Return _AppType
        End Get
        Set(value As String)
            If Not String.Equals(_AppType, value) Then _AppType = value
        End Set
    End Property
    Public Property User As String
        Get
            Return _User
        End Get
        Set(value As String)
            If Not String.Equals(_User, value) Then _User = value
        End Set
    End Property
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            If Not String.Equals(_Password, value) Then _Password = value
        End Set
    End Property
End Class
