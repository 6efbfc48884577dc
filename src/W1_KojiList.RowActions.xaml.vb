' Acts on the selected row of the Dg_Koji grid. A double-click is routed by appSettings.Dclick to
' editing, to opening one of three folder paths, or to the info dialog. Context-menu items open a
' folder or delete the row. Opening a folder tries the stored path, then its parent, and reports
' the outcome through the main window's snackbar. Deletion and the info view both use the "W1"
' dialog host, and a deletion rebuilds the grid and the tree afterwards.
Imports System.Data.SQLite
Imports System.Printing
Imports System.Drawing.Printing
Imports System.Windows.Interop
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.IO
Imports System.Windows
Imports MaterialDesignThemes.Wpf

Partial Public Class W1_KojiList : Inherits UserControl

#Region "行の操作"
    ''' <summary>
    ''' Dclick values 0 and 4 return early, and 1 to 3 pick フォルダパス0 to フォルダパス2. Any other value
    ''' leaves openFolder as Nothing, which then goes through the folder check below.
    ''' </summary>
    Private Async Sub DGV_CellDoubleClick()

        Dim openFolder As String = Nothing

        Dim item As KojiIndex
        item = Dg_Koji.SelectedItem

        Select Case appSettings.Dclick
            Case 0
                Edit()
                Exit Sub
            Case 1
                openFolder = item.フォルダパス0
            Case 2
                openFolder = item.フォルダパス1
            Case 3
                openFolder = item.フォルダパス2
            Case 4
                KojiInfo()
                Exit Sub
        End Select

        Try

            ' When the folder is not found, its parent is tried next, e.g. a missing C:\A\B opens
            ' C:\A with a notice. A Nothing or empty path makes Directory.GetParent throw an
            ' ArgumentException, which is caught below. A drive root has no parent; its Nothing
            ' makes the existence check throw an ArgumentNullException, caught the same way.
            If Await FileSystemHelper.DirectoryExistsAsync(openFolder) Then

                ' フォルダが存在する場合、エクスプローラーでフォルダを開く
                Process.Start("EXPLORER.EXE", openFolder)
            Else
                If Await FileSystemHelper.DirectoryExistsAsync(Directory.GetParent(openFolder)?.ToString()) Then
                    Process.Start("EXPLORER.EXE", Directory.GetParent(openFolder).ToString())
                    mainWindow?.Snackbar1.MessageQueue.Enqueue("アクセスできないため、上層フォルダを表示しました。")
                Else
                    mainWindow?.Snackbar1.MessageQueue.Enqueue("フォルダが存在しないか、アクセスできません。")
                End If

            End If

        Catch ex As ArgumentException
            ' フォルダパスがnullの場合の処理
            mainWindow?.Snackbar1.MessageQueue.Enqueue("フォルダが存在しないか、アクセスできません。")
        End Try


    End Sub

    Private Async Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim Li As KojiIndex
        Li = Dg_Koji.SelectedItem
        ' Returns at once if a dialog is already open on the "W1" host, so Show is never called
        ' while that host is busy.
        If DialogHost.IsDialogOpen("W1") Then Exit Sub
        Dim view As New Dialog_Format
        view.Txt_Message.Text = "「 " + Li.工事件名.ToString + " 」を削除してよろしいですか？"
        view.Dlg_Icon.Kind = CType(2380, PackIconKind)
        Dim result = Await DialogHost.Show(view, "W1")

        ' Only a confirming dialog result reaches the delete. The row is matched by its Id, which
        ' is passed as a parameter rather than joined into the SQL text.
        If result Then
            Using con As New SQLiteConnection("Data Source=" + appSettings.DBPath)
                con.Open()
                Using cmd = con.CreateCommand()
                    cmd.CommandText = $"DELETE FROM Table_Koji WHERE id = @id"
                    cmd.Parameters.Add(New SQLiteParameter("@id", Li.Id.ToString))
                    cmd.ExecuteNonQuery()
                End Using
                con.Close()
            End Using
            ' Both the grid and the tree are rebuilt from the database, so the deleted project
            ' disappears from each view.
            DgView()
            Tv_Koji_MakeAsync()
        End If

    End Sub

    Private Async Sub FolderOpen(sender As Object, e As RoutedEventArgs)
        Dim openFolder As String = Nothing
        Dim mi As MenuItem = CType(sender, MenuItem)

        Dim item As KojiIndex
        item = Dg_Koji.SelectedItem
        ' The clicked menu item's Name picks the path. A name matching no case leaves openFolder
        ' as Nothing, which follows the same check, parent fallback and catch as
        ' DGV_CellDoubleClick.
        Select Case mi.Name
            Case "Btn_KokokuOpen"
                openFolder = item.フォルダパス0
            Case "Btn_TeianOpen"
                openFolder = item.フォルダパス1
            Case "Btn_SekisanOpen"
                openFolder = item.フォルダパス2
        End Select

        Try

            If Await FileSystemHelper.DirectoryExistsAsync(openFolder) Then

                ' フォルダが存在する場合、エクスプローラーでフォルダを開く
                Process.Start("EXPLORER.EXE", openFolder)
            Else
                If Await FileSystemHelper.DirectoryExistsAsync(Directory.GetParent(openFolder)?.ToString()) Then
                    Process.Start("EXPLORER.EXE", Directory.GetParent(openFolder).ToString())
                    mainWindow?.Snackbar1.MessageQueue.Enqueue("アクセスできないため、上層フォルダを表示しました。")
                Else
                    mainWindow?.Snackbar1.MessageQueue.Enqueue("フォルダが存在しないか、アクセスできません。")
                End If
            End If

        Catch ex As ArgumentException
            ' フォルダパスがnullの場合の処理
            mainWindow?.Snackbar1.MessageQueue.Enqueue("フォルダが存在しないか、アクセスできません。")
        End Try
    End Sub

    Private Async Sub KojiInfo()
        Dim li As KojiIndex
        li = Dg_Koji.SelectedItem
        ' The selected Id is saved under "KojiID" and List3 is refilled for that Id before the
        ' KojiInfo dialog is shown, so both are in place when it opens.
        QsaveXml("KojiID", li.Id.ToString, "str")
        List3.Clear()
        Create_List3(CStr(li.Id))
        Await DialogHost.Show(New KojiInfo, "W1")
    End Sub

#End Region
End Class
