' Shows project milestones from the SQLite table Table_Koji, together with holidays fetched once
' at load, as a grid of week rows that start on Sunday. Win_Loaded restores the filters and week
' count from the XML settings file and fills koyomiData. CalendarLoad then turns each table row
' into one Appointment for each selected, non-empty date column, and ShowCalendar draws one
' DayBoxControl per day from TopDay onward. Navigation handlers only move TopDay and redraw, while
' client and filter changes run CalendarLoad first. Every settings change goes through QsaveXml,
' which writes the file and reloads appSettings, so later reads see the saved value.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports MaterialDesignThemes.Wpf

Public Class W2_KojiCalendar
    ''' <summary>
    ''' Holds defaults only until LoadXml replaces it in Win_Loaded; CalendarLoad and QsaveXml
    ''' replace it again from the file each time they run.
    ''' </summary>
    Dim appSettings As New Settings()
    ''' <summary>
    ''' Settings file under the application folder; LoadXml and QsaveXml both need it to exist and
    ''' to contain the element names they read or write.
    ''' </summary>
    Dim fileName As String = $"{AppDomain.CurrentDomain.BaseDirectory}\AppSettings\App_settings.config"
    ''' <summary>
    ''' Rebuilt from scratch by CalendarLoad; ShowCalendar only reads it, matching each
    ''' Appointment's StartTime against a day box's date.
    ''' </summary>
    Private _myAppointmentsList As New List(Of Appointment) ' カレンダー表示するリスト
    ''' <summary>
    ''' Holiday names keyed by date, filled once by Koyomi; CalendarLoad copies them into the
    ''' appointment list on every reload.
    ''' </summary>
    Dim koyomiData As New Dictionary(Of Date, String)
    ''' <summary>
    ''' Stays 0 until Win_Loaded finishes, so the filter and week-count handlers ignore the changes
    ''' Win_Loaded makes itself while restoring saved state.
    ''' </summary>
    Dim OpenLoad_flag As Integer = 0
    ''' <summary>
    ''' Set to 1 by Fil_Allon and Fil_Alloff while they flip all ten filters, so each item handler
    ''' saves its value but skips the reload, leaving a single reload at the end.
    ''' </summary>
    Dim Fil_flag As Integer = 0
    ' TopDay プロパティ
    Private theDay As Date = Date.Today
    ''' <summary>
    ''' Names match the Japanese short day names in order from Sunday, so parsing a date's "ddd"
    ''' text under a Japanese culture gives its offset from Sunday, 0 to 6.
    ''' </summary>
    Public Enum DayOfWeek ''' 曜日
        日
        月
        火
        水
        木
        金
        土
    End Enum
    ''' <summary>
    ''' Field initializers run in declaration order, so theDay is set before this parse and w before
    ''' TopDay. The parse throws unless the current culture formats "ddd" as one of the enum names.
    ''' </summary>
    Private w As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), theDay.ToString("ddd"))
    ''' <summary>
    ''' Sunday on or before today; a Wednesday (水 = 3) moves back three days. Every navigation
    ''' handler below keeps TopDay on a Sunday in the same way.
    ''' </summary>
    Private TopDay As Date = theDay.AddDays(w * -1)

    ''' <summary>
    ''' Order matters: settings are loaded before the controls are restored, Cmb_Orderer must hold
    ''' the saved client before CalendarLoad reads it, and koyomiData is filled before CalendarLoad
    ''' copies the holidays into the list.
    ''' </summary>
    Private Sub Win_Loaded(sender As Object, e As RoutedEventArgs)
        LoadXml()
        Cmb_Orderer.Text = appSettings.Orderer
        Fil_Kickoff.IsSelected = appSettings.Fil_Kickoff
        Fil_Q1.IsSelected = appSettings.Fil_Q1
        Fil_A1.IsSelected = appSettings.Fil_A1
        Fil_Teisyutsu.IsSelected = appSettings.Fil_Teisyutsu
        Fil_Kessai.IsSelected = appSettings.Fil_Kessai
        Fil_Nyusatsu.IsSelected = appSettings.Fil_Nyusatsu
        Fil_Kaisatsu.IsSelected = appSettings.Fil_Kaisatsu
        Fil_Q2.IsSelected = appSettings.Fil_Q2
        Fil_A2.IsSelected = appSettings.Fil_A2
        Fil_Bugakari.IsSelected = appSettings.Fil_Bugakari
        Cmb_WeekCount.SelectedIndex = appSettings.WeekCount
        ' PreviewKeyDown tunnels from the window down, so the arrow keys reach the handler before
        ' the focused control acts on them.
        AddHandler Me.PreviewKeyDown, AddressOf CalendarGrid_KeyUp ' グリッドのキーボードイベント
        Try
            Call Koyomi()
        Catch ex As Exception
            ' Offline, or the holiday service failed: the projects are still shown, without holidays.
            TryCast(Application.Current.MainWindow, MainWindow)?.Snackbar1.MessageQueue.Enqueue("祝日を取得できませんでした。")
        End Try
        Call CalendarLoad()
        Call ShowCalendar()
        ' Set last, so only changes the user makes after this point are saved and trigger reloads.
        OpenLoad_flag = 1
    End Sub

    ''' <summary>
    ''' Rebuilds the whole grid from TopDay and _myAppointmentsList without touching the database;
    ''' callers that change the client or the filters run CalendarLoad first.
    ''' </summary>
    Private Sub ShowCalendar()
        ' 各日付の CalendarItem を作成し Grid に追加
        Dim ci As CultureInfo = New CultureInfo("ja-JP", False)
        ' With the Japanese calendar on this culture, "gy" gives the era name and era year for the
        ' label.
        ci.DateTimeFormat.Calendar = New JapaneseCalendar()
        ' Taken from TopDay + 6, the Saturday of the first row. When TopDay came from a month's
        ' first day, that Saturday falls in the same month, and the month handlers step from the
        ' same day.
        MonthYearLabel.Text = String.Format("{0:yyyy}({1})年 {2:MMMM}", TopDay.AddDays(6), TopDay.AddDays(6).ToString("gy", ci), TopDay.AddDays(6))
        CalendarGrid.Children.Clear()
        Dim WC As Integer
        ' WeekCount index 0 to 3 maps to WC 3 to 6. The loops run 0 To WC, so the grid shows WC +
        ' 1 weeks; index 0 gives four rows and 28 days. Any other index leaves WC at 0 and a
        ' single row.
        If appSettings.WeekCount = 0 Then
            WC = 3
        ElseIf appSettings.WeekCount = 1 Then
            WC = 4
        ElseIf appSettings.WeekCount = 2 Then
            WC = 5
        ElseIf appSettings.WeekCount = 3 Then
            WC = 6
        End If
        'Define the Grid RowDefinitions depending upon the NumberOfRows.
        CalendarGrid.RowDefinitions.Clear()
        Dim rowHeight As GridLength = New GridLength(1, GridUnitType.Star)
        ' Row is the day offset of the current row's Sunday from TopDay and is advanced by 7 after
        ' each row.
        Dim Row As Integer = 0
        For i As Integer = 0 To WC
            Dim gridRow As RowDefinition = New RowDefinition()
            gridRow.Height = rowHeight
            CalendarGrid.RowDefinitions.Add(gridRow)
        Next
        '今日   
        Dim primaryBrush = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush)
        ' Throws unless the primary brush resource is a SolidColorBrush. Alpha &H32 tints the date
        ' headers in today's month, and the lighter &H14 tints today's body.
        Dim themeColor As System.Windows.Media.Color = primaryBrush.Color
        Dim lightThemeColor As System.Windows.Media.Color = Color.FromArgb(&H32, themeColor.R, themeColor.G, themeColor.B)
        Dim todayBodyColor As System.Windows.Media.Color = Color.FromArgb(&H14, themeColor.R, themeColor.G, themeColor.B)
        For r As Integer = 0 To WC
            For c As Integer = 0 To 6
                ' For r = 1 and c = 2, Row is 7 and the box shows TopDay + 9, a Tuesday; its Name
                ' and Tag carry that date as yyyyMMdd.
                Dim _Day As New DayBoxControl With {
                    .Name = "Day" & TopDay.AddDays(Row + c).ToString("yyyyMMdd")
                    }
                ' 各日の日付などの情報を書き込む
                _Day.DayNumberLabel.Content = TopDay.AddDays(Row + c).ToString("M/d")
                _Day.Tag = TopDay.AddDays(Row + c).ToString("yyyyMMdd")
                ' Compared with today's month, not the month in the label, so after paging to
                ' another month every header outside today's month is gray.
                If TopDay.AddDays(Row + c).ToString("yyyyMM") <> Date.Today.ToString("yyyyMM") Then
                    _Day.DayLabelRowBorder.Background = Brushes.LightGray
                Else
                    _Day.DayLabelRowBorder.Background = New SolidColorBrush(lightThemeColor)
                End If
                ' Even-numbered months get an off-white body and odd ones keep the control's
                ' default, so the change of month shows inside a row.
                If CInt(TopDay.AddDays(Row + c).ToString("MM")) Mod 2 = 0 Then
                    _Day.DayAppointmentsStack.Background = DirectCast(New BrushConverter().ConvertFrom("#FFF9F9F9"), SolidColorBrush)
                End If
                'Today カラーリング変更
                If TopDay.AddDays(Row + c) = Date.Today Then
                    ' Applied after the header and body choices above, so today's colors override
                    ' them.
                    _Day.DayLabelRowBorder.Background = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush)
                    _Day.DayNumberLabel.Foreground = DirectCast(New BrushConverter().ConvertFrom("#FFFFFFFF"), SolidColorBrush)
                    _Day.DayNumberLabel.Content = TopDay.AddDays(Row + c).ToString("M/d") + "  Today"
                    _Day.DayAppointmentsStack.Background = New SolidColorBrush(todayBodyColor)
                End If
                ' 条件に一致する項目を抽出して、新しいリストにする。
                If Me._myAppointmentsList IsNot Nothing Then
                    ' Exact equality: only appointments whose StartTime is midnight of this day
                    ' are shown, which is why CalendarLoad cuts the 決裁会議 value to its date.
                    ' FindAll keeps list order, so within a day the entries follow the query rows
                    ' and the filter order, and holidays come last.
                    Dim appointmentsForDay As List(Of Appointment) = _myAppointmentsList.FindAll(Function(x) x.StartTime = TopDay.AddDays(Row + c))
                    For Each singleAppointment In appointmentsForDay
                        ' AppointmentControl を作成し、Day の DayAppointmentsStack に追加
                        Dim singleAppControl As New DayBoxAppointmentControl With {
                            .Tag = singleAppointment.AppointmentID,
                            .DataContext = singleAppointment
                    }
                        ' Each box's Tag holds the AppointmentID, which Appointment_Click uses to
                        ' tell holidays from projects.
                        AddHandler singleAppControl.MouseLeftButtonUp, AddressOf Appointment_Click
                        _Day.DayAppointmentsStack.Children.Add(singleAppControl)
                    Next
                End If
                ' Grid 上の配置場所を決めるために Row / Column 番号を指定する
                Grid.SetRow(_Day, r)
                Grid.SetColumn(_Day, c)
                ' その後 Grid に追加する
                CalendarGrid.Children.Add(_Day)
            Next
            Row += 7
        Next
    End Sub

    ''' <summary>
    ''' Reloads the settings so DBPath is current, then rebuilds the list. Which milestones appear
    ''' is read from the filter ListBoxItems, not from appSettings.
    ''' </summary>
    Private Sub CalendarLoad()
        LoadXml()
        ' このコレクションを更新する
        _myAppointmentsList.Clear() ' 今 AppoitmentsList に入っている項目を全て消す
        Dim reader As SQLiteDataReader
        Using con As New SQLiteConnection("Data Source=" & appSettings.DBPath)
            con.Open()
            Using com As SQLiteCommand = con.CreateCommand()
                ' An empty client box means no filter; otherwise the client name is passed as a
                ' parameter rather than placed in the SQL text.
                If Cmb_Orderer.Text <> "" Then
                    com.CommandText = "SELECT * FROM Table_Koji WHERE 発注者 = @Orderer order by 開札日 desc"
                    com.Parameters.AddWithValue("@Orderer", Cmb_Orderer.Text)
                Else
                    com.CommandText = "SELECT * FROM Table_Koji order by 開札日 desc"
                End If
                reader = com.ExecuteReader()
                Using reader
                    While reader.Read()
                        ' Each block below follows one pattern: skip an empty column, parse it
                        ' into StartTime and EndTime, and take the id and 工事件名 from the row. A
                        ' column whose value carries a time of day never matches a day box.
                        If Fil_Kickoff.IsSelected = True Then
                            'カレンダーに表示する項目を、AppoitmentsList に新しく追加する
                            Dim Kickoffapp As New Appointment
                            If Not reader("Kickoff会議") = "" Then
                                Kickoffapp.AppointmentID = reader("id") ' 実際では、ここでIDを入力することはないはず
                                Kickoffapp.StartTime = DateTime.Parse(reader("Kickoff会議"))
                                Kickoffapp.EndTime = DateTime.Parse(reader("Kickoff会議"))
                                Kickoffapp.Subject = reader("工事件名").ToString()
                                Kickoffapp.Icon = "Soccer"
                                Kickoffapp.BackColor = Colors.Ivory
                                Kickoffapp.ForeColor = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush).Color
                                _myAppointmentsList.Add(Kickoffapp)
                            End If
                        End If
                        If Fil_Q1.IsSelected = True Then
                            Dim q1 As New Appointment
                            If Not reader("質問1") = "" Then
                                q1.AppointmentID = reader("id") ' 実際では、ここでIDを入力することはないはず
                                q1.StartTime = DateTime.Parse(reader("質問1"))
                                q1.EndTime = DateTime.Parse(reader("質問1"))
                                q1.Subject = reader("工事件名").ToString()
                                q1.Icon = "HelpCircleOutline"
                                q1.BackColor = Colors.Ivory
                                q1.ForeColor = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush).Color
                                _myAppointmentsList.Add(q1)
                            End If
                        End If
                        If Fil_A1.IsSelected = True Then
                            Dim a1 As New Appointment
                            If Not reader("回答1") = "" Then
                                a1.AppointmentID = reader("id") ' 実際では、ここでIDを入力することはないはず
                                a1.StartTime = DateTime.Parse(reader("回答1"))
                                a1.EndTime = DateTime.Parse(reader("回答1"))
                                a1.Subject = reader("工事件名").ToString()
                                a1.Icon = "AlphaACircleOutline"
                                a1.BackColor = Colors.Ivory
                                a1.ForeColor = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush).Color
                                _myAppointmentsList.Add(a1)
                            End If
                        End If
                        If Fil_Teisyutsu.IsSelected = True Then
                            Dim Teisyutsuapp As New Appointment
                            If Not reader("提案提出") = "" Then
                                Teisyutsuapp.AppointmentID = reader("id") ' 実際では、ここでIDを入力することはないはず
                                Teisyutsuapp.StartTime = DateTime.Parse(reader("提案提出"))
                                Teisyutsuapp.EndTime = DateTime.Parse(reader("提案提出"))
                                Teisyutsuapp.Subject = reader("工事件名").ToString()
                                Teisyutsuapp.Icon = "FileClockOutline"
                                Teisyutsuapp.BackColor = Colors.Ivory
                                Teisyutsuapp.ForeColor = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush).Color
                                _myAppointmentsList.Add(Teisyutsuapp)
                            End If
                        End If
                        ' The meeting column can carry a time: ConvertToDateOnly drops it so the
                        ' entry lands on its day box, and ParseDateTime puts the time text in
                        ' front of the subject instead.
                        If Fil_Kessai.IsSelected = True Then
                            Dim ketsusai As New Appointment
                            If Not reader("決裁会議") = "" Then
                                Dim kessaiDate As Date = ConvertToDateOnly(reader("決裁会議"))
                                ketsusai.AppointmentID = reader("id") ' 実際では、ここでIDを入力することはないはず
                                ketsusai.StartTime = kessaiDate
                                ketsusai.EndTime = kessaiDate
                                ' A value in the form yyyy/MM/dd 9:30:00 puts "9:30 " before the
                                ' name, a 16-character value without seconds puts "(仮) ", and
                                ' other forms leave just a leading space.
                                Dim meetingTime As String = ParseDateTime(reader("決裁会議"))
                                ketsusai.Subject = meetingTime & " " & reader("工事件名")
                                ketsusai.Icon = "MicrosoftTeams"
                                ketsusai.BackColor = Colors.Honeydew
                                ketsusai.ForeColor = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush).Color
                                _myAppointmentsList.Add(ketsusai)
                            End If
                        End If
                        ' Unlike the other columns, 入札日 and 開札日 are parsed with no empty check, so
                        ' while these filters are on, every row must hold a date DateTime.Parse
                        ' accepts or the load throws.
                        If Fil_Nyusatsu.IsSelected = True Then
                            Dim nyusatsu As New Appointment
                            nyusatsu.AppointmentID = reader("id") ' 実際では、ここでIDを入力することはないはず
                            nyusatsu.StartTime = DateTime.Parse(reader("入札日"))
                            nyusatsu.EndTime = DateTime.Parse(reader("入札日"))
                            nyusatsu.Subject = reader("工事件名").ToString()
                            nyusatsu.Icon = "EmailLockOutline"
                            nyusatsu.BackColor = Colors.Honeydew
                            nyusatsu.ForeColor = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush).Color
                            _myAppointmentsList.Add(nyusatsu)
                        End If
                        If Fil_Kaisatsu.IsSelected = True Then
                            Dim kaisatsu As New Appointment
                            kaisatsu.AppointmentID = reader("id") ' 実際では、ここでIDを入力することはないはず
                            kaisatsu.StartTime = DateTime.Parse(reader("開札日"))
                            kaisatsu.EndTime = DateTime.Parse(reader("開札日"))
                            kaisatsu.Subject = reader("工事件名").ToString()
                            kaisatsu.Icon = "Gavel"
                            kaisatsu.BackColor = Colors.Honeydew
                            kaisatsu.ForeColor = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush).Color
                            _myAppointmentsList.Add(kaisatsu)
                        End If
                        If Fil_Q2.IsSelected = True Then
                            Dim q2 As New Appointment
                            If Not reader("質問2") = "" Then
                                q2.AppointmentID = reader("id") ' 実際では、ここでIDを入力することはないはず
                                q2.StartTime = DateTime.Parse(reader("質問2"))
                                q2.EndTime = DateTime.Parse(reader("質問2"))
                                q2.Subject = reader("工事件名").ToString()
                                q2.Icon = "HelpCircle"
                                q2.BackColor = Colors.Honeydew
                                q2.ForeColor = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush).Color
                                _myAppointmentsList.Add(q2)
                            End If
                        End If
                        If Fil_A2.IsSelected = True Then
                            Dim a2 As New Appointment
                            If Not reader("回答2") = "" Then
                                a2.AppointmentID = reader("id") ' 実際では、ここでIDを入力することはないはず
                                a2.StartTime = DateTime.Parse(reader("回答2"))
                                a2.EndTime = DateTime.Parse(reader("回答2"))
                                a2.Subject = reader("工事件名").ToString()
                                a2.Icon = "AlphaACircle"
                                a2.BackColor = Colors.Honeydew
                                a2.ForeColor = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush).Color
                                _myAppointmentsList.Add(a2)
                            End If
                        End If
                        If Fil_Bugakari.IsSelected = True Then
                            Dim bugakari As New Appointment
                            If Not reader("歩掛資料") = "" Then
                                bugakari.AppointmentID = reader("id") ' 実際では、ここでIDを入力することはないはず
                                bugakari.StartTime = DateTime.Parse(reader("歩掛資料"))
                                bugakari.EndTime = DateTime.Parse(reader("歩掛資料"))
                                bugakari.Subject = reader("工事件名").ToString()
                                bugakari.Icon = "Excavator"
                                bugakari.BackColor = Colors.Honeydew
                                bugakari.ForeColor = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush).Color
                                _myAppointmentsList.Add(bugakari)
                            End If
                        End If
                    End While
                End Using
                com.Dispose()
            End Using
            con.Close()
            con.Dispose()
        End Using
        ' Holidays are added after the table rows on every reload, whatever the filters are set
        ' to.
        For Each kvp In koyomiData
            Dim holidays As New Appointment()
            ' The date is turned into text with the current culture. Appointment_Click splits at
            ' the underscore and takes the first four characters as the year, so that format must
            ' start with the year.
            holidays.AppointmentID = "祝日_" & kvp.Key
            holidays.StartTime = kvp.Key
            holidays.EndTime = kvp.Key
            holidays.Subject = kvp.Value
            holidays.Icon = "CircleBoxOutline"
            holidays.BackColor = Colors.SeaShell
            holidays.ForeColor = Colors.Red
            _myAppointmentsList.Add(holidays)
        Next
    End Sub

    ''' <summary>
    ''' A value with seconds is cut to midnight. Any other form goes to DateTime.Parse and is cut to
    ''' midnight too, so "H:mm" without seconds also matches its day box.
    ''' </summary>
    Public Shared Function ConvertToDateOnly(ByVal dateTimeStr As String) As DateTime
        Dim formats() As String = {"yyyy/MM/dd H:mm:ss", "yyyy/MM/dd HH:mm:ss"}
        Dim dt As DateTime
        If DateTime.TryParseExact(dateTimeStr, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
            Return dt.Date ' Date部分のみを返す
        Else
            ' DateTime.Parse uses the current culture and throws on text it cannot read, which
            ' escapes into CalendarLoad.
            Return DateTime.Parse(dateTimeStr).Date
        End If
    End Function

    ''' <summary>
    ''' After the exact match it tells the forms apart by length. With a four-digit year, "H:mm" is
    ''' 15 characters, "HH:mm" 16, "H:mm:ss" 18 and "HH:mm:ss" 19. Only 16 gives "(仮)", 18 and 19
    ''' give the time as H:mm, and 15 or unmatched text gives an empty string.
    ''' </summary>
    Private Function ParseDateTime(ByVal dateTimeStr As String)
        ' 受け取った文字列日時が指定された形式に適合するかどうかを確認します
        Dim formats() As String = {"yyyy/MM/dd H:mm:ss", "yyyy/MM/dd H:mm", "yyyy/MM/dd HH:mm:ss", "yyyy/MM/dd HH:mm"}
        Dim dt As DateTime
        If DateTime.TryParseExact(dateTimeStr, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
            '文字列の長さに基づいて、0:00なら "(仮)" を返し、それ以外なら時刻のみを返します
            Select Case dateTimeStr.Length
                Case 16
                    Return "(仮)"
                Case 18, 19
                    Return dt.ToString("H:mm")
            End Select
        End If
        ' 該当しない場合や失敗した場合は空文字を返します
        Return ""
    End Function

    ''' <summary>
    ''' Lets the JSON keys bind to JSONRow's Date and Name properties whatever their letter case.
    ''' </summary>
    Private ReadOnly jsonOptions As New System.Text.Json.JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True ' 大文字小文字を区別しない
    }

    ''' <summary>
    ''' Called from Win_Loaded, and blocks on .Result until the response arrives; a failed request
    ''' or unparsable body propagates to Win_Loaded, which reports it and goes on.
    ''' </summary>
    Private Sub Koyomi() '暦データをkoyomiDataに入れる
        ' Cleared first, so a second call replaces the data rather than adding to it.
        koyomiData.Clear()
        ' 日本国内の祝日をAPI送信して取得 API URL "http://api.national-holidays.jp/all" 
        Dim url As String = "http://api.national-holidays.jp/all"
        Using client As New System.Net.Http.HttpClient()
            ' Blocks the UI thread until the response and its body have arrived.
            Using response As System.Net.Http.HttpResponseMessage = client.GetAsync(url).Result
                Dim jsonData = response.Content.ReadAsStringAsync().Result
                ' JSON Array  をListOf JSONRow で読み込む
                Dim json As List(Of Board.JSONRow) = System.Text.Json.JsonSerializer.Deserialize(Of List(Of Board.JSONRow))(jsonData, jsonOptions)
                ' JSON Array から 準備しておいた koyomiData に日付と内容を格納
                Dim myDate As Date
                For i As Integer = 0 To json.Count - 1
                    ' Hyphens become slashes before the culture-dependent parse; entries that
                    ' still fail are skipped, and a date that repeats keeps the last name.
                    If Date.TryParse(json(i).Date.Replace("-", "/"), myDate) Then
                        koyomiData(myDate) = json(i).Name
                    End If
                Next
                '創立記念日を手動で追加
                For addYear = -5 To 5
                    ' Eleven years, from five before to five after the current one, get 創立記念日 on
                    ' the fixed month and day, overwriting any fetched holiday on that date.
                    Dim targetYear As Date = Today.AddYears(addYear)
                    Dim targetDate As Date = CDate(targetYear.ToString("yyyy") & "/" & "05/23")
                    koyomiData(targetDate) = "創立記念日"
                Next
            End Using
        End Using
    End Sub


