' Helpers for one part of the W1_KojiList control: laying out the AvalonDock panes, launching the
' program at appSettings.ChEMIS, turning SQLite reader rows into KojiIndex objects, and showing
' search totals with the grid, two charts and zoom. CreateKojiIndex passes each date column
' through ParseDate and takes an icon name from its caller; GetImageUrl maps a result mark to such
' a name. UpdateUI binds List1 to Dg_Koji, and only when SearchFlag is 1 writes the totals and
' calls UpdateCharts with the same counts. Zoom state lives in zoomTransform, shared by the
' Ctrl+wheel handler and the zoom buttons. Right-click selection relies on ClickCellIndex
' returning a "row,column" string and records in Rclick_flag whether a cell was hit.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports AutoUpdaterDotNET
Imports AvalonDock
Imports AvalonDock.Layout
Imports AvalonDock.Themes
Imports LiveCharts
Imports LiveCharts.Defaults
Imports LiveCharts.Wpf
Imports MaterialDesignThemes.Wpf
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports TalvaVel.DockLibrary
Imports TalvaVel.Modules
Imports System.Data.SQLite

Partial Public Class W1_KojiList
    Inherits UserControl

    ' アプリ共通設定


#Region "uicontrol"


    ' ドッキング

    Private Sub DockHybridV()
        ' The root panel is horizontal: first a star-sized inner panel with the two document
        ' panes, then a 300-pixel anchorable pane holding Anchorable1 to 3 in that order.
        Dim layoutRoot1 As New LayoutRoot()
        Dim layoutPanel1 As New LayoutPanel() With {.Orientation = Orientation.Horizontal}
        Dim layouPanel2 As New LayoutPanel() With {.Orientation = Orientation.Horizontal, .DockWidth = New GridLength(1, GridUnitType.Star)}

        ' Each document gets its own pane, so Document1 and Document2 sit side by side instead of
        ' as tabs of one pane.
        Dim layoutDocumentPane1 As New LayoutDocumentPane()
        layoutDocumentPane1.Children.Add(Document1)
        layouPanel2.Children.Add(layoutDocumentPane1)
        Dim layoutDocumentPane2 As New LayoutDocumentPane()
        layoutDocumentPane2.Children.Add(Document2)
        layouPanel2.Children.Add(layoutDocumentPane2)
        layoutPanel1.Children.Add(layouPanel2)


        Dim layoutAnchorablePane1 As New LayoutAnchorablePane() With {.DockWidth = New GridLength(300)}
        layoutAnchorablePane1.Children.Add(Anchorable1)
        layoutAnchorablePane1.Children.Add(Anchorable2)
        layoutAnchorablePane1.Children.Add(Anchorable3)
        layoutPanel1.Children.Add(layoutAnchorablePane1)

        layoutRoot1.RootPanel = layoutPanel1
        ' Assigning a new LayoutRoot replaces whatever layout the docking manager held before.
        Me.uxDockingManager.Layout = layoutRoot1

        ' 読み込みが終わった後にtoggleを実行する
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ApplicationIdle, Sub()
                                                                                              ' ToggleAutoHide flips the current state rather than
                                                                                              ' setting it, so the anchorables end up auto-hidden
                                                                                              ' because they were just added docked.
                                                                                              Anchorable1.ToggleAutoHide()
                                                                                              Anchorable2.ToggleAutoHide()
                                                                                              Anchorable3.ToggleAutoHide()
                                                                                          End Sub)
        ' This runs immediately, before the queued toggles, because BeginInvoke only schedules the
        ' lambda for when the dispatcher is idle.
        QsaveXml("MainWindowDock", True, "bool")
    End Sub

    ' ChEM起動
    ' 設計業務部⇒ChEM-DBとかいうパスでイントラから辿れます
    ' chemPasprot.exeを起動して載ってるパスワードでログイン
    ' まあログイン処理は適当に選んでください
    Private Sub ChEMIS_Click()
        Dim ChEM_Path As String = appSettings.ChEMIS
        ' Any exception in the Try, from the clipboard or from Process.Start with an empty or
        ' missing path, ends at the same snackbar message; with mainWindow Nothing no message is
        ' shown.
        Try
            ' パスワードがセットされていればクリップボードにコピーしてchEMIS起動
            If appSettings.ChEMISPassword <> "" Then
                ' The stored value goes through W4_Settigs.UnprotectPassword before copying; the
                ' half-second Sleep blocks the UI thread before the user name step.
                Clipboard.SetText(W4_Settigs.UnprotectPassword(appSettings.ChEMISPassword))
                System.Threading.Thread.Sleep(500)
            End If

            ' Each SetText replaces the clipboard text, so with both values set the user name is
            ' what remains when the program starts.
            If appSettings.ChEMISUser <> "" Then
                Clipboard.SetText(appSettings.ChEMISUser)
            End If

            ' UseShellExecute = True opens the path through the shell, as a double-click would.
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(ChEM_Path) With {.UseShellExecute = True})
        Catch ex As Exception
            mainWindow?.Snackbar1.MessageQueue.Enqueue("ChEM_InformationSystem.exe の場所が設定されていません")
        End Try

    End Sub

