Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System


Partial Public Class W4_Settigs
    ''' <summary>
    ''' Settings held in memory; LoadXml replaces this instance with what the file holds, and the
    ''' text boxes are filled from it.
    ''' </summary>
    Dim appSettings As New Settings
    ''' <summary>
    ''' Settings file under the application's base folder; SaveXml, QsaveXml and LoadXml all read or
    ''' write this path.
    ''' </summary>
    Dim fileName As String = System.AppDomain.CurrentDomain.BaseDirectory & "\AppSettings\App_settings.config"
    Dim OpenLoad_flag As Integer = 0

    ''' <summary>
    ''' Settings are read from the file before any text box is filled, so the boxes show what the
    ''' file holds; the password is decrypted for display.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        LoadXml()
        Txt_Dbpath.Text = appSettings.DBPath
        Txt_KokokuPath.Text = appSettings.KokokuDefault
        Txt_TeianPath.Text = appSettings.TeianDefault
        Txt_SekisanPath.Text = appSettings.SekisanDefault
        Txt_EigyoPath.Text = appSettings.EigyoDefault
        Txt_ChEMISPath.Text = appSettings.ChEMIS
        Txt_ChEMISUser.Text = appSettings.ChEMISUser
        Txt_ChEMISPasseord.Text = UnprotectPassword(appSettings.ChEMISPassword)
        OpenLoad_flag = 1
    End Sub

    ''' <summary>
    ''' Two separate QsaveXml calls, so the file is loaded, changed, saved and re-read once for the
    ''' user name and once for the password; the password is encrypted before it reaches the file.
    ''' </summary>
    Private Sub ChEMIS_Save()
        QsaveXml("ChEMISUser", Txt_ChEMISUser.Text, "str")
        QsaveXml("ChEMISPassword", ProtectPassword(Txt_ChEMISPasseord.Text), "str")
    End Sub

    ''' <summary>
    ''' The ChEMIS password is kept in the settings file encrypted for the Windows user (DPAPI),
    ''' as Base64; an empty password stays empty.
    ''' </summary>
    Friend Shared Function ProtectPassword(plain As String) As String
        ' An empty box is stored as an empty string instead of as an encrypted blob.
        If plain = "" Then Return ""
        ' Text becomes UTF-8 bytes, is encrypted for the current Windows user with no extra
        ' entropy, then Base64-encoded so it fits in an XML text element.
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(plain), Nothing, DataProtectionScope.CurrentUser))
    End Function

    ''' <summary>
    ''' A password saved as plain text before it was encrypted is returned as it stands.
    ''' </summary>
    Friend Shared Function UnprotectPassword(stored As String) As String
        ' Reverses ProtectPassword: Base64 decode, decrypt for the current user, UTF-8 decode.
        Try
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(stored), Nothing, DataProtectionScope.CurrentUser))
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException
            Return stored
        End Try
    End Function


