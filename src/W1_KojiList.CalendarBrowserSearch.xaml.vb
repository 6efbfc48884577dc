' Drives the project list's side panes: a calendar that marks the selected project's milestone
' dates, a WebView2 browser that shows a map or an intranet search for that project, and the
' filter fragments used to search the project table. Selecting a grid row runs CalendarViewChange,
' which rebuilds the shared List3 from Table_Koji through Create_List3 and then, when the map or
' intranet tab is active, sends the project's coordinates or name to the browser. Search filters
' are kept as WHERE and "and" string fragments in form-level fields; SearchJoken fills them just
' before Searching is called, and the drop-down builders reuse the same period fragment. NullFlag
' is raised while a drop-down list is being refilled, so SearchResult does nothing until it is
' lowered again. Coordinates are stored in Table_Koji as a "lat,long" decimal string that
' Set_IdoKeido writes and CalendarViewChange and MapStart read.
Imports System.IO
Imports TalvaVel.VisualBasic.Japanese
Imports TalvaVel.UserFunctions
Imports TalvaVel.ClsEvent
Imports TalvaVel.ClsExcelData
Imports TalvaVel.ComFunction
Imports System.Xml.XPath
Imports System.Data.SQLite
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports AutoUpdaterDotNET
Imports TalvaVel.ComTeacFunction
Imports TalvaVel.ComTeacXML
Imports System.Text.RegularExpressions
Imports System.Text
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports Microsoft.WindowsAPICodePack
Imports Microsoft.WindowsAPICodePack.Shell
Imports Microsoft.WindowsAPICodePack.Shell.PropertySystem
Imports LiveCharts
Imports AvalonDock
Imports AvalonDock.Controls
Imports System.Windows.Media.Animation
Imports Microsoft.Web.WebView2.Wpf
Imports System.Xaml
Imports System.Text.Encoding
Imports System.Windows.Ink
Imports System
Imports MaterialDesignColors
Imports System.Web
Imports System.Drawing.Printing