#End Region

#Region "DB"

    ' アイコンの設定
    Private Function GetImageUrl(result As String) As String
        ' Any mark other than the three listed falls back to CircleOutline.
        Select Case result
            Case "●"
                Return "CloseCircle"
            Case "◎"
                Return "MedalOutline"
            Case "-"
                Return "MinusCircle"
            Case Else
                Return "CircleOutline"
        End Select
    End Function

    ' 入札金額の文字列を整数に変換するメソッド
    Private Function ParseBidAmount(bidAmount As String) As Long
        Dim bidValue As Long
        ' Thousands separators are stripped first, so "1,234,500" gives 1234500; text such as
        ' "12.5", blank text or a value outside the Long range gives 0. A Nothing argument throws
        ' at Replace.
        If Long.TryParse(bidAmount.Replace(",", ""), bidValue) Then
            Return bidValue
        Else
            Return 0
        End If
    End Function

    ' KojiIndex オブジェクトの作成
    Private Function CreateKojiIndex(reader As SQLiteDataReader, imageUrl As String) As KojiIndex
        ' Empty, null or bad date text reads as Nothing (ParseDate).
        Dim kickoff As Date? = ParseDate(reader("Kickoff会議"))
        Dim 質問1 As Date? = ParseDate(reader("質問1"))
        Dim 回答1 As Date? = ParseDate(reader("回答1"))
        Dim 提案 As Date? = ParseDate(reader("提案提出"))
        Dim 決裁 As Date? = ParseDate(reader("決裁会議"))
        Dim 質問2 As Date? = ParseDate(reader("質問2"))
        Dim 回答2 As Date? = ParseDate(reader("回答2"))
        Dim 歩掛 As Date? = ParseDate(reader("歩掛資料"))

        ' Non-date columns are assigned straight from the reader's Object values and rely on
        ' implicit conversion to the KojiIndex property types; a column name absent from the
        ' result set makes the reader indexer throw.
        Return New KojiIndex With {
            .FileIcon = imageUrl,
            .発注者 = reader("発注者"),
            .工事件名 = reader("工事件名"),
            .規模 = reader("規模"),
            .年度 = reader("年度"),
            .Kickoff会議 = kickoff,
            .ＶＥ = reader("ＶＥ"),
            .施計 = reader("施計"),
            .簡易 = reader("簡易"),
            .質問1 = 質問1,
            .回答1 = 回答1,
            .提案提出 = 提案,
            .提案担当 = reader("提案担当"),
            .フォルダパス0 = reader("フォルダパス0"),
            .フォルダパス1 = reader("フォルダパス1"),
            .決裁会議 = 決裁,
            .入札日 = reader("入札日"),
            .開札日 = reader("開札日"),
            .質問2 = 質問2,
            .回答2 = 回答2,
            .歩掛資料 = 歩掛,
            .積算担当 = reader("積算担当"),
            .フォルダパス2 = reader("フォルダパス2"),
            .予算担当 = reader("予算担当"),
            .コメント = reader("コメント"),
            .Map = reader("Map"),
            .緯度経度 = reader("緯度経度"),
            .結果 = reader("結果"),
            .入札金額 = reader("入札金額"),
            .Id = reader("id")
        }
    End Function

    ' 共通の日付パースメソッド
    Private Function ParseDate(dateString As Object) As Date?
        Dim result As Date
        ' A DBNull value turns into an empty string and so yields Nothing, while a Nothing
        ' argument would throw at ToString. Parsing follows the current culture's date formats.
        If Date.TryParse(dateString.ToString(), result) Then
            Return result
        Else
            Return Nothing
        End If
    End Function


