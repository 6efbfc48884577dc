''' <summary>
''' Declares the day cell control, with no code-behind members or behavior.
''' </summary>
Public Class DayBoxControl

End Class