#Region "「XML」"

    ''' <summary>
    ''' XMLファイルに設定を保存する（上書き保存）
    ''' </summary>
    Private Sub SaveXml()
        ' Writes the whole in-memory Settings object, replacing the file's contents.
        Dim serializer As New XmlSerializer(GetType(Settings))

        ' Append is False, so the file is overwritten; the encoding is UTF-8 without a byte order
        ' mark, the same encoding LoadXml reads with.
        Using sw As New System.IO.StreamWriter(fileName, False, New UTF8Encoding(False))
            serializer.Serialize(sw, appSettings)
            sw.Close()
        End Using
    End Sub

    ''' <summary>
    ''' XMLファイルに設定を保存する（一部上書き保存）
    ''' </summary>
    ''' <param name="Keys"></param>
    ''' <param name="val"></param>
    ''' <param name="kata"></param>
    Private Sub QsaveXml(Keys As String, val As String, kata As String)
        ' Only one element is changed, so other values in the file stay as they are on disk, even
        ' if the in-memory settings differ.
        Dim xDoc = XDocument.Load(fileName)
        ' The element must already exist directly under the root, named exactly as Keys; xEle is
        ' Nothing otherwise.
        Dim xEle = xDoc.Root.Element(Keys)

        ' For any kata other than "str", "int" or "bool", no element is changed, but the file is
        ' still saved and reloaded.
        If kata = "str" Then   'もし、valの型が文字列だったら
            xEle.SetValue(val)
        ElseIf kata = "int" Then   'もし、valの型が数値だったら
            ' Integer.Parse and Boolean.Parse throw on text they cannot read, before anything is
            ' saved.
            Dim intval As Integer = Integer.Parse(val)
            xEle.SetValue(intval)
        ElseIf kata = "bool" Then   'もし、valの型が真偽値だったら
            Dim boolval As Boolean = Boolean.Parse(val)
            xEle.SetValue(boolval)
        End If

        xDoc.Save(fileName)
        ' Reloading keeps appSettings in step with the file, so the folder dialogs open from the
        ' value just saved.
        LoadXml()
    End Sub

    ''' <summary>
    ''' XMLファイルから設定を読み込む
    ''' </summary>
    Private Sub LoadXml()
        ' On first run there is no file, so one is written from a new Settings object, and
        ' appSettings keeps those defaults.
        If IO.File.Exists(fileName) Then
            Dim serializer As New XmlSerializer(GetType(Settings))

            Using sr As New System.IO.StreamReader(fileName, New UTF8Encoding(False))
                ' The deserialized object replaces appSettings as a whole, instead of being merged
                ' into it.
                appSettings = CType(serializer.Deserialize(sr), Settings)
                sr.Close()
            End Using
        Else
            SaveXml()
        End If
    End Sub
#End Region