#End Region

#Region "tab1"


    ' count:結果数
    Private Sub UpdateUI(count As Integer, HR As Integer, Sansin As Integer, FB As Integer, Misyoka As Integer, bounty As Long, Lossbounty As Long)

        ' The grid is rebound on every call, but the counters are only rewritten when SearchFlag
        ' is 1, so other calls leave the previous totals on screen.
        Dg_Koji.DataContext = List1

        If SearchFlag = 1 Then

            Txt_Hit.Text = count.ToString
            ' Misyoka is excluded from the hit count, e.g. count 12 with Misyoka 1 shows 11.
            Txt_Daseki.Text = (count - Misyoka).ToString
            Txt_HR.Text = HR.ToString
            Txt_Sansin.Text = Sansin.ToString
            Txt_FB.Text = FB.ToString
            ' HR is divided by count minus FB and Misyoka as a Double: HR 3, count 12, FB 1,
            ' Misyoka 1 gives 3/10, shown as ".300" because "#" drops the leading zero. A zero
            ' denominator yields infinity or NaN, and that is what gets formatted.
            Txt_Daritsu.Text = Math.Round(HR / (count - FB - Misyoka), 3, MidpointRounding.AwayFromZero).ToString("#.000")
            Txt_Misyoka.Text = Misyoka.ToString
            Txt_bounty.Text = String.Format("{0:#,##0}", bounty)        ' {0:0,000} でも可能だが、0を0で表示するので注意
            ' The total adds Lossbounty to bounty, e.g. 1200 and 800 show " / 2,000 (千円)".
            Txt_totalbounty.Text = String.Format(" / {0:#,##0} (千円)", bounty + Lossbounty)

            UpdateCharts(HR, Sansin, FB, bounty, Lossbounty)

        End If

        Txt_DBReadTime.Text = "：" & Now.ToString("yyyy/MM/dd HH:mm")
        ' A DBPath starting with four backslashes loses its first two, leaving a standard UNC
        ' prefix. DBPath must be at least four characters long or Substring throws.
        Txt_DBLastTime.Text = "：" & File.GetLastWriteTime(If(appSettings.DBPath.Substring(0, 4) = "\\\\", appSettings.DBPath.Substring(2), appSettings.DBPath)).ToString("yyyy/MM/dd HH:mm")

    End Sub

    ' チャートの更新メソッド
    Private Sub UpdateCharts(HR As Integer, Sansin As Integer, FB As Integer, bounty As Long, Lossbounty As Long)

