' A WPF user control for a list of construction jobs (Koji) that combines docking panes, a data
' grid, a tree view and an embedded WebView2 browser. On Loaded it restores the docking layout,
' copies stored settings into toggles, pickers, colours, theme and zoom, then builds the grid and
' tree and starts the browser. On Unloaded it reloads the settings, writes back the current zoom,
' and saves the settings and the layout. NewKoji shows an entry dialog, inserts one row into
' SQLite from its controls, and rebuilds the grid and tree. DockNormal and DockHybrid rebuild the
' layout tree from the five panes cached by the constructor and record which mode was chosen.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32
Imports System.Windows.Media.Animation

Imports AvalonDock
Imports AvalonDock.Layout
Imports AvalonDock.Themes
Imports Microsoft.Web.WebView2.Core
Imports TalvaVel.Usercontrol

Imports System.Windows.Controls
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.Text.Json
Imports Microsoft.Web

Imports TalvaVel.TalvaVel.Usercontrol
Imports System.Windows.Controls.Primitives
Imports System.Globalization  'calendar
Imports TalvaVel.VisualBasic.Japanese

Imports DGM = DataGridMango

Partial Public Class W1_KojiList
    Inherits UserControl

    ''' <summary>
    ''' The constructor finds these five layout elements once by ContentId, and DockNormal and
    ''' DockHybrid reuse them. Each rebuild moves the same instances into a new tree, so their
    ''' content and state carry over. A lookup that matches no ContentId leaves the field Nothing.
    ''' </summary>
    Dim Document1 As LayoutDocument
    Dim Document2 As LayoutDocument
    Dim Anchorable1 As LayoutAnchorable
    Dim Anchorable2 As LayoutAnchorable
    Dim Anchorable3 As LayoutAnchorable

    ''' <summary>
    ''' LoadSettings copies this object into controls after LoadXml fills it. Unloaded changes only
    ''' Zoom on it before saving.
    ''' </summary>
    Public appSettings As New Settings()
    Dim fileName As String = $"{AppDomain.CurrentDomain.BaseDirectory}\AppSettings\App_settings.config"
    Dim LayoutFile As String = $"{AppDomain.CurrentDomain.BaseDirectory}\AppSettings\App_Layout.xml"
    ''' <summary>
    ''' Set to 1 only as the last step of UserControl_Loaded, so it reads 0 while the loading steps
    ''' run and 1 after them.
    ''' </summary>
    Dim OpenLoad_flag As Integer = 0
    ''' <summary>
    ''' Evaluated when the control is constructed. TryCast gives Nothing if the application's main
    ''' window is not a MainWindow.
    ''' </summary>
    Dim mainWindow As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)

    Dim List1 As New ObservableCollection(Of KojiIndex)
    ''' <summary>
    ''' One shared transform. LoadSettings attaches it to Dg_Koji and Unloaded reads ScaleX back
    ''' into appSettings.Zoom, so any change to its scale both resizes the grid and becomes the
    ''' saved zoom.
    ''' </summary>
    Private zoomTransform As New ScaleTransform

    Dim Rclick_flag As Integer = 0
    Dim isScrolling As Boolean = False
    Dim rightClickTimer As New DispatcherTimer()
    Dim _CTreeViewDatas As New List(Of CTreeViewData)
    ''' <summary>
    ''' The pattern has four groups: degrees, minutes and seconds as digit runs, then a hemisphere
    ''' letter. For example, 35°41'22"N yields 35, 41, 22 and N. The doubled quote in the literal
    ''' stands for one quote character.
    ''' </summary>
    Dim dmsPattern As String = "(\d+)°(\d+)'(\d+)""([NSEW])"
    Dim SearchFlag As Integer = 0
    Dim NullFlag As Integer = 0
    Dim SearchKikan As String = ""
    Dim SearchKibo As String = ""
    Dim SearchHachusya As String = ""
    Dim SearchKojiName As String = ""
    Dim SearchKekka As String = ""
    Dim SearchGtanto As String = ""
    Dim SearchStanto As String = ""
    Dim SearchYtanto As String = ""
    Dim Tgb_flag As Integer = 0
    Dim Cp_flag As Integer = 0

    ''' <summary>
    ''' InitializeComponent must run first so that uxDockingManager and its XAML layout exist.
    ''' Descendents walks the whole layout tree, and FirstOrDefault takes the first match for each
    ''' ContentId.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        Document1 = uxDockingManager.Layout.Descendents().OfType(Of LayoutDocument)().FirstOrDefault(Function(a) a.ContentId = "Schedule")
        Document2 = uxDockingManager.Layout.Descendents().OfType(Of LayoutDocument)().FirstOrDefault(Function(a) a.ContentId = "Browser")
        Anchorable1 = uxDockingManager.Layout.Descendents().OfType(Of LayoutAnchorable)().FirstOrDefault(Function(a) a.ContentId = "Tree")
        Anchorable2 = uxDockingManager.Layout.Descendents().OfType(Of LayoutAnchorable)().FirstOrDefault(Function(a) a.ContentId = "Search")
        Anchorable3 = uxDockingManager.Layout.Descendents().OfType(Of LayoutAnchorable)().FirstOrDefault(Function(a) a.ContentId = "Setting")
    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)

        '1.DockingManagerレイアウトを読込
        LoadLayout()

        '2.appSettingsをロード
        LoadSettings()

        '3.タイトル文字に今日の日付をセット
        GetToday()

        '4.Kojiリストデータグリッドをセット
        DgView()

        '5.TreeView 読み込み 
        Tv_Koji_MakeAsync()

        '6.Browser initialize 
        WebView21.EnsureCoreWebView2Async()
        ' EnsureCoreWebView2Async is not awaited, so these handlers are attached and the buttons
        ' updated while the browser core may still be starting.
        AddHandler WebView21.NavigationCompleted, AddressOf WebView_NavigationCompleted
        ' UpdateNavigationButtons serves both as this event handler and as a direct call with
        ' Nothing arguments below, so it has to cope with a null sender and null event args.
        AddHandler WebView21.NavigationStarting, AddressOf UpdateNavigationButtons

        'Browser 戻るボタン初期化
        UpdateNavigationButtons(Nothing, Nothing)

        'Docking  <AddHandler> KojiList リスト選択の時、対応するドッキングペインをアクティブにする
        AddHandler uxDockingManager.MouseDown, AddressOf DockingManager_MouseDown

        'Open&Load flag   _flag = 1
        OpenLoad_flag = 1
    End Sub

    ''' <summary>
    ''' Reacts only when the clicked element's DataContext is a LayoutAnchorable that is currently
    ''' auto-hidden. Docked panes and any other clicks are ignored.
    ''' </summary>
    Private Sub DockingManager_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim clickedItem As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
        If clickedItem IsNot Nothing Then
            Dim selectedPane As LayoutAnchorable = TryCast(clickedItem.DataContext, LayoutAnchorable)
            If selectedPane IsNot Nothing AndAlso selectedPane.IsAutoHidden Then
                ' Make the pane visible
                selectedPane.ToggleAutoHide()
            End If
        End If
    End Sub

    Friend Sub YourUserControl_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        '前面の（TalvaVelアプリ）閉じるようにする時、このイベントをキャッチ

        '1.クローズする時、appSettingsを.configファイルに保存する
        ' Other parts may have saved settings since this view loaded them, so reload first.
        LoadXml()
        ' Zoom is assigned between the reload and the save, so it is the one value this view
        ' writes back. Assigning it before LoadXml would let the reload replace it.
        appSettings.Zoom = zoomTransform.ScaleX
        SaveXml()

        '2.DockingManagerレイアウトを保存
        SaveLayout()

    End Sub

    ''' <summary>
    ''' Builds the title text for today's date. The Gregorian year comes first, then the era name
    ''' and era year in brackets, then a line break, then month, day and abbreviated weekday.
    ''' </summary>
    Private Sub GetToday()
        'Set
        Dim Jc As New CultureInfo("ja-JP", False)
        Jc.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar()
        ' Only "gy" is formatted with Jc, whose calendar is JapaneseCalendar, so only it yields
        ' the era name and era year. The other parts use the current culture.
        Txt_Today.Text = $"{Today:yyyy}[{Today.ToString("gy", Jc)}]年{vbCrLf}  {Today:MM}月{Today:dd}日({Today:ddd})"
    End Sub

    ''' <summary>
    ''' LoadXml must come first because every assignment below reads appSettings.
    ''' </summary>
    Private Sub LoadSettings()

        'load Xml on appSettings 
        LoadXml()

        '歩掛_2025 導入
        Tgb_Kibo.IsChecked = appSettings.Tgb_Kibo
        Tgb_Nendo.IsChecked = appSettings.Tgb_Nendo

        Tgb_Kickoff.IsChecked = appSettings.Tgb_Kickoff
        Tgb_TSyubetsu.IsChecked = appSettings.Tgb_TSyubetsu
        Tgb_Q1.IsChecked = appSettings.Tgb_Q1
        Tgb_A1.IsChecked = appSettings.Tgb_A1
        Tgb_TTeisyutsu.IsChecked = appSettings.Tgb_TTeisyutsu
        Tgb_TTanto.IsChecked = appSettings.Tgb_TTanto

        Tgb_Kessai.IsChecked = appSettings.Tgb_Kessai

        Tgb_Nyusatsu.IsChecked = appSettings.Tgb_Nyusatsu
        Tgb_Kaisatsu.IsChecked = appSettings.Tgb_Kaisatsu
        Tgb_Q2.IsChecked = appSettings.Tgb_Q2
        Tgb_A2.IsChecked = appSettings.Tgb_A2
        Tgb_Bugakari.IsChecked = appSettings.Tgb_Bugakari
        Tgb_STanto.IsChecked = appSettings.Tgb_STanto
        Tgb_YTanto.IsChecked = appSettings.Tgb_YTanto
        Tgb_Kingaku.IsChecked = appSettings.Tgb_Kingaku

        Tgb_Comment.IsChecked = appSettings.Tgb_Comment
        Exp_Comment.IsExpanded = appSettings.Exp_Comment

        '二.フィルター開札日　初期化
        Dtp_Filter.Text = Today.AddDays(appSettings.KaisatsubiFillter)

        '三.年度　初期化
        Cmb_Nendo.Text = Today.AddMonths(-3).Year

        '四.本日　刻版色　初期化
        Dim TodayColor As Brush = CType(New BrushConverter().ConvertFrom(appSettings.TodayColor), SolidColorBrush)
        ' BrushConverter accepts colour names or hex strings such as #FFFF0000. A stored value it
        ' cannot parse raises an exception here and stops the rest of LoadSettings.
        Cp_Today.Background = TodayColor

        '五.昨日　刻版色　初期化
        Dim YesterdayColor As Brush = CType(New BrushConverter().ConvertFrom(appSettings.YesterdayColor), SolidColorBrush)
        Cp_Yesterday.Background = YesterdayColor

        '六.近いうち(日数)　刻版色　初期化
        Dim SoonColor As Brush = CType(New BrushConverter().ConvertFrom(appSettings.SoonColor), SolidColorBrush)
        Cp_Soon.Background = SoonColor
        Txt_Soondays.Text = appSettings.SoonDays

        'Dclick設定初期化
        Select Case appSettings.Dclick
            ' Any value outside 0 to 4 leaves the radio buttons as the XAML sets them.
            Case 0
                Dclick_Edit.IsChecked = True
            Case 1
                Dclick_Kokoku.IsChecked = True
            Case 2
                Dclick_Teian.IsChecked = True
            Case 3
                Dclick_Sekisan.IsChecked = True
            Case 4
                Dclick_KojiInfo.IsChecked = True
            Case Else
        End Select

        'Docking  テーマをすう字で給する
        Select Case appSettings.DockTheme
            ' Values 1 to 3 choose a theme. Any other value, including 0, keeps whatever theme the
            ' docking manager already has.
            Case 1
                uxDockingManager.Theme = New MetroTheme()
            Case 2
                uxDockingManager.Theme = New Vs2013LightTheme()
            Case 3
                uxDockingManager.Theme = New Vs2013BlueTheme()
        End Select

        'Zoom
        zoomTransform.ScaleX = appSettings.Zoom
        ' Both axes take the same factor, so the grid scales uniformly.
        zoomTransform.ScaleY = appSettings.Zoom
        Dg_Koji.LayoutTransform = zoomTransform
        ' CInt rounds half to even. Zoom 1.25 shows 125%, but 1.125 gives 112.5, which shows 112%.
        Lbl_zoomTransform.Content = $"{CInt(appSettings.Zoom * 100)}%"

        Tgb_DBReload.IsChecked = appSettings.AutoReLoad
        Tgb_Browser.IsChecked = appSettings.Tgb_Browser

        'DataGridFrozen
        Chk_Frozen.IsChecked = appSettings.Chk_Frozen

        'MapProvider
        Select Case appSettings.MapProvider
            ' Only 0 and 1 select a radio button. Any other value leaves both as the XAML set
            ' them.
            Case 0
                Rbt_MapProvider0.IsChecked = True
            Case 1
                Rbt_MapProvider1.IsChecked = True
        End Select

    End Sub


    ''' <summary>
    ''' Writes KojiNew as "0" before the dialog opens. The insert runs only when the dialog returns
    ''' True.
    ''' </summary>
    Private Sub NewKoji()
        '新規 工事入力をする

        '初期値をxmlに入れる
        QsaveXml("KojiNew", "0", "str")

        'オーナー設定
        Dim Wd1 As New Wd1_KojiAdd With {.Owner = Window.GetWindow(Me)}

        'wd1.ShowDialog()でウィンドウ投げる
        Wd1.ShowDialog()

        'DialogResult = trueの時、必要情報をコントロールからxmlに入れて、SQL Insert Command開始
        If Wd1.DialogResult.Value Then
            ' The Using blocks dispose the command and then the connection, even if
            ' ExecuteNonQuery throws.
            Using conn As New SQLite.SQLiteConnection("Data Source=" & appSettings.DBPath)
                'model connectio opne
                conn.Open()

                'SQL INSERT Command
                Using command As SQLite.SQLiteCommand = conn.CreateCommand()
                    ' The 28 columns pair with @id1 to @id28 by position in this text. Parameters
                    ' are bound by name, so their Add order does not matter, but a new column
                    ' needs a new @id name here and a matching Add below.
                    command.CommandText = "
                        INSERT INTO Table_Koji (
                            発注者, 工事件名, 規模, 年度, Kickoff会議,
                            ＶＥ, 施計, 簡易, 提案提出, 提案担当, 
                            質問1, 回答1, フォルダパス0, フォルダパス1, 決裁会議,
                            入札日, 開札日, 積算担当, 質問2, 回答2,
                            歩掛資料, フォルダパス2, 予算担当, 入札金額, コメント,
                            Map, 緯度経度, 結果
                        ) VALUES (
                            @id1, @id2, @id3, @id4, @id5,
                            @id6, @id7, @id8, @id9, @id10, 
                            @id11, @id12, @id13, @id14, @id15,
                            @id16, @id17, @id18, @id19, @id20, 
                            @id21, @id22, @id23, @id24, @id25,
                            @id26, @id27, @id28
                        )"

                    command.Parameters.Add(New SQLite.SQLiteParameter("@id1", Wd1.Cmb_Orderer.Text))

                    'KojiName →　半角 カタカナ強制
                    Dim KojiName As String = Kanaxs.Kana.ToHankaku(Wd1.Txt_KojiName.Text)
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id2", KojiName))

                    command.Parameters.Add(New SQLite.SQLiteParameter("@id3", Wd1.Cmb_Kibo.Text))
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id4", Wd1.Cmb_Nendo.Text))
                    ' Optional dates are stored as short-date text in the current culture, and an
                    ' empty picker stores "" rather than NULL. The same pattern repeats for each
                    ' optional date below.
                    If Wd1.Dtp_Kickoff.SelectedDate.HasValue Then
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id5", Wd1.Dtp_Kickoff.SelectedDate.Value.ToShortDateString()))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id5", ""))
                    End If
                    'convert bool to string
                    If Wd1.Chk_VE.IsSelected Then
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id6", "〇"))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id6", "-"))
                    End If
                    If Wd1.Chk_Sekokeikaku.IsSelected Then
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id7", "〇"))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id7", "-"))
                    End If
                    If Wd1.Chk_Kani.IsSelected Then
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id8", "〇"))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id8", "-"))
                    End If
                    'add date only on 提案提出
                    If Wd1.Chk_VE.IsSelected Or Wd1.Chk_Sekokeikaku.IsSelected Or Wd1.Chk_Kani.IsSelected Then
                        ' Runs only when at least one of the three proposal types is selected. It
                        ' assumes Dtp_Teishutu then has a date, because SelectedDate.Value throws
                        ' when it is empty.
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id9", Wd1.Dtp_Teishutu.SelectedDate.Value.ToShortDateString()))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id9", ""))
                    End If

                    command.Parameters.Add(New SQLite.SQLiteParameter("@id10", Wd1.Cmb_Ttanto.Text))
                    '質問1 date　isnothing checking
                    If Wd1.Dtp_Q1.SelectedDate.HasValue Then
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id11", Wd1.Dtp_Q1.SelectedDate.Value.ToShortDateString()))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id11", ""))
                    End If
                    '回答1 date　isnothing checking
                    If Wd1.Dtp_A1.SelectedDate.HasValue Then
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id12", Wd1.Dtp_A1.SelectedDate.Value.ToShortDateString()))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id12", ""))
                    End If

                    command.Parameters.Add(New SQLite.SQLiteParameter("@id13", Wd1.Txt_Gpath.Text))
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id14", Wd1.Txt_Tpath.Text))

                    'change Kettai date & time combine to datetime string
                    If Wd1.Dtp_Meeting.SelectedDate.HasValue And Wd1.Dtp_MeetingTime.SelectedTime.HasValue Then
                        ' ScCount is the position of the first space in the time text.
                        ' AsSpan(ScCount) keeps that space and everything after it, so the meeting
                        ' date is followed by " " plus the time part of SelectedTime.
                        Dim ScCount As Integer = Wd1.Dtp_MeetingTime.SelectedTime.ToString.IndexOf(" "c)
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id15", String.Concat(Wd1.Dtp_Meeting.SelectedDate.Value.ToShortDateString, "", Wd1.Dtp_MeetingTime.SelectedTime.ToString.AsSpan(ScCount))))
                    ElseIf Wd1.Dtp_Meeting.SelectedDate.HasValue And Not Wd1.Dtp_MeetingTime.SelectedTime.HasValue Then
                        ' With a date but no time, midnight is appended as " 00:00". Rows with a
                        ' chosen time instead carry whatever time format SelectedTime.ToString
                        ' produces.
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id15", $"{Wd1.Dtp_Meeting.SelectedDate.Value.ToShortDateString}{" 00:00"}"))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id15", ""))
                    End If

                    ' Bid and opening dates are required. SelectedDate.Value throws if either
                    ' picker is empty.
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id16", Wd1.Dtp_Bid.SelectedDate.Value.ToShortDateString()))
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id17", Wd1.Dtp_Open.SelectedDate.Value.ToShortDateString()))
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id18", Wd1.Cmb_Stanto.Text))
                    If Wd1.Dtp_Q2.SelectedDate.HasValue Then
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id19", Wd1.Dtp_Q2.SelectedDate.Value.ToShortDateString()))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id19", ""))
                    End If
                    If Wd1.Dtp_A2.SelectedDate.HasValue Then
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id20", Wd1.Dtp_A2.SelectedDate.Value.ToShortDateString()))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id20", ""))
                    End If
                    If Wd1.Dtp_Bugakari.SelectedDate.HasValue Then
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id21", Wd1.Dtp_Bugakari.SelectedDate.Value.ToShortDateString()))
                    Else
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id21", ""))
                    End If
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id22", Wd1.Txt_Spath.Text))
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id23", Wd1.Cmb_Ytanto.Text))

                    'Kingaku　string to number convert 
                    Dim Kingaku As Decimal
                    ' NumberStyles.Any with the current culture accepts group separators, currency
                    ' symbols and signs. For example, "1,234,000" is stored as the number 1234000
                    ' where comma is the group separator.
                    If Decimal.TryParse(Wd1.Txt_Kingaku.Text, NumberStyles.Any, CultureInfo.CurrentCulture, Kingaku) Then
                        command.Parameters.Add(New SQLite.SQLiteParameter("@id24", Kingaku))
                    Else
                        ' A lone "-" fails TryParse and is kept as literal text. Any other
                        ' unparsable input stores "", so this column may hold a number, "-" or "".
                        If Wd1.Txt_Kingaku.Text = "-" Then
                            command.Parameters.Add(New SQLite.SQLiteParameter("@id24", "-"))
                        Else
                            command.Parameters.Add(New SQLite.SQLiteParameter("@id24", ""))
                        End If
                    End If

                    'Frozen Comment a|b|c convert
                    Dim Free As String = Wd1.Txt_Free.Text.Trim(New Char() {ControlChars.Cr, ControlChars.Lf}).Replace(vbCrLf, "|")
                    ' CR and LF are trimmed from both ends, then each CRLF becomes "|". For
                    ' example, "a CRLF b CRLF" becomes "a|b". A bare LF inside the text is left as
                    ' it is.
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id25", Free))
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id26", Wd1.Txt_Map.Text))
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id27", Wd1.Txt_IdoKeido.Text))
                    ' A new row always starts with an empty 結果.
                    command.Parameters.Add(New SQLite.SQLiteParameter("@id28", ""))

                    ' Commandを実行
                    command.ExecuteNonQuery()
                End Using   ' --- Using command As SQLite.SQLiteCommand = conn.CreateCommand() ---

                'close connectoin
                conn.Close()
            End Using   ' --- Using conn As New SQLite.SQLiteConnection(DBPath) ---

            '再びDB Data read & DataGrid View Refresh
            DgView()
            ' Both views are rebuilt from the database so the new row appears in the grid and the
            ' tree.
            Tv_Koji_MakeAsync()
        End If    ' --- End DialogResult = true ---

    End Sub

    ''' <summary>
    ''' Stores the chosen date as an offset in days from today, not as a date, so LoadSettings later
    ''' adds it back to Today. Picking a date 10 days ahead stores 10, and on the next day the
    ''' filter shows the date 10 days after that day.
    ''' </summary>
    Private Sub Dtp_Filter_CalendarClosed(sender As Object, e As RoutedEventArgs)
        '日付選択したら、DayをxmlのKaisatsubiFillterに記録おく
        Dim DiffDays As TimeSpan = CDate(Dtp_Filter.Text) - Today
        ' Today and the picker date are both at midnight, so Days is the whole-day difference,
        ' negative for past dates.
        QsaveXml("KaisatsubiFillter", DiffDays.Days, "str")
        DgView()
        Tv_Koji_MakeAsync()
    End Sub

    ''' <summary>
    ''' Moves only the calendar's displayed month, not SelectedDate. The sender must be a
    ''' DatePicker.
    ''' </summary>
    Private Sub Dtp_MouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        Dim DatePicker As DatePicker = TryCast(sender, DatePicker)

        ' Wheel up shows the previous month. Down, or a Delta of 0, shows the next month.
        If e.Delta > 0 Then

            ' Scrolling up
            DatePicker.DisplayDate = DatePicker.DisplayDate.AddMonths(-1)
        Else
            ' Scrolling down
            DatePicker.DisplayDate = DatePicker.DisplayDate.AddMonths(1)
        End If
    End Sub

    ''' <summary>
    ''' Builds a horizontal root. A star-width document pane holds both documents as tabs and takes
    ''' the remaining width, and a 300-pixel anchorable pane holds the three tool panes. Assigning
    ''' Layout replaces the whole tree.
    ''' </summary>
    Private Sub DockNormal()
        'Docking_normal　layout
        Dim l As New LayoutRoot()
        Dim p2 As New LayoutPanel With {.Orientation = Orientation.Horizontal}
        Dim Dp1 As New LayoutDocumentPane() With {.DockWidth = New GridLength(1, GridUnitType.Star)}
        Dp1.Children.Add(Me.Document1)
        Dp1.Children.Add(Me.Document2)
        p2.Children.Add(Dp1)
        ' A fixed width of 300 device-independent pixels, beside the star-sized document area.
        Dim ap1 As New LayoutAnchorablePane() With {.DockWidth = New GridLength(300)}
        ap1.Children.Add(Me.Anchorable1)
        ap1.Children.Add(Me.Anchorable2)
        ap1.Children.Add(Me.Anchorable3)

        p2.Children.Add(ap1)
        l.RootPanel = p2
        Me.uxDockingManager.Layout = l

        '<MainWindowDock  boolean> set -False
        QsaveXml("MainWindowDock", False, "bool")

    End Sub
    ''' <summary>
    ''' Like DockNormal, except each document gets its own pane, stacked vertically in a star-width
    ''' column, and the three tool panes start auto-hidden.
    ''' </summary>
    Private Sub DockHybrid()
        'Docking_hybrid    Layout
        Dim l As New LayoutRoot()
        Dim p2 As New LayoutPanel With {.Orientation = Orientation.Horizontal}
        ' The vertical inner panel splits the document column into Schedule above and Browser
        ' below.
        Dim p3 As New LayoutPanel() With {.Orientation = Orientation.Vertical, .DockWidth = New GridLength(1, GridUnitType.Star)}
        Dim Dp1 As New LayoutDocumentPane()
        Dp1.Children.Add(Me.Document1)
        p3.Children.Add(Dp1)
        Dim Dp2 As New LayoutDocumentPane()
        Dp2.Children.Add(Me.Document2)
        p3.Children.Add(Dp2)
        p2.Children.Add(p3)
        Dim ap1 As New LayoutAnchorablePane() With {.DockWidth = New GridLength(300)}
        ap1.Children.Add(Me.Anchorable1)
        ap1.Children.Add(Me.Anchorable2)
        ap1.Children.Add(Me.Anchorable3)
        p2.Children.Add(ap1)
        l.RootPanel = p2
        Me.uxDockingManager.Layout = l

        '■　三つのアンカーペインを初期表示では隠れるようにする
        Me.Dispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, Sub()
                                                                          ' Queued at ApplicationIdle, so the toggles run
                                                                          ' after the new layout has been applied. The panes
                                                                          ' are docked at this point, so each ToggleAutoHide
                                                                          ' hides one.
                                                                          Me.Anchorable1.ToggleAutoHide()
                                                                          Me.Anchorable2.ToggleAutoHide()
                                                                          Me.Anchorable3.ToggleAutoHide()
                                                                      End Sub)

        '<MainWindowDock  boolean> set -True
        QsaveXml("MainWindowDock", True, "bool")

    End Sub
End Class