#Region "フォルダダイヤログ"

    Private Async Sub DirEigyo()
        Dim oldPath As String

        ' If the saved folder exists, the dialog opens in its parent folder; otherwise it opens on
        ' the desktop. The check is awaited so a slow network path does not block the UI.
        If Await FileSystemHelper.DirectoryExistsAsync(appSettings.EigyoDefault) = True Then
            oldPath = IO.Directory.GetParent(appSettings.EigyoDefault).ToString
        Else
            oldPath = Environment.GetFolderPath(
                    Environment.SpecialFolder.Desktop)
        End If

        '作成するフォルダダイヤログのインスタンスを生成（初期化）
        'ダイヤログのタイトル
        Using openFolder As New CommonOpenFileDialog With {
            .IsFolderPicker = True,
            .Title = "営業資料フォルダを選択してください。",
            .RestoreDirectory = False,
            .InitialDirectory = oldPath
        }

            'フォルダ選択場にコントロール
            'ダイヤログを表示
            'OKならTrue、CancelならFalseが返却されてくる
            If openFolder.ShowDialog() = CommonFileDialogResult.Ok Then
                Txt_EigyoPath.Text = openFolder.FileName
                QsaveXml("EigyoDefault", openFolder.FileName, "str")
            End If
        End Using

    End Sub

    Private Async Sub DirChEMIS()
        Dim oldPath As String

        ' ChEMIS holds a file path, so a file check is used, and GetParent gives the folder that
        ' contains the program.
        If Await FileSystemHelper.FileExistsAsync(appSettings.ChEMIS) = True Then
            oldPath = IO.Directory.GetParent(appSettings.ChEMIS).ToString
        Else
            oldPath = Environment.GetFolderPath(
                    Environment.SpecialFolder.Desktop)
        End If

        '作成するフォルダダイヤログのインスタンスを生成（初期化）
        'ダイヤログのタイトル
        Using openFolder As New CommonOpenFileDialog With {
            .Title = "「ChEM_InformationSystem.exe」の場所を選択してください。",
            .RestoreDirectory = False,
            .InitialDirectory = oldPath
        }

            ' Only .exe files are listed in the picker.
            openFolder.Filters.Add(New CommonFileDialogFilter("exeファイル", "*.exe"))


            'フォルダ選択場にコントロール
            'ダイヤログを表示
            'OKならTrue、CancelならFalseが返却されてくる
            If openFolder.ShowDialog() = CommonFileDialogResult.Ok Then
                Txt_ChEMISPath.Text = openFolder.FileName
                QsaveXml("ChEMIS", openFolder.FileName, "str")
            End If
        End Using

    End Sub


    Private Async Sub DirDB()
        Dim dbPath = appSettings.DBPath
        Dim oldPath As String
        Dim newPath As String

        ' DBPath can be stored with four leading backslashes; two are removed to get a normal UNC
        ' path before the existence check. Example: "\\\\server\share\a.db" becomes
        ' "\\server\share\a.db".
        If dbPath.Length >= 4 AndAlso dbPath.Substring(0, 4) = "\\\\" Then
            newPath = dbPath.Substring(2)
        Else
            newPath = dbPath
        End If

        ' GetParent of the database file gives its folder as the dialog's starting point.
        If Await FileSystemHelper.FileExistsAsync(newPath) Then
            oldPath = IO.Directory.GetParent(newPath).ToString
        Else
            oldPath = Environment.GetFolderPath(
                    Environment.SpecialFolder.Desktop)
        End If

        '作成するフォルダダイヤログのインスタンスを生成（初期化）
        'ダイヤログのタイトル
        Using openFolder As New CommonOpenFileDialog With {
            .Title = "データベースファイルを選択してください。",
            .RestoreDirectory = False,
            .InitialDirectory = oldPath
        }

            openFolder.Filters.Add(New CommonFileDialogFilter("データベース", "*.db"))


            'フォルダ選択場にコントロール
            'ダイヤログを表示
            'OKならTrue、CancelならFalseが返却されてくる
            If openFolder.ShowDialog() = CommonFileDialogResult.Ok Then
                Dim selectedPath = openFolder.FileName

                'パスがUNCパスかどうかを判別
                Dim isUNCPath As Boolean
                ' A local or UNC file path can be parsed as a file Uri; text that cannot be parsed
                ' is treated as not UNC.
                Try
                    Dim selectedUri As New Uri(selectedPath)
                    isUNCPath = selectedUri.IsUnc
                Catch ex As UriFormatException
                    isUNCPath = False
                End Try

                ' UNC picks get two more backslashes before saving, giving the four-backslash form
                ' that the check at the top of this method strips again. Example:
                ' "\\server\share\a.db" is saved as "\\\\server\share\a.db".
                If isUNCPath Then
                    Txt_Dbpath.Text = "\\" & openFolder.FileName
                    QsaveXml("DBPath", "\\" & openFolder.FileName, "str")
                Else
                    Txt_Dbpath.Text = openFolder.FileName
                    QsaveXml("DBPath", openFolder.FileName, "str")
                End If
            End If
        End Using
    End Sub

    Private Async Sub DB_Default()

        '文字列を置換して、"\"を２つ増やす
        Dim exists = Await FileSystemHelper.FileExistsAsync("\\203.0.113.14\eall\★土木部\003総合評価\99App\DB_Koji.db")
        ' TryCast gives Nothing if the main window is not a MainWindow, and the ?. on the snackbar
        ' call then skips the message.
        Dim mainWin As MainWindow = TryCast(System.Windows.Application.Current.MainWindow, MainWindow)

        ' The fixed network database is saved only when the file can be reached; it is stored in
        ' the four-backslash form that DirDB expects.
        If exists Then
            Txt_Dbpath.Text = "\\\\203.0.113.14\eall\★土木部\003総合評価\99App\DB_Koji.db"
            QsaveXml("DBPath", "\\\\203.0.113.14\eall\★土木部\003総合評価\99App\DB_Koji.db", "str")
        Else
            ' Message asking the user to connect to the company LAN first.
            mainWin?.Snackbar1.MessageQueue.Enqueue("社内LANに接続してから実行してください")
        End If

    End Sub

    Private Async Sub DirKokoku()
        Dim oldPath As String

        ' Same pattern as DirEigyo: an existing saved folder opens the picker at its parent,
        ' otherwise the desktop is used.
        If Await FileSystemHelper.DirectoryExistsAsync(appSettings.KokokuDefault) Then
            oldPath = IO.Directory.GetParent(appSettings.KokokuDefault).ToString
        Else
            oldPath = Environment.GetFolderPath(
                    Environment.SpecialFolder.Desktop)
        End If

        '作成するフォルダダイヤログのインスタンスを生成（初期化）
        'ダイヤログのタイトル
        Using openFolder As New CommonOpenFileDialog With {
            .IsFolderPicker = True,
            .Title = "入札公告フォルダのルートフォルダを選択してください。",
            .RestoreDirectory = False,
            .InitialDirectory = oldPath
        }

            'フォルダ選択場にコントロール
            'ダイヤログを表示
            'OKならTrue、CancelならFalseが返却されてくる
            If openFolder.ShowDialog() = CommonFileDialogResult.Ok Then
                ' The text box and the file are updated only when the user confirms with OK;
                ' Cancel leaves both unchanged.
                Txt_KokokuPath.Text = openFolder.FileName
                QsaveXml("KokokuDefault", openFolder.FileName, "str")
            End If
        End Using
    End Sub

    Private Async Sub DirTeian()
        Dim oldPath As String

        ' As with the other folder pickers, the dialog opens at the parent of the saved folder
        ' when it still exists.
        If Await FileSystemHelper.DirectoryExistsAsync(appSettings.TeianDefault) Then
            oldPath = IO.Directory.GetParent(appSettings.TeianDefault).ToString
        Else
            oldPath = Environment.GetFolderPath(
                    Environment.SpecialFolder.Desktop)
        End If

        '作成するフォルダダイヤログのインスタンスを生成（初期化）
        'ダイヤログのタイトル
        Using openFolder As New CommonOpenFileDialog With {
            .IsFolderPicker = True,
            .Title = "提案作業フォルダのルートフォルダを選択してください。",
            .RestoreDirectory = False,
            .InitialDirectory = oldPath
        }

            'フォルダ選択場にコントロール
            'ダイヤログを表示
            'OKならTrue、CancelならFalseが返却されてくる
            If openFolder.ShowDialog() = CommonFileDialogResult.Ok Then
                ' Only the TeianDefault element is rewritten on disk, and the settings are then
                ' reloaded.
                Txt_TeianPath.Text = openFolder.FileName
                QsaveXml("TeianDefault", openFolder.FileName, "str")
            End If
        End Using
    End Sub

    Private Async Sub DirSekisan()
        Dim oldPath As String

        ' A missing or unreachable saved folder makes the dialog start on the desktop.
        If Await FileSystemHelper.DirectoryExistsAsync(appSettings.SekisanDefault) Then
            oldPath = IO.Directory.GetParent(appSettings.SekisanDefault).ToString
        Else
            oldPath = Environment.GetFolderPath(
                    Environment.SpecialFolder.Desktop)
        End If

        '作成するフォルダダイヤログのインスタンスを生成（初期化）
        'ダイヤログのタイトル
        Using openFolder As New CommonOpenFileDialog With {
            .IsFolderPicker = True,
            .Title = "積算作業フォルダのルートフォルダを選択してください。",
            .RestoreDirectory = False,
            .InitialDirectory = oldPath
        }

            'フォルダ選択場にコントロール
            'ダイヤログを表示
            'OKならTrue、CancelならFalseが返却されてくる
            If openFolder.ShowDialog() = CommonFileDialogResult.Ok Then
                Txt_SekisanPath.Text = openFolder.FileName
                ' The chosen folder is written to SekisanDefault, and QsaveXml then refreshes
                ' appSettings from the file.
                QsaveXml("SekisanDefault", openFolder.FileName, "str")
            End If
        End Using
    End Sub

#End Region

End Class