#Region "doughnut"

        DaritsuChart.Series.Clear()
        ' MaterialDesignプライマリブラシを取得
        Dim primaryBrush As Brush = TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush)


        ' ブラシの色を取得します

        Dim materialBrush = TryCast(primaryBrush, SolidColorBrush)
        ' If the MaterialDesign.Brush.Primary resource is missing or not a SolidColorBrush,
        ' TryCast gives Nothing and this line throws NullReferenceException.
        Dim BaseColor = materialBrush.Color


        ' 透過色を作成します（例：アルファチャンネルの値を調整）
        Dim alpha1 As Byte = 80  ' 透過度（0-255）
        Dim alpha2 As Byte = 60  ' 透過度（0-255）
        Dim alpha3 As Byte = 10  ' 透過度（0-255）
        ' The tints keep the primary RGB and change only alpha (80, 60 and 10 of 255), fading from
        ' the solid primary to nearly transparent.
        Dim newColor1 As Color = Color.FromArgb(alpha1, BaseColor.R, BaseColor.G, BaseColor.B)
        Dim newColor2 As Color = Color.FromArgb(alpha2, BaseColor.R, BaseColor.G, BaseColor.B)
        Dim newColor3 As Color = Color.FromArgb(alpha3, BaseColor.R, BaseColor.G, BaseColor.B)


        ' 色のSolidColorBrushを作成します

        Dim Fill1 As Brush = primaryBrush                                               ' 1位
        Dim Fore1 As SolidColorBrush = DirectCast(New BrushConverter().ConvertFrom("#FFFFFFFF"), SolidColorBrush)  ' 設定場所

        Dim Fill2 As SolidColorBrush = New SolidColorBrush(newColor1)       ' 2位
        Dim Fore2 As Brush = primaryBrush           ' フォント

        Dim Fill3 As SolidColorBrush = New SolidColorBrush(newColor3)       ' ビリ
        Dim Fore3 As Brush = primaryBrush           ' フォント

        Dim Stroke1 As SolidColorBrush = New SolidColorBrush(newColor2)     ' 枠線


        ' Slice order fixes the colours: HR gets the solid primary with white text, K the alpha-80
        ' tint, Walk the alpha-10 tint, all with the alpha-60 stroke. Fill1, Fore2 and Fore3 are
        ' typed Brush and are narrowed to SolidColorBrush here, which works because they hold
        ' SolidColorBrush instances.
        Dim ChartColorSet As New SeriesCollection From {
            CreatePieSeries("HR", HR, Stroke1, Fill1, Fore1),
            CreatePieSeries("K", Sansin, Stroke1, Fill2, Fore2),
            CreatePieSeries("Walk", FB, Stroke1, Fill3, Fore3)
        }
        DaritsuChart.Series = ChartColorSet


#End Region

#Region "CartesianChart"

        ' The bar chart is only shown when the combined amount is positive; otherwise it is
        ' hidden, still taking layout space, and its old series stay in place.
        If (bounty + Lossbounty) > 0 Then

            ' The X axis is cleared and rebuilt on each call so axes do not pile up; it spans 0 to
            ' the total, and labels divide by 100000, turning 千円 amounts into 億, e.g. 230000
            ' labels as "2億".
            Me.BountyChart.Visibility = Visibility.Visible


            ' 既存のデータをクリアします
            BountyChart.AxisX.Clear()

            ' 最大値と最小値を自動で設定する場合
            BountyChart.AxisX.Add(New Axis() With {
                .MinValue = 0,
                .MaxValue = bounty + Lossbounty,
                .LabelFormatter = Function(val) (val / 100000).ToString("0") & "億"       '　価格帯のラベル
            })

            ' Get and Lost stack in one row, so each label's share is of the total, e.g. 300 and
            ' 700 show 30% and 70%; the brushes match the HR and K slices.
            Dim seriesHR = CreateStackedRowSeries("Get", bounty, Stroke1, Fill1, Fore1)
            Dim seriesK = CreateStackedRowSeries("Lost", Lossbounty, Stroke1, Fill2, Fore2)

            BountyChart.Series.Clear()
            BountyChart.Series.Add(seriesHR)
            BountyChart.Series.Add(seriesK)

        Else
            Me.BountyChart.Visibility = Visibility.Hidden
        End If


