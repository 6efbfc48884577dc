' Declares the code side of a WPF dialog class; no members are added here.
Imports System.Windows.Controls

Public Class AppOverwriteDialog

End Class
