' Launches the path or web address held in the button's tooltip through the shell, then copies
' stored credentials for this panel's Tag from a SQLite database to the clipboard. The click
' handler tries a file first, then a directory, then any text containing "http", and reports
' failures in the main window's snackbar.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows

Public Class AppPanel
    Private Sub ClipboardSet()
        ' The database path is built from the application's base directory, so DB_App.db has to be
        ' in an AppSettings folder beside the executable.
        Using con = New SQLite.SQLiteConnection("Data Source =" & AppDomain.CurrentDomain.BaseDirectory & "\AppSettings\DB_App.db")
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = "SELECT * FROM Table_App WHERE AppID = @AppID"
                ' A Nothing Tag is sent as an empty string, so the query then matches only rows
                ' whose AppID is empty.
                cmd.Parameters.AddWithValue("@AppID", If(CStr(Me.Tag), ""))
                Using dataReader = cmd.ExecuteReader()
                    While dataReader.Read()
                        If Not dataReader("Password") = "" Then
                            Clipboard.SetText(dataReader("Password"))
                            ' The password is copied first and the user name second, so the
                            ' clipboard ends up holding the user name. The half-second pause
                            ' blocks the calling thread between the two copies, and each matching
                            ' row overwrites the one before.
                            Thread.Sleep(500)
                        End If

                        If Not dataReader("User") = "" Then
                            Clipboard.SetText(dataReader("User"))
                        End If
                    End While
                End Using
                cmd.Dispose()
            End Using

            con.Close()
            con.Dispose()
        End Using
    End Sub

    Private Async Sub BtnApp_Click(sender As Object, e As RoutedEventArgs)
        ' Both existence checks are awaited before branching, and a file match takes precedence
        ' over a directory match.
        Dim FileExists As Boolean = Await FileSystemHelper.FileExistsAsync(BtnApp.ToolTip)
        Dim DirectoryExists As Boolean = Await FileSystemHelper.DirectoryExistsAsync(BtnApp.ToolTip)
        Dim mainWindow As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        If FileExists Then
            Try
                ' A Win32Exception from the shell skips ClipboardSet, so credentials are copied
                ' only after Process.Start returns without throwing.
                Process.Start(New ProcessStartInfo(BtnApp.ToolTip) With {.UseShellExecute = True})
                ClipboardSet()
            Catch ex As Win32Exception
                If mainWindow IsNot Nothing Then
                    mainWindow.Snackbar1.MessageQueue.Enqueue("Canceled")
                End If
            End Try

        ElseIf DirectoryExists Then
            Try
                Process.Start(New ProcessStartInfo(BtnApp.ToolTip) With {.UseShellExecute = True})
                ClipboardSet()
            Catch ex As Win32Exception
                mainWindow?.Snackbar1.MessageQueue.Enqueue("Canceled")
            End Try

        ElseIf BtnApp.ToolTip.Contains("http") = True Then
            ' A missing path that only contains "http" cannot be opened by the shell either.
            Try
                Process.Start(New ProcessStartInfo(BtnApp.ToolTip) With {.UseShellExecute = True})
                ClipboardSet()
            Catch ex As Win32Exception
                mainWindow?.Snackbar1.MessageQueue.Enqueue("Apps Not Found")
            End Try

        Else
            If mainWindow IsNot Nothing Then
                mainWindow.Snackbar1.MessageQueue.Enqueue("Apps Not Found")
            End If
        End If
    End Sub
End Class