#Region "カレンダー表示"
    '今月へ
    Private Sub ThisMonth_MouseLeftButtonUp(sender As Object, e As RoutedEventArgs)
        ' Goes to the month holding today, with TopDay on the Sunday on or before its first day; a
        ' first that falls on a Thursday (木 = 4) puts TopDay four days earlier.
        Dim wantToday As Date = Date.Today
        ' 目的の日付に最も近い、その月の一日の日付を算出する
        Dim firstOfDate As Date = New Date(wantToday.Year, wantToday.Month, 1) ' 一日の日付
        Dim firstOfDateW As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), firstOfDate.ToString("ddd")) ' 一日の曜日
        TopDay = firstOfDate.AddDays(firstOfDateW * -1)
        Call ShowCalendar()
    End Sub
    '前月へ
    Private Sub MonthGoPrev_MouseLeftButtonUp(sender As Object, e As RoutedEventArgs) '前月へ
        ' TopDay + 6 is the day the month label comes from, so the step is one month from the
        ' month in the label, whichever week was scrolled to.
        Dim wantToday As Date = TopDay.AddDays(6).AddMonths(-1)
        ' 目的の日付に最も近い、その月の一日の日付を算出する
        Dim firstOfDate As Date = New Date(wantToday.Year, wantToday.Month, 1) ' 一日の日付
        Dim firstOfDateW As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), firstOfDate.ToString("ddd")) ' 一日の曜日
        TopDay = firstOfDate.AddDays(firstOfDateW * -1)
        Call ShowCalendar()
    End Sub
    '翌月へ
    Private Sub MonthGoNext_MouseLeftButtonUp(sender As Object, e As RoutedEventArgs) '翌月へ
        Dim wantToday As Date = TopDay.AddDays(6).AddMonths(1)
        ' 目的の日付に最も近い、その月の一日の日付を算出する
        Dim firstOfDate As Date = New Date(wantToday.Year, wantToday.Month, 1) ' 一日の日付
        Dim firstOfDateW As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), firstOfDate.ToString("ddd")) ' 一日の曜日
        TopDay = firstOfDate.AddDays(firstOfDateW * -1)
        Call ShowCalendar()
    End Sub

    ' ''マウスホイールで、先週・次週へ移動する
    Private Sub Calendar_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim StatmentFlag As Boolean = True
        Dim shiftDown As Boolean = Keyboard.IsKeyDown(Key.LeftShift)
        Select Case shiftDown
            Case False
                ' A positive Delta, the wheel turned away from the user, moves back in time.
                If e.Delta > 0 Then
                    'UP
                    TopDay = TopDay.AddDays(-7)
                    Call ShowCalendar()
                Else
                    'Down
                    TopDay = TopDay.AddDays(+7)
                    Call ShowCalendar()
                End If
            ' StatmentFlag is True, so this is the Shift-held branch, which pages by month; only
            ' the left Shift key is checked.
            Case StatmentFlag
                If e.Delta > 0 Then
                    'UP
                    Dim wantToday As Date = TopDay.AddDays(6).AddMonths(-1)
                    ' 目的の日付に最も近い、その月の一日の日付を算出する
                    Dim firstOfDate As Date = New Date(wantToday.Year, wantToday.Month, 1) ' 一日の日付
                    Dim firstOfDateW As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), firstOfDate.ToString("ddd")) ' 一日の曜日
                    TopDay = firstOfDate.AddDays(firstOfDateW * -1)
                    Call ShowCalendar()
                Else
                    'Down
                    Dim wantToday As Date = TopDay.AddDays(6).AddMonths(+1)
                    ' 目的の日付に最も近い、その月の一日の日付を算出する
                    Dim firstOfDate As Date = New Date(wantToday.Year, wantToday.Month, 1) ' 一日の日付
                    Dim firstOfDateW As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), firstOfDate.ToString("ddd")) ' 一日の曜日
                    TopDay = firstOfDate.AddDays(firstOfDateW * -1)
                    Call ShowCalendar()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The listed keys redraw the grid and are marked handled; other keys, and keys typed into a
    ''' text box, go on to the focused control.
    ''' </summary>
    Private Sub CalendarGrid_KeyUp(sender As Object, e As KeyEventArgs)  ' カレンダー上で、キーボード上下（先週、今週）左右（月前月、月翌月）
        ' Keys typed into a text box, such as the client combo box, stay with it.
        If TypeOf e.OriginalSource Is TextBox Then Exit Sub
        ' Up and Down keep TopDay on a Sunday by moving whole weeks. Home goes to the week holding
        ' today, unlike ThisMonth_MouseLeftButtonUp, which goes to the start of today's month.
        Select Case e.Key
            Case Key.Up
                TopDay = TopDay.AddDays(-7) '  上ボタンは前週へ一週間分移動
            Case Key.Down
                TopDay = TopDay.AddDays(7) ' 下ボタンは翌週へ一週間分移動
            Case Key.Left ' 左ボタンは前月へ
                Dim wantToday As Date = TopDay.AddDays(6).AddMonths(-1)
                ' 目的の日付に最も近い、その月の一日の日付を算出する
                Dim firstOfDate As Date = New Date(wantToday.Year, wantToday.Month, 1) ' 一日のDate
                Dim firstOfDateW As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), firstOfDate.ToString("ddd")) ' 一日の曜日
                TopDay = firstOfDate.AddDays(firstOfDateW * -1)
            Case Key.Right '右ボタンは翌月へ
                Dim wantToday As Date = TopDay.AddDays(6).AddMonths(1)
                ' 目的の日付に最も近い、その月の一日の日付を算出する
                Dim firstOfDate As Date = New Date(wantToday.Year, wantToday.Month, 1) ' 一日のDatetime
                Dim firstOfDateW As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), firstOfDate.ToString("ddd")) ' 一日の曜日
                TopDay = firstOfDate.AddDays(firstOfDateW * -1)
            Case Key.Home
                Dim firstOfDate As Date = Date.Today
                Dim firstOfDateW As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), firstOfDate.ToString("ddd")) ' 今日の曜日
                TopDay = firstOfDate.AddDays(firstOfDateW * -1)
            Case Else
                ' Other keys are left to the control that has focus.
                Exit Sub
        End Select
        Call ShowCalendar()
        ' Focus returns to the grid after the redraw, and Handled stops the key from also moving
        ' focus or selection in the control that had it.
        CalendarGrid.Focus()
        e.Handled = True
    End Sub

