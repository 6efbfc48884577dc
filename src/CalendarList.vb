' Holds one calendar entry: the event day, icon text and tip text. Each setter skips the
' assignment when the value is unchanged. DateTime equality compares ticks only, so two values
' that differ only in Kind count as equal.
Imports System.Data.SQLite

Public Class CalendarList
    Private _EventDay As DateTime
    Private _Icons As String
    Private _Tips As String

    Public Property EventDay As DateTime
        Get
            Return _EventDay
        End Get
        Set(ByVal value As DateTime)
            If Not (_EventDay = value) Then
                _EventDay = value
            End If
        End Set
    End Property
    Public Property Icons As String
        Get
            Return _Icons
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_Icons, value) Then
                _Icons = value
            End If
        End Set
    End Property
    Public Property Tips As String
        Get
            Return _Tips
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_Tips, value) Then
                _Tips = value
            End If
        End Set
    End Property
End Class
