' Declares the code side of a WPF control class; no members are added here.
Imports System.Windows.Controls

Public Class AppBoxControl
End Class