#End Region
#Region "カレンダー日付で選択"
    ''' <summary>
    ''' Opens the popup beside the clicked button in Year mode, showing the year of the month that
    ''' is currently labelled.
    ''' </summary>
    Private Sub Btn_CalendarClick(sender As Object, e As RoutedEventArgs)
        CalendarSelect.PlacementTarget = TryCast(sender, UIElement)
        CalendarSelect.IsOpen = True
        CalendarVal.DisplayMode = CalendarMode.Year
        CalendarVal.DisplayDate = TopDay.AddDays(6)
    End Sub
    ''' <summary>
    ''' Moves to the month of the date chosen in the popup, which CalendarVal_DisplayModeChanged
    ''' sets to the first of the picked month.
    ''' </summary>
    Private Sub CalendarGo()
        'カレンダーの日付を選択
        Dim wantToday As Date = CalendarVal.SelectedDate
        ' 目的の日付に最も近い、その月の一日の日付を算出する
        Dim firstOfDate As Date = New Date(wantToday.Year, wantToday.Month, 1) ' 一日のDatetime
        Dim firstOfDateW As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), firstOfDate.ToString("ddd")) ' 一日の曜日
        TopDay = firstOfDate.AddDays(firstOfDateW * -1)
        Call ShowCalendar()
    End Sub

    Private Sub CalendaerThisMonth()
        ' Resets only the popup's displayed year, leaving TopDay and the grid unchanged.
        CalendarVal.DisplayDate = Date.Today
    End Sub

    ''' <summary>
    ''' Steps the popup by whole years, in the same direction as the main grid's wheel: a turn away
    ''' from the user goes back.
    ''' </summary>
    Private Sub CalendaerMouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' マウスホイールでカレンダーの表示年を移動させる
        If e.Delta > 0 Then '# 前年の表示へ
            CalendarVal.DisplayDate = CalendarVal.DisplayDate.AddYears(-1)
        Else '# 翌年の表示へ
            CalendarVal.DisplayDate = CalendarVal.DisplayDate.AddYears(1)
        End If
    End Sub

    Private Sub CalendarVal_DisplayModeChanged(sender As Object, e As CalendarModeChangedEventArgs) Handles CalendarVal.DisplayModeChanged
        ' Picking a month in Year mode switches the calendar to Month mode; catching that switch
        ' turns the click into a month choice, so the popup never shows single days.
        If e.NewMode = CalendarMode.Month Then
            ' カレンダーの表示形式が Month に戻るとき、Year 表示に戻す
            CalendarVal.DisplayMode = CalendarMode.Year
            Dim year As String = CalendarVal.DisplayDate.ToString("yyyy")
            Dim month As String = CalendarVal.DisplayDate.ToString("MM")
            CalendarVal.SelectedDate = New DateTime(year, month, 1)
            ' Popupのマウスキャプチャを解除する
            Mouse.Capture(Nothing)
            ' Popupを閉じる
            CalendarSelect.IsOpen = False
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Refills the list each time it opens with every distinct non-empty client in the table, so
    ''' clients added since the last opening appear.
    ''' </summary>
    Private Sub Cmb_Orderer_DropDown(sender As Object, e As EventArgs)
        Cmb_Orderer.Items.Clear()
        Dim reader As SQLiteDataReader
        Using con As New SQLiteConnection("Data Source=" & appSettings.DBPath)
            con.Open()
            Using com As SQLiteCommand = con.CreateCommand()
                Dim orderer As String
                com.CommandText = "SELECT DISTINCT 発注者 FROM Table_Koji"
                reader = com.ExecuteReader()
                Using reader
                    While reader.Read()
                        orderer = reader("発注者")
                        If orderer <> "" Then Cmb_Orderer.Items.Add(orderer)
                    End While
                End Using
                com.Dispose()
            End Using
            con.Close()
            con.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' The list must be rebuilt before the grid is drawn from it, because ShowCalendar only reads
    ''' _myAppointmentsList.
    ''' </summary>
    Private Sub FilterCange()
        Call CalendarLoad()
        Call ShowCalendar()
    End Sub

