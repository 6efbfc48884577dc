' Main application window that prepares its working files on startup, applies and persists user
' preferences, and switches between feature tabs. On load it ensures the settings XML exists,
' loads it into appSettings, prepares two local SQLite databases and a comment CSV, then starts an
' update check. Every preference change goes through QsaveXml, which edits one element in the file
' and then reloads the whole file into appSettings, so the object mirrors the file. Theme and font
' handlers only act once OpenLoad_flag is 1, so that controls set from saved values during startup
' do not write back. Tab content is created lazily on first selection.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MaterialDesignThemes.Wpf
Imports MaterialDesignColors
Imports System.Windows.Media
Imports System.ComponentModel
Imports System.Xml
Imports System.IO
Imports System.Xml.Serialization
Imports AvalonDock
Imports AvalonDock.Themes
Imports System.Text


Class MainWindow
    ''' <summary>
    ''' Starts with the Settings defaults; LoadXml replaces it with the deserialized file, and
    ''' QsaveXml replaces it again after every write.
    ''' </summary>
    Private appSettings As New Settings()
    Private fileName As String = $"{AppDomain.CurrentDomain.BaseDirectory}\AppSettings\App_settings.config"
    ''' <summary>
    ''' Tabs whose user control has already been created, so that each control is built once and
    ''' keeps its state across tab switches.
    ''' </summary>
    Private ReadOnly LoadedTabs As New HashSet(Of TabItem)()
    ''' <summary>
    ''' Stays 0 until Window_Loaded has finished restoring preferences, then becomes 1; the theme,
    ''' dock-theme and font handlers check it.
    ''' </summary>
    Private OpenLoad_flag As Integer = 0

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        If Not IO.Directory.Exists($"{AppDomain.CurrentDomain.BaseDirectory}\AppSettings") Then _
            IO.Directory.CreateDirectory($"{AppDomain.CurrentDomain.BaseDirectory}\AppSettings")
        ' With no settings file, the defaults held in appSettings are serialized first, so the
        ' LoadXml call inside LoadSettings and every later QsaveXml always find a file.
        If Not IO.File.Exists(fileName) Then
            SaveXml()
        Else
            Settings.UpdateXmlFile(fileName)
        End If
        ' Must run before DBCheck, because DBCheck reads appSettings.DBPath from the freshly
        ' loaded settings.
        LoadSettings()
        '初期処理
        DBCheck()
        CreateTable_Koji()
        CreateTable_App()
        CreateCsv($"{AppDomain.CurrentDomain.BaseDirectory}\AppSettings\App_Comment.csv")
        Dim exeInfo = New FileInfo($"{AppDomain.CurrentDomain.BaseDirectory}\TalvaVel.exe")
        Dim appVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        ' Shows the executable's last-write date next to the assembly version.
        Txt_Version.Text = $"{exeInfo.LastWriteTime:yyyy/MM/dd}  Ver.{appVersion}"
        'アップデートチェック
        AutoUpdaterDotNET.AutoUpdater.Start("https://updates.example/App/TalvaVel/Version.xml")
        ' While this handler is attached, the AutoUpdater.NET library reports results to
        ' OnCheckForUpdate instead of showing its own dialogs.
        AddHandler AutoUpdaterDotNET.AutoUpdater.CheckForUpdateEvent, AddressOf OnCheckForUpdate
        ' Set only after LoadSettings has run, so its ComboBox and RadioButton changes do not
        ' trigger saves.
        OpenLoad_flag = 1
        ' Snackbarメッセージを2秒遅延して表示
        ShowSnackbarWithDelay()
    End Sub
    Private Sub LoadSettings()
        LoadXml()
        ' 初期テーマの設定
        Dim selectedTheme As String = appSettings.Theme
        ' Takes the first BundledTheme among the application's merged dictionaries; if there is
        ' none, the saved theme is not applied.
        Dim themeDict = Application.Current.Resources.MergedDictionaries.OfType(Of MaterialDesignThemes.Wpf.BundledTheme)().FirstOrDefault()
        If themeDict IsNot Nothing Then
            themeDict.PrimaryColor = GetPrimaryColorByName(selectedTheme)
        End If
        ' 初期フォントの設定
        Dim newFontFamily As New FontFamily(appSettings.AppFont)
        Application.Current.Resources("AppFontFamily") = newFontFamily
        ' ComboBoxの初期選択を設定
        For Each item As ComboBoxItem In FontComboBox.Items
            ' Compares FontFamily objects built from the saved name; if no item matches, the
            ' ComboBox keeps its current selection while the font resource is still applied.
            If item.FontFamily.Equals(newFontFamily) Then
                FontComboBox.SelectedItem = item
                Exit For
            End If
        Next
        ' Attached before the value is assigned, so the assignment runs OnSliderValueChanged and
        ' applies the saved weight at startup.
        AddHandler Sld_Fontweight.ValueChanged, AddressOf OnSliderValueChanged
        Sld_Fontweight.Value = appSettings.AppFontWeight
        ' ドックマネージャーの初期テーマ設定
        Select Case appSettings.DockTheme
            Case 1
                ThemeMetro.IsChecked = True
            Case 2
                ThemeLight.IsChecked = True
            Case 3
                ThemeBlue.IsChecked = True
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' Not guarded by OpenLoad_flag, so the startup assignment in LoadSettings also writes the same
    ''' weight back to the file.
    ''' </summary>
    Private Sub OnSliderValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' スライダーの値をFontWeightに変換
        Dim weight As Integer = CInt(e.NewValue)
        ' FromOpenTypeWeight accepts 1 to 999; for example a slider value of 700.4 rounds to 700
        ' and displays as Bold.
        Dim newFontWeight As FontWeight = FontWeight.FromOpenTypeWeight(weight)
        ' TextBlockに現在のFontWeightを設定（この値を直接変更するため）
        Txt_Fweight.Text = newFontWeight.ToString()
        ' アプリケーション全体のデフォルトFontWeightを変更
        Application.Current.Resources("ControlFontWeight") = newFontWeight
        QsaveXml("AppFontWeight", weight, "int")
    End Sub
    ''' <summary>
    ''' SourceInitialized fires before Loaded, so this reads the XML directly instead of relying on
    ''' appSettings, which is not loaded yet.
    ''' </summary>
    Private Sub Window_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        'ウィンドウ位置、サイズ、状態を設定
        If IO.File.Exists(fileName) Then
            ' Any missing element or unparsable number is caught and ignored, leaving the size and
            ' position from markup.
            Try
                Dim XmlSet As XDocument = XDocument.Load(fileName)
                Dim wleft As Double = Double.Parse(XmlSet.Root.Element("AppLeft").Value)
                Dim wtop As Double = Double.Parse(XmlSet.Root.Element("AppTop").Value)
                Dim wwidth As Double = Double.Parse(XmlSet.Root.Element("AppWidth").Value)
                Dim wheight As Double = Double.Parse(XmlSet.Root.Element("AppHeight").Value)
                Dim wstate As String = XmlSet.Root.Element("WState").Value
                ' 画面内に収まっているか
                If wleft >= 0 AndAlso wleft + wwidth < SystemParameters.VirtualScreenWidth Then _
                    Me.Left = wleft
                ' Each axis is checked separately; for example left 1800 and width 300 on a
                ' 1920-wide virtual screen gives 2100, so Left is not restored while Top still may
                ' be.
                If wtop >= 0 AndAlso wtop + wheight < SystemParameters.VirtualScreenHeight Then _
                    Me.Top = wtop
                ' 幅、高さが0より大きく、ディスプレイサイズ以下なら設定
                If wwidth > 0 Then
                    ' Width and height are compared with the work area, not the virtual screen,
                    ' and values larger than it are skipped.
                    If wwidth <= SystemParameters.WorkArea.Width Then Me.Width = wwidth
                End If
                If wheight > 0 Then
                    If wheight <= SystemParameters.WorkArea.Height Then Me.Height = wheight
                End If
                ' ウィンドウの状態を前回のものに設定
                Select Case wstate
                    Case "Maximized"
                        Me.WindowState = WindowState.Maximized
                    Case "Minimized"
                        Me.WindowState = WindowState.Minimized
                    Case Else
                        Me.WindowState = WindowState.Normal
                End Select
            Catch ex As Exception
            End Try
        End If
    End Sub
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        'ウィンドウ位置、サイズ、状態を保存
        If Me.WindowState = WindowState.Normal Then
            ' Each QsaveXml call reloads, edits and rewrites the whole file, so closing rewrites
            ' it five times.
            QsaveXml("AppLeft", Me.Left, "Dou")
            QsaveXml("AppTop", Me.Top, "Dou")
            QsaveXml("AppWidth", Me.Width, "Dou")
            QsaveXml("AppHeight", Me.Height, "Dou")
        Else
            QsaveXml("AppLeft", Me.RestoreBounds.Left, "Dou")
            QsaveXml("AppTop", Me.RestoreBounds.Top, "Dou")
            QsaveXml("AppWidth", Me.RestoreBounds.Width, "Dou")
            QsaveXml("AppHeight", Me.RestoreBounds.Height, "Dou")
        End If
        QsaveXml("WState", Me.WindowState.ToString(), "str")
        ' No Unloaded is raised while the application shuts down, so the list view saves its zoom and layout here.
        TryCast(Tab_KojiList.Content, W1_KojiList)?.YourUserControl_Unloaded(Me, Nothing)
    End Sub
    Private Sub BtnCommon_Click(sender As Object, e As RoutedEventArgs)
        ' The button's Uid carries a number from 0 to 4; other numbers select nothing, and a
        ' non-numeric Uid throws.
        Select Case Integer.Parse(CType(e.Source, Button).Uid)
            Case 0
                Tab_Main.SelectedItem = Tab_KojiList
            Case 1
                Tab_Main.SelectedItem = Tab_KojiCalendar
            Case 2
                Tab_Main.SelectedItem = Tab_App
            Case 3
                Tab_Main.SelectedItem = Tab_Settings
            Case 4
                Tab_Main.SelectedItem = Tab_KeyDocument
        End Select
        ' Closes the navigation menu after each choice, including when no tab was selected.
        MenuToggleButton.IsChecked = False
    End Sub
    ''' <summary>
    ''' Reads Tab_Main.SelectedItem rather than the event's items, so a re-raised event for an
    ''' already loaded tab only finds it in LoadedTabs and does nothing.
    ''' </summary>
    Private Sub Tab_Main_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' 選択されたタブを取得
        Dim selectedTab As TabItem = DirectCast(Tab_Main.SelectedItem, TabItem)
        ' タブが既にロードされているかチェック
        If Not LoadedTabs.Contains(selectedTab) Then
            ' 名前からユーザーコントロールのインスタンスを生成してタブのコンテンツに設定
            Dim tabName As String = selectedTab.Name
            ' Tabs with other names are still marked as loaded without receiving content.
            Select Case tabName
                Case "Tab_KojiList"
                    selectedTab.Content = New W1_KojiList()
                Case "Tab_KojiCalendar"
                    selectedTab.Content = New W2_KojiCalendar()
                Case "Tab_App"
                    selectedTab.Content = New W3_App()
                Case "Tab_Settings"
                    selectedTab.Content = New W4_Settigs()
                Case "Tab_KeyDocument"
                    selectedTab.Content = New W5_KeyDocument()
            End Select
            ' タブをロード済みとしてマーク
            LoadedTabs.Add(selectedTab)
        End If
    End Sub
    ''' <summary>
    ''' Async Sub returns at the first Await, so Window_Loaded finishes without waiting; the
    ''' continuation resumes on the UI thread, where the Snackbar can be used.
    ''' </summary>
    Private Async Sub ShowSnackbarWithDelay()
        ' 2秒間遅延
        Await Task.Delay(2000)
        Snackbar1.MessageQueue.Enqueue("Welcome!!")
    End Sub
    ''' <summary>
    ''' Normalizes the stored database path: an existing file is saved back as is, otherwise the
    ''' local DB_Koji.db created by CreateTable_Koji becomes the path.
    ''' </summary>
    Private Sub DBCheck()
        '【起動用】起動時にDBパスが有効化を確認
        Dim inputPath As String = appSettings.DBPath
        Dim isUncPath As Boolean
        Dim outputPath As String
        ' A path beginning with four backslashes loses two for the existence check; for example
        ' \\\\srv\share\a.db is checked as \\srv\share\a.db and saved with the two restored.
        If inputPath.Length >= 4 AndAlso inputPath.Substring(0, 4) = "\\\\" Then
            outputPath = inputPath.Substring(2)
            isUncPath = True
        Else
            ' 入力パスがUNC形式でない場合はそのまま使用する
            outputPath = inputPath
            isUncPath = False
        End If
        ' Whenever the file cannot be found, the user's path is replaced by the local default in
        ' the settings file.
        If FileSystemHelper.FileExists(outputPath) Then
            ' パス違いが発生しないように現在のパス状況を保存
            Select Case isUncPath
                Case False
                    QsaveXml("DBPath", outputPath, "str")
                Case True
                    QsaveXml("DBPath", "\\" + outputPath, "str")
            End Select
        Else
            QsaveXml("DBPath", AppDomain.CurrentDomain.BaseDirectory + "\AppSettings\DB_Koji.db", "str")
        End If
    End Sub
    ''' <summary>
    ''' CREATE TABLE IF NOT EXISTS makes this repeatable on every start; an existing table keeps its
    ''' columns even if this list changes.
    ''' </summary>
    Private Sub CreateTable_Koji()
        '【起動用】ローカルDB(工事情報)の作成
        Using con As New SQLite.SQLiteConnection("Data Source =" + AppDomain.CurrentDomain.BaseDirectory + "\AppSettings\DB_Koji.db")
            con.Open()
            Using cmd As SQLite.SQLiteCommand = con.CreateCommand()
                Dim stb As New Text.StringBuilder
                stb.Append("CREATE TABLE IF NOT EXISTS Table_Koji (")
                stb.Append("  '発注者' TEXT")
                stb.Append("  , '工事件名' TEXT")
                stb.Append("  , '規模' TEXT")
                stb.Append("  , '年度' TEXT")
                stb.Append("  , 'Kickoff会議' TEXT")
                stb.Append("  , 'ＶＥ' TEXT")
                stb.Append("  , '施計' TEXT")
                stb.Append("  , '簡易' TEXT")
                stb.Append("  , '質問1' TEXT")
                stb.Append("  , '回答1' TEXT")
                stb.Append("  , '提案提出' TEXT")
                stb.Append("  , '提案担当' TEXT")
                stb.Append("  , 'フォルダパス0' TEXT")
                stb.Append("  , 'フォルダパス1' TEXT")
                stb.Append("  , '決裁会議' TEXT")
                stb.Append("  , '入札日' TEXT")
                stb.Append("  , '開札日' TEXT")
                stb.Append("  , '質問2' TEXT")
                stb.Append("  , '回答2' TEXT")
                stb.Append("  , '歩掛資料' TEXT")
                stb.Append("  , '積算担当' TEXT")
                stb.Append("  , 'フォルダパス2' TEXT")
                stb.Append("  , '予算担当' TEXT")
                stb.Append("  , '入札金額' TEXT")
                stb.Append("  , 'コメント' TEXT")
                stb.Append("  , 'Map' TEXT")
                stb.Append("  , '緯度経度' TEXT")
                stb.Append("  , '結果' TEXT")
                ' In SQLite an INTEGER PRIMARY KEY column aliases the rowid, so id is assigned
                ' automatically when an insert leaves it out.
                stb.Append("  , 'id' INTEGER PRIMARY KEY")
                stb.Append(")"c)
                cmd.CommandText = stb.ToString
                cmd.ExecuteNonQuery()
            End Using
            con.Close()
            con.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' AppID is a plain INTEGER, not a key, so the schema allows duplicate or empty IDs.
    ''' </summary>
    Private Sub CreateTable_App()
        '【起動用】ローカルDB(アプリ情報)の作成
        Using con As New SQLite.SQLiteConnection("Data Source =" + AppDomain.CurrentDomain.BaseDirectory + "\AppSettings\DB_App.db")
            con.Open()
            Using cmd As SQLite.SQLiteCommand = con.CreateCommand()
                Dim stb As New Text.StringBuilder
                stb.Append("CREATE TABLE IF NOT EXISTS Table_App (")
                stb.Append("  'AppID' INTEGER")
                stb.Append("  , 'AppName' TEXT")
                stb.Append("  , 'AppDir' TEXT")
                stb.Append("  , 'AppType' TEXT")
                stb.Append("  , 'User' TEXT")
                stb.Append("  , 'Password' TEXT")
                stb.Append(")"c)
                cmd.CommandText = stb.ToString
                cmd.ExecuteNonQuery()
            End Using
            con.Close()
            con.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Writes the default comment list only when the file is absent, so user edits are never
    ''' overwritten.
    ''' </summary>
    Private Sub CreateCsv(filePath As String)
        If IO.File.Exists(filePath) = False Then
            Dim sb As New Text.StringBuilder
            sb.AppendLine("資格確認通知: /")
            sb.AppendLine("一次審査結果: /")
            sb.AppendLine("対比表Format:済")
            sb.AppendLine("質問:済")
            sb.AppendLine("工事概要書:済")
            sb.AppendLine("提案費用:済")
            ' Registering CodePagesEncodingProvider is required on .NET Core and later before code
            ' page 932 can be obtained; registering again is harmless.
            Text.Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            Dim sjisEncoding As Encoding = Text.Encoding.GetEncoding(932) ' 932はShift_JISのコードページ番号
            Using sw As New StreamWriter(filePath, False, sjisEncoding)
                sw.Write(sb.ToString)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Detaching OnCheckForUpdate first lets AutoUpdater.NET show its own dialogs for this manual
    ''' check.
    ''' </summary>
    Private Sub UpDate()
        'アップデートチェック
        RemoveHandler AutoUpdaterDotNET.AutoUpdater.CheckForUpdateEvent, AddressOf OnCheckForUpdate
        AutoUpdaterDotNET.AutoUpdater.Start("https://updates.example/App/TalvaVel/Version.xml")
        AutoUpdaterDotNET.AutoUpdater.ReportErrors = True
    End Sub
    Private Sub OnCheckForUpdate(ByVal args As AutoUpdaterDotNET.UpdateInfoEventArgs)
        ' Only an available update changes the UI; other results leave the text as is.
        If args IsNot Nothing AndAlso args.IsUpdateAvailable Then
            ' UIスレッドに変更を反映
            Me.Dispatcher.Invoke(Sub()
                                     UpdateTextBlock.Text = "新しいバージョンが利用可能です。"
                                 End Sub)
        End If
    End Sub
#Region "Theme_Control"
    ''' <summary>
    ''' Anchors the theme popup to the Border that raised the event.
    ''' </summary>
    Private Sub PopOpen(sender As Object, e As RoutedEventArgs)
        Pop_Theme.PlacementTarget = TryCast(sender, Border)
        Pop_Theme.IsOpen = True
    End Sub
    Private Sub PopClose(sender As Object, e As RoutedEventArgs)
        Pop_Theme.IsOpen = False
    End Sub
    ''' <summary>
    ''' Uid holds the display name passed to GetPrimaryColorByName; the theme is saved only after it
    ''' has been applied.
    ''' </summary>
    Private Sub ThemeColorChanged(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 Then
            Dim selectedTheme As String = CStr(sender.Uid)
            Dim themeDict = Application.Current.Resources.MergedDictionaries.OfType(Of MaterialDesignThemes.Wpf.BundledTheme)().FirstOrDefault()
            If themeDict IsNot Nothing Then
                themeDict.PrimaryColor = GetPrimaryColorByName(selectedTheme)
                QsaveXml("Theme", selectedTheme, "str")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Maps display names, including the spaced forms such as "Deep Purple", to PrimaryColor
    ''' values; an unknown name returns the enum's default value.
    ''' </summary>
    Private Function GetPrimaryColorByName(Btn_Name As String) As PrimaryColor
        Select Case Btn_Name
            Case "Red"
                Return PrimaryColor.Red
            Case "Pink"
                Return PrimaryColor.Pink
            Case "Purple"
                Return PrimaryColor.Purple
            Case "Deep Purple"
                Return PrimaryColor.DeepPurple
            Case "Indigo"
                Return PrimaryColor.Indigo
            Case "Blue"
                Return PrimaryColor.Blue
            Case "Light Blue"
                Return PrimaryColor.LightBlue
            Case "Cyan"
                Return PrimaryColor.Cyan
            Case "Teal"
                Return PrimaryColor.Teal
            Case "Green"
                Return PrimaryColor.Green
            Case "Light Green"
                Return PrimaryColor.LightGreen
            Case "Lime"
                Return PrimaryColor.Lime
            Case "Yellow"
                Return PrimaryColor.Yellow
            Case "Amber"
                Return PrimaryColor.Amber
            Case "Orange"
                Return PrimaryColor.Orange
            Case "Deep Orange"
                Return PrimaryColor.DeepOrange
            Case "Brown"
                Return PrimaryColor.Brown
            Case "Gray"
                Return PrimaryColor.Grey
            Case "Blue Gray"
                Return PrimaryColor.BlueGrey
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' If the list tab has never been opened, no W1_KojiList exists, so neither the dock theme nor
    ''' its saved number changes.
    ''' </summary>
    Private Sub Rtn_Theme_Checked(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 Then
            Dim themeButton = TryCast(sender, RadioButton)
            ' Searches the visual tree from the window; a TabControl renders only the selected
            ' tab's content, so the list may not be found while another tab is shown.
            Dim kojiList = FindVisualChild(Of W1_KojiList)(Me)
            If themeButton IsNot Nothing AndAlso kojiList IsNot Nothing Then
                ' Each radio button in the group fires Checked only for its own selection; the
                ' IsChecked test adds a guard against other callers.
                If themeButton.IsChecked = True Then
                    Dim dockManager = DirectCast(kojiList.FindName("uxDockingManager"), DockingManager)
                    If dockManager IsNot Nothing Then
                        Select Case themeButton.Name
                            Case "ThemeMetro"
                                dockManager.Theme = New MetroTheme()
                                QsaveXml("DockTheme", 1, "int")
                            Case "ThemeLight"
                                dockManager.Theme = New Vs2013LightTheme()
                                QsaveXml("DockTheme", 2, "int")
                            Case "ThemeBlue"
                                dockManager.Theme = New Vs2013BlueTheme()
                                QsaveXml("DockTheme", 3, "int")
                            Case Else
                        End Select
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Depth-first, pre-order search that returns the first element of type T and does not descend
    ''' into a match; returns Nothing when none exists.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
            If TypeOf child Is T Then
                Return CType(child, T)
            Else
                Dim childOfChild = FindVisualChild(Of T)(child)
                If childOfChild IsNot Nothing Then
                    Return childOfChild
                End If
            End If
        Next
        Return Nothing
    End Function
#End Region
#Region "Font_Control"
    ''' <summary>
    ''' FontFamily.ToString returns the family source name, which LoadSettings later passes back to
    ''' the FontFamily constructor.
    ''' </summary>
    Private Sub FontComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If OpenLoad_flag = 1 Then
            Dim selectedItem = TryCast(FontComboBox.SelectedItem, ComboBoxItem)
            If selectedItem IsNot Nothing Then
                Application.Current.Resources("AppFontFamily") = selectedItem.FontFamily
                QsaveXml("AppFont", selectedItem.FontFamily.ToString(), "str")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each wheel notch moves the slider by SmallChange regardless of Delta's size; the slider
    ''' clamps the value to its range, and ValueChanged then saves it.
    ''' </summary>
    Private Sub MySlider_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim sld As Slider = DirectCast(sender, Slider)
        If e.Delta > 0 Then
            sld.Value += sld.SmallChange
        Else
            sld.Value -= sld.SmallChange
        End If
        ' Marking the event handled stops an enclosing ScrollViewer from scrolling at the same
        ' time.
        e.Handled = True
    End Sub
#End Region
#Region "Xml_Control"
    Private Sub SaveXml()
        Dim serializer As New XmlSerializer(GetType(Settings))
        ' UTF-8 without a byte-order mark, matching the encoding LoadXml reads with.
        Using writer = New StreamWriter(fileName, False, New UTF8Encoding(False))
            serializer.Serialize(writer, appSettings)
            writer.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Updates one top-level element named by Keys; kata selects how val is parsed first, for
    ''' example "int" turns "2" into the number 2.
    ''' </summary>
    Private Sub QsaveXml(ByVal Keys As String, ByVal val As String, ByVal kata As String)
        Dim XmlSet As XDocument = XDocument.Load(fileName)
        Dim QS As XElement = XmlSet.Root.Element(Keys)
        If kata = "str" Then
            QS.SetValue(val)
        ElseIf kata = "int" Then
            Dim intValue As Integer = Integer.Parse(val) ' または、必要に応じてInteger.TryParseを使用します。
            QS.SetValue(intValue)
        ElseIf kata = "Dou" Then
            Dim douValue As Double = Double.Parse(val) ' または、必要に応じてDouble.TryParseを使用します。
            QS.SetValue(douValue)
        ElseIf kata = "bool" Then
            Dim blnValue As Boolean = Boolean.Parse(val) ' または、必要に応じてBoolean.TryParseを使用します。
            QS.SetValue(blnValue)
        End If
        XmlSet.Save(fileName)
        ' Reloading keeps appSettings identical to the file, so later reads such as RootFolder see
        ' the value just written.
        LoadXml()
    End Sub
    ''' <summary>
    ''' If the file is missing, appSettings keeps whatever it held before.
    ''' </summary>
    Private Sub LoadXml()
        If Not IO.File.Exists(fileName) Then
        Else
            Dim serializer As New XmlSerializer(GetType(Settings))
            Using reader = New StreamReader(fileName, New UTF8Encoding(False))
                appSettings = DirectCast(serializer.Deserialize(reader), Settings)
                reader.Close()
            End Using
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Reloads the settings first so that folder paths written to the file since the last load are
    ''' used.
    ''' </summary>
    Private Async Sub RootFolder(sender As Object, e As RoutedEventArgs)
        Dim selectedFolder As String = Nothing
        LoadXml()
        Select Case CType(sender, Button).Name
            Case "Btn_Kroot"
                selectedFolder = appSettings.KokokuDefault
            Case "Btn_Troot"
                selectedFolder = appSettings.TeianDefault
            Case "Btn_Sroot"
                selectedFolder = appSettings.SekisanDefault
            ' Any other button leaves selectedFolder as Nothing, which is passed on to the
            ' existence check unchanged.
            Case Else
        End Select
        Try
            If Await FileSystemHelper.DirectoryExistsAsync(selectedFolder) Then
                Process.Start("EXPLORER.EXE", selectedFolder)
            Else
                Snackbar1.MessageQueue.Enqueue("フォルダが存在しないか、アクセスできません。")
            End If
        Catch ex As ArgumentException
            Snackbar1.MessageQueue.Enqueue("フォルダが存在しないか、アクセスできません。")
        End Try
    End Sub
End Class
