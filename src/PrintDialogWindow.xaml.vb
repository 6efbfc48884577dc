Partial Public Class PrintDialogWindow

End Class
