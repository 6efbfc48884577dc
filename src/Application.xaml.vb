''' <summary>
''' Declares the application class, which has no members of its own.
''' </summary>
Public Class Application

End Class
