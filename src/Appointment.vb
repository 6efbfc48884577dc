' Holds one calendar appointment: an ID, an icon name, a subject, background and foreground
' colors, and optional start and end times. Each setter compares the new value with the stored one
' and assigns only when they differ. No change notification is raised, so the comparison does
' nothing beyond skipping a redundant assignment.
Imports System.Windows.Media

Class Appointment
    Private _AppointmentID As String
    Private _Icon As String
    Private _Subject As String
    Private _BackColor As Color
    Private _ForeColor As Color
    ''' <summary>
    ''' Both times are nullable, so an appointment may have no time bounds, and nothing here
    ''' requires the start to come before the end.
    ''' </summary>
    Private _StartTime As DateTime?
    Private _EndTime As DateTime?
    Public Property AppointmentID As String
        Get
            Return _AppointmentID
        End Get
        Set(ByVal value As String)
            ' The two-argument String.Equals is ordinal and case-sensitive, and it accepts Nothing
            ' on either side.
            If Not String.Equals(_AppointmentID, value) Then
                _AppointmentID = value
            End If
        End Set
    End Property
    Public Property Icon As String
        Get
            Return _Icon
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_Icon, value) Then
                _Icon = value
            End If
        End Set
    End Property
    Public Property Subject As String
        Get
            Return _Subject
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_Subject, value) Then
                _Subject = value
            End If
        End Set
    End Property
    Public Property BackColor As Color
        Get
            Return _BackColor
        End Get
        Set(ByVal value As Color)
            If Not _BackColor = value Then
                _BackColor = value
            End If
        End Set
    End Property
    Public Property ForeColor As Color
        Get
            Return _ForeColor
        End Get
        Set(ByVal value As Color)
            If Not _ForeColor = value Then
                _ForeColor = value
            End If
        End Set
    End Property
    Public Property StartTime As DateTime?
        Get
            Return _StartTime
        End Get
        Set(ByVal value As DateTime?)
            ' Nullable Equals counts two empty values as equal and an empty value as unequal to
            ' any date, so clearing a time that was set still assigns.
            If Not _StartTime.Equals(value) Then
                _StartTime = value
            End If
        End Set
    End Property
    Public Property EndTime As DateTime?
        Get
            Return _EndTime
        End Get
        Set(ByVal value As DateTime?)
            If Not _EndTime.Equals(value) Then
                _EndTime = value
            End If
        End Set
    End Property
End Class