Partial Public Class W1_KojiList
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Appends one calendar marker per milestone date of the project whose id matches, and does not
    ''' clear List3 first, so callers must clear it. Each marker carries the day, an icon name and
    ''' the column name as its tooltip. 入札日 and 開札日 are added for every row, while each of the other
    ''' date columns is added only when it is not an empty string.
    ''' </summary>
    Private Sub Create_List3(Id As String)
        '工事テーブル(Table_Koji)からデータを抽出してlist3を作成する
        Using connection = New SQLiteConnection("Data Source=" & appSettings.DBPath)
            connection.Open()
            Using command = connection.CreateCommand
                Dim strSQL As String = "SELECT * FROM Table_Koji WHERE id = @Id"
                command.CommandText = strSQL
                ' The id is bound as a parameter rather than concatenated, so quotes in it cannot
                ' change the statement.
                command.Parameters.Add(New SQLiteParameter("@Id", Id))
                Using reader = command.ExecuteReader()

                    While reader.Read()
                        '決裁会議
                        If Not reader("決裁会議") = "" Then
                            ' Only the date part is kept, so a stored time of day does not move
                            ' the marker off its day cell.
                            Dim meetingDate As DateTime = reader("決裁会議")
                            Dim OneCal2 As New CalendarList With {.EventDay = meetingDate.Date, .Icons = "MicrosoftTeams", .Tips = "決裁会議"}
                            List3.Add(OneCal2)
                        End If
                        '入札日
                        Dim OneCal3 As New CalendarList With {.EventDay = Date.Parse(reader("入札日")), .Icons = "EmailLockOutline", .Tips = "入札日"}
                        List3.Add(OneCal3)
                        '開札日
                        Dim OneCal4 As New CalendarList With {.EventDay = Date.Parse(reader("開札日")), .Icons = "Gavel", .Tips = "開札日"}
                        List3.Add(OneCal4)
                        '質問2
                        Dim OneCal5 As New CalendarList
                        If Not reader("質問2") = "" Then
                            OneCal5.EventDay = Date.Parse(reader("質問2"))
                            OneCal5.Icons = "HelpCircle"
                            OneCal5.Tips = "質問2"
                            List3.Add(OneCal5)
                        End If
                        '回答2
                        Dim OneCal6 As New CalendarList
                        If Not reader("回答2") = "" Then
                            OneCal6.EventDay = Date.Parse(reader("回答2"))
                            OneCal6.Icons = "AlphaACircle"
                            OneCal6.Tips = "回答2"
                            List3.Add(OneCal6)
                        End If
                        '歩掛資料
                        Dim OneCal7 As New CalendarList
                        If Not reader("歩掛資料") = "" Then
                            OneCal7.EventDay = Date.Parse(reader("歩掛資料"))
                            OneCal7.Icons = "Excavator"
                            OneCal7.Tips = "歩掛資料"
                            List3.Add(OneCal7)
                        End If
                        'キックオフ会議
                        Dim OneCal8 As New CalendarList
                        If Not reader("Kickoff会議") = "" Then
                            OneCal8.EventDay = Date.Parse(reader("Kickoff会議"))
                            OneCal8.Icons = "Soccer"
                            OneCal8.Tips = "Kickoff会議"
                            List3.Add(OneCal8)
                        End If
                        '質問1
                        Dim OneCal11 As New CalendarList
                        If Not reader("質問1") = "" Then
                            OneCal11.EventDay = Date.Parse(reader("質問1"))
                            OneCal11.Icons = "HelpCircleOutline"
                            OneCal11.Tips = "質問1"
                            List3.Add(OneCal11)
                        End If
                        '回答1
                        Dim OneCal12 As New CalendarList
                        If Not reader("回答1") = "" Then
                            OneCal12.EventDay = Date.Parse(reader("回答1"))
                            OneCal12.Icons = "AlphaACircleOutline"
                            OneCal12.Tips = "回答1"
                            List3.Add(OneCal12)
                        End If
                        '提案提出
                        Dim OneCal13 As New CalendarList
                        If Not reader("提案提出") = "" Then
                            OneCal13.EventDay = Date.Parse(reader("提案提出"))
                            OneCal13.Icons = "FileClockOutline"
                            OneCal13.Tips = "提案提出"
                            List3.Add(OneCal13)
                        End If
                    End While
                End Using
                command.Dispose()
            End Using
            connection.Close()
            connection.Dispose()
        End Using
    End Sub

    Private Sub CalendarViewChange(sender As Object, e As MouseButtonEventArgs)
        ' SelectedItem is cast to KojiIndex; when nothing is selected both blocks below are
        ' skipped and the calendar and panes keep their previous content.
        Dim Koji As KojiIndex = Dg_Koji.SelectedItem
        If Not Koji Is Nothing Then
            ' List3 is shared, so it is emptied before Create_List3 appends the new project's
            ' dates; otherwise markers from the previous selection would remain.
            List3.Clear()
            Call Create_List3(Koji.Id)
            ' Moving one month ahead and then back ends on the month of the opening date, while
            ' making sure DisplayDate is assigned a different value at least once even when that
            ' month is already displayed.
            Calendar04.DisplayDate = Date.Parse(CStr(Koji.開札日)).AddMonths(+1)
            Calendar04.DisplayDate = Calendar04.DisplayDate.AddMonths(-1)
        End If

        If Not Koji Is Nothing Then
            ' Comments are stored with "|" as the line separator; for example "a|b" is shown as
            ' two lines.
            Txt_CommentWindow.Text = Koji.コメント.Replace("|", vbCrLf)

            'メインウィンドウでマップブラウザー中の場合の処理
            If appSettings.MainWindowDock = True Then
                If Lst_Map.IsSelected = True Then
                    Txt_KojiNameMap.Text = Koji.工事件名.ToString
                    Lbl_KojiID.Content = Koji.Id.ToString
                    Txt_Maps.Text = Koji.Map.ToString
                    ' 緯度経度 is stored as "lat,long" in decimal degrees. For example,
                    ' "35.681236,139.767125" is shown as "35.681236 N ,139.767125 E". A value
                    ' without a comma has no index 1. A project without coordinates shows none.
                    Txt_IdoKeido.Text = ""
                    If Not Koji.緯度経度 = "" Then
                        Dim latlong() As String = Koji.緯度経度.ToString.Split(","c, StringSplitOptions.None)
                        Dim ido As Double = latlong(0)
                        Dim keido As Double = latlong(1)
                        Txt_IdoKeido.Text = $"{ido:N6} N ,{keido:N6} E"
                        Call MapStart(Koji.緯度経度)
                    End If
                ElseIf Lst_Intra.IsSelected = True Then
                    Call IntraStart(Koji.工事件名)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies to whichever Calendar raised the event, so one handler can serve several calendars;
    ''' each wheel notch moves exactly one month.
    ''' </summary>
    Private Sub Calendar_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim calendar As Calendar = TryCast(sender, Calendar)
        ' マウスホイールの方向に応じてカレンダーの表示月を変更
        If e.Delta > 0 Then
            ' ホイールが上に回転するとき、前月に切り替わる
            calendar.DisplayDate = calendar.DisplayDate.AddMonths(-1)
        Else
            ' ホイールが下に回転するとき、次月に切り替わる
            calendar.DisplayDate = calendar.DisplayDate.AddMonths(+1)
        End If
    End Sub
    Private Sub TodayButton_Click(sender As Object, e As RoutedEventArgs)
        Calendar01.DisplayDate = Date.Today
    End Sub

    Private ReadOnly Property CTreeViewDatas As List(Of CTreeViewData)
        Get
            Return _CTreeViewDatas
        End Get
    End Property
    ''' <summary>
    ''' Shared, so every W1_KojiList instance reads and writes the same marker list.
    ''' </summary>
    Public Shared Property List3 As List(Of CalendarList)
        Get
            Return _list3
        End Get
        Set(value As List(Of CalendarList))
            _list3 = value
        End Set
    End Property

    ''' <summary>
    ''' Recursively expands each node whose container has already been generated; ContainerFromItem
    ''' returns Nothing for items with no generated container, and those items and their children
    ''' are skipped.
    ''' </summary>
    Private Sub ExpandAllItems(item As ItemsControl)
        For Each i As Object In item.Items
            Dim treeItem As TreeViewItem = TryCast(item.ItemContainerGenerator.ContainerFromItem(i), TreeViewItem)

            If treeItem IsNot Nothing Then
                treeItem.IsExpanded = True
                ExpandAllItems(treeItem)
            End If
        Next
    End Sub

    Private Sub ExpandAll(sender As Object, e As RoutedEventArgs)
        ' TreeView のすべての展開可能なアイテムを開く
        ExpandAllItems(Tv_Koji)
    End Sub

    ''' <summary>
    ''' Mirror of ExpandAllItems that sets IsExpanded to False, with the same rule that only
    ''' generated containers are visited.
    ''' </summary>
    Private Sub CollapseAllItems(item As ItemsControl)
        For Each i As Object In item.Items
            Dim treeItem As TreeViewItem = TryCast(item.ItemContainerGenerator.ContainerFromItem(i), TreeViewItem)

            If treeItem IsNot Nothing Then
                treeItem.IsExpanded = False
                CollapseAllItems(treeItem)
            End If
        Next
    End Sub

    Private Sub CollapseAll(sender As Object, e As RoutedEventArgs)
        ' TreeView のすべての展開可能なアイテムを閉じる
        CollapseAllItems(Tv_Koji)
    End Sub

    Private Sub Exp_Comment_Expanded(sender As Object, e As RoutedEventArgs)
        ' Persists the expander state as the text "True" or "False" under the key Exp_Comment with
        ' type "bool".
        QsaveXml("Exp_Comment", CStr(Exp_Comment.IsExpanded), "bool")
    End Sub

    Private Sub GoButton_Click(sender As Object, e As RoutedEventArgs)
        NavigateToAddress()
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        If WebView21.CanGoBack Then
            WebView21.GoBack()
        End If
    End Sub

    Private Sub ForwardButton_Click(sender As Object, e As RoutedEventArgs)
        If WebView21.CanGoForward Then
            WebView21.GoForward()
        End If
    End Sub

    ''' <summary>
    ''' The arguments are not used; it is called after each completed navigation so the buttons
    ''' match the WebView history.
    ''' </summary>
    Private Sub UpdateNavigationButtons(sender As Object, e As Object)
        BackButton.IsEnabled = WebView21.CanGoBack
        ForwardButton.IsEnabled = WebView21.CanGoForward
    End Sub
    Private Sub BrowserHome()
        'ブラウザーボタンクリックの処理　ホームページを開く
        Dim homepage As String = "https://www.google.co.jp/"
        WebView21.Source = New Uri(homepage)
    End Sub

    Private Sub AddressBar_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            NavigateToAddress()
        End If
    End Sub

    Private Sub NavigateToAddress()
        Dim url As String = Txt_Url.Text.Trim()
        Dim targetUri As Uri
        If String.IsNullOrEmpty(url) Then
            'URLが指定されていない場合の処理（例：デフォルトページへの遷移）
            targetUri = New Uri("https://www.google.co.jp")
        Else
            Try
                ' URLの形式を確認する
                If Not (url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
                    url = "https://" & url
                End If

                targetUri = New Uri(url)

                ' エラーメッセージを表示せずに遷移する
                If Not targetUri.Host.Contains("."c) Then
                    ' Throwing here reuses the catch below, so dot-less hosts take the same search
                    ' path as malformed addresses.
                    Throw New UriFormatException()
                End If

            Catch ex As UriFormatException
                ' エラーが発生した場合Google検索を行う
                Dim searchUri As String = "https://www.google.co.jp/search?q=" & Uri.EscapeDataString(Txt_Url.Text.Trim())
                targetUri = New Uri(searchUri)
            End Try
        End If

        ' WebView2 を使ってURLに遷移する
        WebView21.Source = targetUri
    End Sub

    Private Sub WebView_NavigationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs)
        ' Shows the address actually reached, which can differ from what was typed after redirects
        ' or search fallback.
        Txt_Url.Text = WebView21.Source.ToString()
        UpdateNavigationButtons(sender, e)
        LoadFavicon(WebView21.Source)
        CalculateDiskCacheSize()
    End Sub
    ''' <summary>
    ''' Builds the icon request from the page's host name only; any exception raised while building
    ''' the Uri or image falls back to the Earth image packed in the assembly.
    ''' </summary>
    Private Sub LoadFavicon(uri As Uri)
        Try
            ' WebView2では、Source プロパティを使用して現在のURLを取得します
            Dim faviconUrl As String = String.Format("http://www.google.com/s2/favicons?domain={0}", uri.Host)
            Dim bitmapImage As New BitmapImage(New Uri(faviconUrl))
            FaviconImage.Source = bitmapImage
        Catch ex As Exception
            ' エラーが発生してファビコンが取得できない場合、代替の画像を表示します
            FaviconImage.Source = New BitmapImage(New Uri("pack://application:,,,/TalvaVel;component/Images/Earth.png"))
        End Try
    End Sub


    ''' <summary>
    ''' Expects "lat,long" in decimal degrees and inserts both parts as they are into a map address.
    ''' MapProvider 0 and 1 choose between two map sites, and any other value leaves the browser
    ''' unchanged. A value without a comma has no second element and throws.
    ''' </summary>
    Private Sub MapStart(address As String)
        'マップを表示する
        Dim latlong() As String = address.Split(","c, StringSplitOptions.None)
        Select Case appSettings.MapProvider
            Case 0
                Dim Url As String = String.Format("https://earth.google.com/web/@{0},{1},2000a,0d,35y,1h,0t,0r", latlong(0), latlong(1))
                WebView21.Source = New Uri(Url)
            Case 1
                Dim Url As String = String.Format("https://maps.gsi.go.jp/vector/index_m.html#15/{0}/{1}/&ls=photo2%7Cvlabel&disp=11&d=l", latlong(0), latlong(1))
                WebView21.Source = New Uri(Url)
        End Select
    End Sub

    ''' <summary>
    ''' Converts degrees, minutes, seconds and a direction letter, captured as groups 1 to 4 of
    ''' dmsPattern, into signed decimal degrees. For example 35, 40, 52.45, N gives 35 + 40/60 +
    ''' 52.45/3600 = 35.681236; with S or W the result is negated. Input that does not match throws
    ''' FormatException.
    ''' </summary>
    Private Function DmsToDecimal(ByVal dms As String) As Double
        Dim match As Match = Regex.Match(dms, dmsPattern)

        If match.Success Then
            Dim degrees As Double = Double.Parse(match.Groups(1).Value)
            Dim minutes As Double = Double.Parse(match.Groups(2).Value)
            Dim seconds As Double = Double.Parse(match.Groups(3).Value)
            Dim direction As String = match.Groups(4).Value.ToUpper()

            Dim decimalValue As Double = degrees + minutes / 60 + seconds / 3600

            ' 南緯または西経の場合、負の値に変換する
            If direction = "S" OrElse direction = "W" Then
                decimalValue *= -1
            End If

            Return decimalValue
        Else
            Throw New FormatException("入力形式が不正です。正しい形式で入力してください。")
        End If
    End Function
    ''' <summary>
    ''' Uses the same dmsPattern as DmsToDecimal, so a True result means DmsToDecimal will find a
    ''' match for that text.
    ''' </summary>
    Private Function IsValidCoordinateFormat(ByVal coordinate As String) As Boolean
        Return Regex.IsMatch(coordinate, dmsPattern)
    End Function

    ''' <summary>
    ''' Reads "lat,long" from Txt_GetIdoKeido, rounds both to six decimals and stores them in
    ''' Table_Koji as "lat,long" without the N/E suffixes shown on screen. Any failure, such as a
    ''' missing comma, text that is not a number or a database error, only shows the snackbar
    ''' message and leaves the input in place.
    ''' </summary>
    Private Sub Set_IdoKeido()
        Try
            '10進数の緯度経度をコンマ区切り文字列に変換する
            Dim latlong() As String = Txt_GetIdoKeido.Text.Split(","c, StringSplitOptions.None)
            ' String to Double is an implicit conversion that follows the current culture's number
            ' format.
            Dim ido As Double = latlong(0)
            Dim keido As Double = latlong(1)
            Txt_IdoKeido.Text = $"{ido:N6} N ,{keido:N6} E"

            'テーブル更新
            Using sqLiteConnection As New SQLiteConnection("Data Source=" & appSettings.DBPath)
                sqLiteConnection.Open()
                Using sqlCommand As SQLiteCommand = sqLiteConnection.CreateCommand()
                    sqlCommand.CommandText = "UPDATE Table_Koji SET 緯度経度 = @Cid1 WHERE id = @Cid2"
                    sqlCommand.Parameters.Add(New SQLiteParameter("@Cid1", $"{ido:N6},{keido:N6}"))
                    ' The target row is the project last loaded into the map pane, not
                    ' necessarily the grid's current selection.
                    sqlCommand.Parameters.Add(New SQLiteParameter("@Cid2", Lbl_KojiID.Content.ToString))
                    sqlCommand.ExecuteNonQuery()
                End Using
                sqLiteConnection.Close()
            End Using
            ' Reloads the grid so the new coordinates appear; the clipboard and input are cleared
            ' only after the update succeeded.
            DgView()

            '後書き処理
            Clipboard.Clear()
            Txt_GetIdoKeido.Clear()

        Catch ex As Exception
            ' エラーが発生した場合の処理
            mainWindow?.Snackbar1.MessageQueue.Enqueue("緯度経度を登録できませんでした。")
        End Try
    End Sub
    ''' <summary>
    ''' Discards the pending coordinate text and unchecks the toggle.
    ''' </summary>
    Private Sub CancelBtn()
        Txt_GetIdoKeido.Clear()
        Tgb_SetIdoKeido.IsChecked = False
    End Sub


    ''' <summary>
    ''' Removes every character in the Unicode "other number" category, such as circled digits, then
    ''' URL-encodes the project name with code page 932 and appends it as the koji_mei query value.
    ''' For example "工事①" is sent as the encoded form of "工事".
    ''' </summary>
    Private Sub IntraStart(Koji As String)
        Dim filteredStr As String = Regex.Replace(Koji, "\p{No}", "")
        Dim baseUrl As String = "http://203.0.113.17/eigyou/nyusatsu/result.asp?kanri=yes&no=&jimusho_mei=&koji_mei="
        ' Code page encodings are not available by default in .NET Core and later, so the provider
        ' is registered before GetEncoding(932) is called.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim sjisEncoding As Encoding = Encoding.GetEncoding(932)
        Dim encodedFilteredStr As String = HttpUtility.UrlEncode(filteredStr, sjisEncoding)
        Dim completeUrl As String = baseUrl & encodedFilteredStr
        WebView21.Source = New Uri(completeUrl)
    End Sub

    ''' <summary>
    ''' Persists the browser toggle state as "True"; Tgb_Browser_OFF below stores "False" under the
    ''' same key.
    ''' </summary>
    Private Sub Tgb_Browser_ON()
        QsaveXml("Tgb_Browser", CStr(True), "bool")
    End Sub

    Private Sub Tgb_Browser_OFF()
        QsaveXml("Tgb_Browser", CStr(False), "bool")
    End Sub

    ''' <summary>
    ''' Sums the lengths of all files in the directory and every subdirectory; an empty tree gives
    ''' 0, and a path that does not exist makes DirectoryInfo.GetFiles throw.
    ''' </summary>
    Private Function GetDirectorySize(ByVal dirPath As String) As Long
        '指定されたディレクトリのサイズを取得する関数
        Dim dirInfo As New DirectoryInfo(dirPath)
        Dim size As Long = 0

        ' サブディレクトリ及びファイルのサイズを取得
        For Each fileInfo As FileInfo In dirInfo.GetFiles("*", SearchOption.AllDirectories)
            size += fileInfo.Length
        Next

        Return size
    End Function

    ''' <summary>
    ''' Rebuilds the search fragments from the filter controls. The period part starts with WHERE
    ''' and every other non-empty part starts with "and" and ends with a space, so they can be
    ''' concatenated in any order after it; an empty control leaves its fragment empty.
    ''' </summary>
    Private Sub SearchJoken()
        '検索条件文字列を設定する
        If Rbt_Kaisatsu.IsSelected = True Then
            SearchKikan = " WHERE 開札日 BETWEEN " & SqlLiteral(Dtp_StartDay.Text) & " AND " & SqlLiteral(Dtp_EndDay.Text)
        ElseIf Rbt_Nendo.IsSelected = True Then
            SearchKikan = " WHERE 年度 = " & SqlLiteral(Cmb_Nendo.Text)
        ElseIf Rbt_Nashi.IsSelected = True Then
            ' With no period filter this still yields a WHERE clause that every later date passes,
            ' so the following "and" fragments always have a clause to attach to. The date is
            ' turned into text in the current culture's format.
            SearchKikan = " WHERE 開札日 > " & "'" & New Date(1000, 1, 1) & "'"
        End If
        '規模
        If Cmb_Kibo.Text = "" Then
            SearchKibo = ""
        Else
            SearchKibo = "and 規模 = " & SqlLiteral(Cmb_Kibo.Text) & " "
        End If
        '発注者
        If Cmb_Hacchusya.Text = "" Then
            SearchHachusya = ""
        Else
            SearchHachusya = "and 発注者 = " & SqlLiteral(Cmb_Hacchusya.Text) & " "
        End If
        '工事件名
        If Txt_KojiName.Text = "" Then
            SearchKojiName = ""
        Else
            ' The typed name goes through Kanaxs.Kana.ToHankaku and is wrapped in % wildcards, so
            ' it matches anywhere in the stored name.
            SearchKojiName = "and 工事件名 LIKE " & SqlLiteral("%" & Kanaxs.Kana.ToHankaku(Txt_KojiName.Text) & "%") & " "
        End If
        '結果
        If Cmb_Result.Text = "" Then
            ' Each result label is stored as a symbol, for example 落札 as ◎ and 開札前 as an empty
            ' string. Any other text leaves SearchKekka as it was from the previous call.
            SearchKekka = ""
        ElseIf Cmb_Result.Text = "落札" Then
            SearchKekka = "and 結果 = " & "'◎' "
        ElseIf Cmb_Result.Text = "失注" Then
            SearchKekka = "and 結果 = " & "'●' "
        ElseIf Cmb_Result.Text = "辞退等" Then
            SearchKekka = "and 結果 = " & "'-' "
        ElseIf Cmb_Result.Text = "開札前" Then
            SearchKekka = "and 結果 = " & "'' "
        End If
        '提案担当
        If Cmb_Gtanto.Text = "" Then
            SearchGtanto = ""
        Else
            ' Partial matching keeps staff who appear inside a combined entry such as "A・B"
            ' findable by "A" alone.
            SearchGtanto = "and 提案担当 LIKE " & SqlLiteral("%" & Cmb_Gtanto.Text & "%") & " "
        End If
        '積算担当
        If Cmb_Stanto.Text = "" Then
            SearchStanto = ""
        Else
            SearchStanto = "and 積算担当 LIKE " & SqlLiteral("%" & Cmb_Stanto.Text & "%") & " "
        End If
        '予算担当
        If Cmb_Ytanto.Text = "" Then
            SearchYtanto = ""
        Else
            SearchYtanto = "and 予算担当 LIKE " & SqlLiteral("%" & Cmb_Ytanto.Text & "%") & " "
        End If
    End Sub

    ''' <summary>
    ''' Quotes a value as an SQL string literal and doubles embedded quotes, so "O'Neil" becomes
    ''' 'O''Neil'; Nothing becomes ''.
    ''' </summary>
    Private Shared Function SqlLiteral(value As String) As String
        'SQLの文字列リテラルとして引用符で囲む
        Return "'" & If(value, "").Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Does nothing while NullFlag is 1, which the drop-down builders set while they clear and
    ''' refill their item lists.
    ''' </summary>
    Private Sub SearchResult()
        If NullFlag = 0 Then
            Call SearchJoken()
            Call Searching()
        End If
    End Sub

    ''' <summary>
    ''' Lists every distinct year in the table with no period filter and in the order SQLite returns
    ''' them.
    ''' </summary>
    Private Sub Cmb_Nendo_DropDown()
        Cmb_Nendo.Items.Clear()
        Using connection = New SQLiteConnection("Data Source=" & appSettings.DBPath)
            connection.Open()
            Using command = connection.CreateCommand
                Dim strSQL As String = "SELECT DISTINCT 年度 FROM Table_Koji"
                command.CommandText = strSQL
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim Str As String = reader("年度")
                        Cmb_Nendo.Items.Add(Str)
                    End While
                End Using
                connection.Close()
                connection.Dispose()
                command.Dispose()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the client list within the current period only, sorted descending; NullFlag stays 1
    ''' until the list has been refilled.
    ''' </summary>
    Private Sub Cmb_Hacchusya_DropDown()
        NullFlag = 1
        Cmb_Hacchusya.Items.Clear()

        If Rbt_Kaisatsu.IsSelected = True Then
            SearchKikan = " WHERE 開札日 BETWEEN " & SqlLiteral(Dtp_StartDay.Text) & " AND " & SqlLiteral(Dtp_EndDay.Text)
        ElseIf Rbt_Nendo.IsSelected = True Then
            SearchKikan = " WHERE 年度 = " & SqlLiteral(Cmb_Nendo.Text)
        ElseIf Rbt_Nashi.IsSelected = True Then
            SearchKikan = " WHERE 開札日 > " & "'" & New Date(1000, 1, 1) & "'"
        End If

        Using connection = New SQLiteConnection("Data Source=" & appSettings.DBPath)
            connection.Open()
            Using command = connection.CreateCommand
                ' SearchKikan has no trailing space, so "order by" follows its last character
                ' directly.
                Dim strSQL As String = "SELECT DISTINCT 発注者 FROM Table_Koji " & SearchKikan & "order by 発注者 desc"
                command.CommandText = strSQL
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim Str As String = reader("発注者")
                        Cmb_Hacchusya.Items.Add(Str)
                    End While
                End Using
                connection.Close()
                connection.Dispose()
                command.Dispose()
            End Using
        End Using
        NullFlag = 0
    End Sub

    ''' <summary>
    ''' Fills the proposal-staff list from entries containing "・", split at the first one; for
    ''' example "A・B・C" adds "A" and "B・C". Entries without "・" are not added, and Contains keeps
    ''' names that appear in several rows from being listed twice.
    ''' </summary>
    Private Sub Cmb_Gtanto_DropDown()
        '提案担当検索
        NullFlag = 1
        Cmb_Gtanto.Items.Clear()

        If Rbt_Kaisatsu.IsSelected = True Then
            SearchKikan = " WHERE 開札日 BETWEEN " & SqlLiteral(Dtp_StartDay.Text) & " AND " & SqlLiteral(Dtp_EndDay.Text)
        ElseIf Rbt_Nendo.IsSelected = True Then
            SearchKikan = " WHERE 年度 = " & SqlLiteral(Cmb_Nendo.Text)
        ElseIf Rbt_Nashi.IsSelected = True Then
            SearchKikan = " WHERE 開札日 > " & "'" & New Date(1000, 1, 1) & "'"
        End If

        Using connection = New SQLiteConnection("Data Source=" & appSettings.DBPath)
            connection.Open()
            Using command = connection.CreateCommand
                Dim strSQL As String = "SELECT DISTINCT 提案担当 FROM Table_Koji " + SearchKikan + "order by 提案担当 asc"
                command.CommandText = strSQL
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        If 0 <= reader("提案担当").IndexOf("・") Then
                            Dim index As Integer = reader("提案担当").IndexOf("・")
                            Dim part1 As String = reader("提案担当").Substring(0, index)
                            Dim part2 As String = reader("提案担当").Substring(index + 1)
                            If Not Cmb_Gtanto.Items.Contains(part1) Then
                                Cmb_Gtanto.Items.Add(part1)
                            End If
                            If Not Cmb_Gtanto.Items.Contains(part2) Then
                                Cmb_Gtanto.Items.Add(part2)
                            End If
                        End If
                    End While
                End Using
                command.Dispose()
            End Using

            connection.Close()
            connection.Dispose()
        End Using

        NullFlag = 0
    End Sub


End Class