#End Region

    End Sub

    ' PieSeriesの作成メソッド
    Private Function CreatePieSeries(title As String, value As Integer, strk As SolidColorBrush, back As SolidColorBrush, fore As SolidColorBrush) As PieSeries

        ' A one-value slice whose label shows the count, a line break and its share of all slices,
        ' e.g. HR 6 of 20 gives " 6" over "30%".
        Return New PieSeries With {
            .Title = title,
            .Values = New ChartValues(Of Double) From {value},
            .DataLabels = True,
            .StrokeThickness = 1,
            .Stroke = strk,
            .LabelPoint = Function(chartPoint) String.Format(" {0}" & Environment.NewLine & "{1:P0}", chartPoint.Y, chartPoint.Participation),
            .FontSize = 12,
            .FontWeight = FontWeights.Normal,
            .Fill = back, ' 背景色
            .Foreground = fore
        }

    End Function

    ' StackedRowSeriesの作成メソッド
    Private Function CreateStackedRowSeries(title As String, value As Long, strk As SolidColorBrush, back As SolidColorBrush, fore As SolidColorBrush) As StackedRowSeries

        ' The label shows only the share of the stacked total, not the amount; the Long value is
        ' stored as Double.
        Return New StackedRowSeries With {
            .Title = title,
            .Values = New ChartValues(Of Double) From {value},
            .DataLabels = True,
            .StrokeThickness = 1,
            .Stroke = strk,
            .LabelPoint = Function(chartPoint) $"{chartPoint.Participation:P0}",
            .FontSize = 12,
            .FontWeight = FontWeights.Normal,
            .Fill = back, ' 背景色
            .Foreground = fore
        }

    End Function

    ' DataGridのスクロール動作
    Private Sub Dg_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' sender is late-bound and must expose Items, as a DataGrid does; with no rows the wheel
        ' is left entirely to default handling.
        If 0 < sender.Items.Count Then
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then

                ' Each event steps by 0.05 whatever the Delta size, with a 0.5 floor when zooming
                ' out and no upper limit; a zero Delta changes nothing.
                If e.Delta > 0 Then
                    ' Ctrlキーが押されているときに上に回転した場合、ズームイン
                    zoomTransform.ScaleX += 0.05
                    zoomTransform.ScaleY += 0.05
                ElseIf e.Delta < 0 Then
                    ' Ctrlキーが押されているときに下に回転した場合、ズームアウト
                    zoomTransform.ScaleX = Math.Max(0.5, zoomTransform.ScaleX - 0.05)
                    zoomTransform.ScaleY = Math.Max(0.5, zoomTransform.ScaleY - 0.05)
                End If

                Btn_Zoom.Focus()    '　ボタンを押すとScrollViewerのButtonの横スクロールがデフォルトになるため、一旦フォーカスを外す。

                ' ScaleX is shown as a whole percent, e.g. 1.15 shows as 115%.
                Lbl_zoomTransform.Content = $"{CInt(zoomTransform.ScaleX * 100)}%"

                ' Returning as handled keeps the grid from also scrolling during a zoom gesture.
                e.Handled = True 'これを追加する

                Exit Sub

            End If

            ' The grid's first visual child is expected to be a Decorator wrapping the
            ' ScrollViewer; if the template differs, the casts give Nothing and default scrolling
            ' applies.
            Dim parentBorder As Decorator = TryCast(VisualTreeHelper.GetChild(sender, 0), Decorator)
            ' Scroll view info in Myitem container
            If parentBorder IsNot Nothing Then
                Dim scrollViewer As ScrollViewer = TryCast(parentBorder.Child, ScrollViewer)
                If scrollViewer IsNot Nothing Then
                    ' "Vertical" keeps normal scrolling and moves sideways with Left Shift;
                    ' "Horizontal" moves sideways by default and lets Left Shift fall through to
                    ' normal scrolling; any other value leaves the wheel alone. Only Left Shift is
                    ' checked.
                    Select Case appSettings.DMouseWheel
                        Case "Vertical"

                            If Keyboard.IsKeyDown(Key.LeftShift) Then
                                ' Shiftを押しているときは横移動
                                If (e.Delta > 0) Then
                                    ' Wheel up moves left and wheel down moves right, 50 units per
                                    ' event.
                                    scrollViewer.ScrollToHorizontalOffset(scrollViewer.HorizontalOffset + -50)
                                Else
                                    scrollViewer.ScrollToHorizontalOffset(scrollViewer.HorizontalOffset + 50)
                                End If

                                e.Handled = True 'これを追加する

                            End If

                        Case "Horizontal"


                            If Keyboard.IsKeyDown(Key.LeftShift) Then
                                ' Shiftを押しているときはなにもしない
                            Else
                                ' Shiftを押していないときは横移動
                                If (e.Delta > 0) Then
                                    scrollViewer.ScrollToHorizontalOffset(scrollViewer.HorizontalOffset + -50)
                                Else
                                    scrollViewer.ScrollToHorizontalOffset(scrollViewer.HorizontalOffset + 50)
                                End If

                                e.Handled = True 'これを追加する

                            End If

                        Case Else

                    End Select

                End If
            End If
        End If
    End Sub

    ' ZoomIn ZoomOut
    Private Sub Btn_ZoomInOut(sender As Object, e As RoutedEventArgs)

        ' The buttons are told apart by Name, so renaming them breaks this; a sender that is not a
        ' Button throws at CType, and an unknown name only refreshes the label.
        Select Case CType(sender, Button).Name
            Case "Btn_ZoomOUT"
                ' Same 0.05 step and 0.5 floor as Ctrl+wheel, so both paths change zoomTransform
                ' the same way.
                zoomTransform.ScaleX = Math.Max(0.5, zoomTransform.ScaleX - 0.05)
                zoomTransform.ScaleY = Math.Max(0.5, zoomTransform.ScaleY - 0.05)

            Case "Btn_ZoomIN"

                zoomTransform.ScaleX += 0.05
                zoomTransform.ScaleY += 0.05

            Case Else
        End Select

        Lbl_zoomTransform.Content = $"{CInt(zoomTransform.ScaleX * 100)}%"

    End Sub

    ' dataGridの右クリックでセルを選択
    Private Sub Dg_Koji_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)

        Try
            ' The "row,column" parts are converted to Integer implicitly. A click off a cell gives
            ' -1 for one or both, and indexing Items or Columns with -1 throws
            ' ArgumentOutOfRangeException, which sets Rclick_flag to 1.
            Dim index As String() = ClickCellIndex(Dg_Koji, e.GetPosition(Dg_Koji)).Split(",")

            Dim rowindex As Integer = index(0)
            Dim colindex As Integer = index(1)
            ' Focus runs before the indexing, so the grid takes focus even when the click misses a
            ' cell.
            Dg_Koji.Focus()

            ' クリックされたセルのインデックスを設定
            Dg_Koji.CurrentCell = New DataGridCellInfo(Dg_Koji.Items(rowindex), Dg_Koji.Columns(colindex))
            Dg_Koji.SelectedIndex = rowindex
            Rclick_flag = 0
        Catch ex As ArgumentOutOfRangeException
            Rclick_flag = 1
        End Try

    End Sub
