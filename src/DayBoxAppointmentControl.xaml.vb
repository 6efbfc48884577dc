''' <summary>
''' Declares the appointment control for a day cell, with no code-behind logic.
''' </summary>
Public Class DayBoxAppointmentControl

End Class
