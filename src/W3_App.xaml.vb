Imports System.Data.SQLite
Imports System.IO
Imports MaterialDesignThemes.Wpf

''' <summary>
''' The アプリ tab: one AppPanel per Table_App row, ordered by AppID, then an empty AppBoxControl
''' numbered with the next free AppID. A file, folder or URL dropped on the empty slot is
''' registered under its number; a drop on a tile asks first and then replaces that row.
''' </summary>
Public Class W3_App
    ''' <summary>
    ''' The tiles come from their own database file under AppSettings next to the executable, not
    ''' from the main Table_Koji database.
    ''' </summary>
    Private ReadOnly dbFile As String = $"{AppDomain.CurrentDomain.BaseDirectory}\AppSettings\DB_App.db"

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        ShowTiles()
    End Sub

    ''' <summary>
    ''' All rows are read and the connection is closed before the panel is rebuilt. Each tile and
    ''' the trailing slot keep their AppID in Tag, and Slot_Drop reads it back from there.
    ''' </summary>
    Private Sub ShowTiles()
        Dim apps As New List(Of AppList)
        Using con As New SQLiteConnection("Data Source =" & dbFile)
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = "SELECT * FROM Table_App ORDER BY AppID"
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        apps.Add(New AppList With {.AppID = reader("AppID"), .AppName = reader("AppName").ToString, .AppDir = reader("AppDir").ToString})
                    End While
                End Using
            End Using
        End Using
        Pnl_Apps.Children.Clear()
        For Each app In apps
            Dim tile As New AppPanel With {.Tag = app.AppID, .AllowDrop = True}
            tile.BtnApp.ToolTip = app.AppDir
            tile.DisplayText.Text = app.AppName
            ' Only an existing file gets an icon, so folders, URLs and missing paths show just
            ' their name.
            If File.Exists(app.AppDir) Then
                Using icon = System.Drawing.Icon.ExtractAssociatedIcon(app.AppDir)
                    tile.DisplayIcon.Source = Interop.Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
                End Using
            End If
            AddHandler tile.Drop, AddressOf Slot_Drop
            Pnl_Apps.Children.Add(tile)
        Next
        ' The next number is the highest AppID plus one, not the row count, so gaps stay free: IDs
        ' 1, 2 and 5 give slot 6, and an empty table gives 1.
        Dim slot As New AppBoxControl With {.Tag = If(apps.Count = 0, 1, apps.Max(Function(a) a.AppID) + 1), .AllowDrop = True}
        slot.AppNumberLabel.Content = slot.Tag
        AddHandler slot.Drop, AddressOf Slot_Drop
        Pnl_Apps.Children.Add(slot)
    End Sub

    Private Async Sub Slot_Drop(sender As Object, e As DragEventArgs)
        Dim entry = DroppedEntry(e.Data)
        If entry Is Nothing Then Exit Sub
        ' Whether it is a tile or the empty slot, the drop target's Tag decides which AppID the
        ' entry is stored under.
        entry.AppID = CInt(CType(sender, FrameworkElement).Tag)
        If TypeOf sender Is AppPanel Then
            Dim notice As New AppOverwriteDialog
            notice.Txt_Message.Text = $"{entry.AppID} を「{entry.AppName}」で上書きしますか？"
            ' A dialog closed without a result counts as No and leaves the row untouched.
            If Not CBool(If(Await DialogHost.Show(notice, "W3"), False)) Then Exit Sub
        End If
        Using con As New SQLiteConnection("Data Source =" & dbFile)
            con.Open()
            Using cmd = con.CreateCommand()
                ' Deleting and then inserting in one command replaces the row; for the empty slot
                ' the DELETE matches nothing. User and Password are always written empty.
                cmd.CommandText = "DELETE FROM Table_App WHERE AppID = @AppID;
                    INSERT INTO Table_App (AppID, AppName, AppDir, AppType, User, Password) VALUES (@AppID, @AppName, @AppDir, @AppType, '', '')"
                cmd.Parameters.AddWithValue("@AppID", entry.AppID)
                cmd.Parameters.AddWithValue("@AppName", entry.AppName)
                cmd.Parameters.AddWithValue("@AppDir", entry.AppDir)
                cmd.Parameters.AddWithValue("@AppType", entry.AppType)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The rebuild shows the new name and icon and moves the empty slot to the next free
        ' number.
        ShowTiles()
    End Sub

    ''' <summary>
    ''' A dropped file or folder is named by its last path part, a URL by its host; anything else
    ''' gives Nothing.
    ''' </summary>
    Private Shared Function DroppedEntry(data As IDataObject) As AppList
        If data.GetDataPresent(DataFormats.FileDrop) Then
            ' When several items are dropped, only the first path is kept.
            Dim path As String = CType(data.GetData(DataFormats.FileDrop), String())(0)
            ' Trimming the trailing backslash makes a folder path such as C:\Tools\ give the name
            ' Tools. A path that is not an existing folder is stored as a file.
            Return New AppList With {.AppName = IO.Path.GetFileName(path.TrimEnd("\"c)), .AppDir = path, .AppType = If(Directory.Exists(path), "folder", "file")}
        End If
        Dim url As Uri = Nothing
        ' Text that is missing, not an absolute URI, or not http or https falls through and gives
        ' Nothing.
        If Uri.TryCreate(TryCast(data.GetData(DataFormats.Text), String)?.Trim(), UriKind.Absolute, url) AndAlso url.Scheme.StartsWith("http") Then
            Return New AppList With {.AppName = url.Host, .AppDir = url.ToString(), .AppType = "url"}
        End If
        Return Nothing
    End Function
End Class
