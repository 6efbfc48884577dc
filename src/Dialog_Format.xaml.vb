' Declares a user control class that adds no members of its own.
Imports System.Windows.Controls

Public Class Dialog_Format
    Inherits UserControl
End Class