#End Region

    ' datagridのヒットセルのインデックスを取得
    Public Shared Function ClickCellIndex(ByVal dataGrid As DataGrid, ByVal pos As Point) As String
        ' Hit-tests pos in grid coordinates, then climbs the visual parents, recording a
        ' DataGridCell's column DisplayIndex and a DataGridRow's index.
        Dim hit As HitTestResult = VisualTreeHelper.HitTest(dataGrid, pos)
        Dim cell As DependencyObject = hit?.VisualHit

        Dim row As Integer = -1, colunm As Integer = -1

        While cell IsNot Nothing
            ' The step to the parent comes before the inner test, so the hit element itself is
            ' never checked. Exit While leaves only the inner loop, so the climb goes on to the
            ' root, and any DataGridCell or DataGridRow higher up overwrites the values.
            cell = VisualTreeHelper.GetParent(cell)

            While cell IsNot Nothing
                If TypeOf cell Is DataGridCell Then
                    colunm = If(cell Is Nothing, -1, TryCast(cell, DataGridCell).Column.DisplayIndex)
                End If

                If TypeOf cell Is DataGridRow Then
                    row = If(cell Is Nothing, -1, TryCast(cell, DataGridRow).GetIndex())
                End If

                If row >= 0 AndAlso colunm >= 0 Then
                    Exit While
                End If

                cell = VisualTreeHelper.GetParent(cell)
            End While
        End While

        ' Parts not found stay -1: a click on a row header gives e.g. "3,-1", and a click outside
        ' every row gives "-1,-1".
        Return CStr(row) & "," & CStr(colunm)

    End Function

End Class