#Region "表示フィルター"
    ''' <summary>
    ''' Saves under the item's Name, so each filter ListBoxItem must be named like its element in
    ''' the settings file, as Fil_Kickoff and the others are.
    ''' </summary>
    Private Sub ItemFilChecked(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 Then
            QsaveXml(DirectCast(sender, ListBoxItem).Name, True, "bool")
            If Fil_flag = 0 Then
                Call CalendarLoad()
                Call ShowCalendar()
            End If
        End If
    End Sub

    Private Sub ItemFilUnchecked(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 Then
            QsaveXml(DirectCast(sender, ListBoxItem).Name, False, "bool")
            If Fil_flag = 0 Then
                Call CalendarLoad()
                Call ShowCalendar()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fil_flag makes ItemFilChecked and ItemFilUnchecked skip their reload during the ten changes,
    ''' and one reload follows here once it is cleared.
    ''' </summary>
    Private Sub Fil_Allon()
        Fil_flag = 1
        Fil_Kickoff.IsSelected = True
        Fil_Q1.IsSelected = True
        Fil_A1.IsSelected = True
        Fil_Teisyutsu.IsSelected = True
        Fil_Kessai.IsSelected = True
        Fil_Nyusatsu.IsSelected = True
        Fil_Kaisatsu.IsSelected = True
        Fil_Q2.IsSelected = True
        Fil_A2.IsSelected = True
        Fil_Bugakari.IsSelected = True
        Fil_flag = 0
        Call CalendarLoad()
        Call ShowCalendar()
    End Sub

    ''' <summary>
    ''' Same scheme as Fil_Allon; with every filter off, CalendarLoad still adds the holidays.
    ''' </summary>
    Private Sub Fil_Alloff()
        Fil_flag = 1
        Fil_Kickoff.IsSelected = False
        Fil_Q1.IsSelected = False
        Fil_A1.IsSelected = False
        Fil_Teisyutsu.IsSelected = False
        Fil_Kessai.IsSelected = False
        Fil_Nyusatsu.IsSelected = False
        Fil_Kaisatsu.IsSelected = False
        Fil_Q2.IsSelected = False
        Fil_A2.IsSelected = False
        Fil_Bugakari.IsSelected = False
        Fil_flag = 0
        Call CalendarLoad()
        Call ShowCalendar()
    End Sub
#End Region

    ''' <summary>
    ''' Saves before redrawing because QsaveXml reloads appSettings and ShowCalendar reads WeekCount
    ''' from it. No CalendarLoad is needed, since the list does not depend on the week count.
    ''' </summary>
    Private Sub WeekCountChange(sender As Object, e As RoutedEventArgs) '週数変更
        If OpenLoad_flag = 1 Then
            QsaveXml("WeekCount", Cmb_WeekCount.SelectedIndex, "int")
            Call ShowCalendar()
        End If
    End Sub

#Region "App_Setting.xml処理"
    ''' <summary>
    ''' Replaces appSettings with a new object read from the file; a missing or unreadable file
    ''' throws to the caller.
    ''' </summary>
    Private Sub LoadXml()
        Dim ser As XmlSerializer = New XmlSerializer(GetType(Settings))
        Using sr As StreamReader = New StreamReader(fileName, New UTF8Encoding(False))
            appSettings = CType(ser.Deserialize(sr), Settings)
            sr.Close()
        End Using
    End Sub


    ''' <summary>
    ''' Edits one child of the root, found by its name in Keys, writing val as text, Integer or
    ''' Boolean according to kata. The value arrives as a string and is parsed back, so True becomes
    ''' "True" and then Boolean True. A missing element makes SetValue throw, and an unknown kata
    ''' saves the file unchanged.
    ''' </summary>
    Private Sub QsaveXml(Keys As String, val As String, kata As String)
        Dim xDoc As XDocument = XDocument.Load(fileName)
        Dim element As XElement = xDoc.Root.Element(Keys)
        If kata = "str" Then
            element.SetValue(val)
        ElseIf kata = "int" Then
            Dim val1 As Integer = Integer.Parse(val)
            element.SetValue(val1)
        ElseIf kata = "bool" Then
            Dim val1 As Boolean = Boolean.Parse(val)
            element.SetValue(val1)
        End If

        xDoc.Save(fileName)
        ' Rereads the saved file so appSettings matches what was just written.
        Call LoadXml()
    End Sub
#End Region

#Region "工種表示"
    ''' <summary>
    ''' Tags without 祝日 are project ids. The id is saved as KojiID in the settings file before the
    ''' KojiInfo dialog opens on the host named W2.
    ''' </summary>
    Private Async Sub Appointment_Click(sender As Object, e As RoutedEventArgs)
        Dim dContent As DayBoxAppointmentControl = TryCast(sender, DayBoxAppointmentControl)
        ' 工事系イベントをクリックした時
        If dContent.Tag.Contains("祝日") = False Then
            Me.QsaveXml("KojiID", dContent.Tag, "str")
            Await DialogHost.Show(New KojiInfo(), "W2")
        ElseIf dContent.Tag.Contains("祝日") = True Then ''  祝日イベントをクリックした時
            Dim Koyomi As New List(Of KeyValuePair(Of Date, String))
            ' キーから年を抽出する
            Dim myKey As String = dContent.Tag.Substring(dContent.Tag.IndexOf("_") + 1)
            ' The text after the underscore is the holiday's date as CalendarLoad wrote it; its
            ' first four characters are taken as the year, and every fetched holiday of that year
            ' is listed.
            Dim CalYear As String = myKey.Substring(0, 4)

            For Each kvp As KeyValuePair(Of DateTime, String) In Me.koyomiData
                Dim holidate As Date = kvp.Key
                If holidate.Year = CalYear Then
                    Koyomi.Add(kvp)
                End If
            Next
            ' キーでソートする
            Dim sortedKoyomi As List(Of KeyValuePair(Of Date, String)) = Koyomi.OrderBy(Function(kvp) kvp.Key).ToList()
            Dim sb As StringBuilder = New StringBuilder()
            Dim num As Integer = 1 ' 項目番号のカウンター
            ' ソートした結果をStringBuilderに追加する
            For Each kvp As KeyValuePair(Of DateTime, String) In sortedKoyomi
                Dim kvpKey As Date = kvp.Key
                Dim kvpValue As String = kvp.Value

                sb.AppendLine(num.ToString("00") & ".　" & kvpKey.ToString("yyyy/MM/dd (ddd)") & "　－　" & kvpValue)
                num += 1 ' 番号インクリメント
            Next
            ' StringBuilderから文字列を取得する
            Dim mydayliststr As String = sb.ToString()
            Dim holidayDate As Date = Date.Parse(dContent.Tag.Substring(dContent.Tag.IndexOf("_") + 1))
            Await DialogHost.Show(New HolidayInfo(mydayliststr, holidayDate), "W2")
        End If
    End Sub
#End Region

End Class
