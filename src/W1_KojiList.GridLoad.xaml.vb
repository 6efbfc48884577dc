Imports System.Windows
Imports System.Windows.Controls
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Web

Imports LiveCharts
Imports LiveCharts.Defaults
Imports LiveCharts.Wpf
Imports MaterialDesignThemes.Wpf
Imports System.Data.SQLite

Imports System.Text.Json
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2.Core
Imports System.Printing
Imports Microsoft.Web.WebView2.Wpf
Imports AutoUpdaterDotNET
Imports TalvaVel.W1_KojiList
Imports System.Drawing.Printing
Imports System.Windows.Xps

Imports System.Windows.Xps.Packaging



Partial Public Class W1_KojiList
    Inherits UserControl

#Region "ツリーデータ"
    ' TreeViewに表示するデータ
    Public Class CTreeViewData
        Public Property Id As Integer
        Public Property Icon As String
        Public Property Name As String
        Public Property Level As Integer
        Public Property Map As String
        Public Property IdoKeido As String
        Public Property Children As IEnumerable(Of CTreeViewData)
    End Class

    ' 共通リンク
    Public Class JaldatorLink
        Public Property Homepage As String
        Public Property Url As String
    End Class

    Private Sub Tv_Koji_Loaded()
        Tv_Koji.ItemsSource = CTreeViewDatas
    End Sub

#End Region
#Region "書き込む住所のコピー"
    Private Async Sub Get_IdoKeido()
        Dim mapProvider = appSettings.MapProvider

        ' The "0" provider reads coordinates from the clipboard text. It needs at least two
        ' space-separated pieces that both pass the degree-minute-second check, e.g. 35°41'22"N
        ' 139°41'30"E, and otherwise leaves the box unchanged.
        If mapProvider = "0" Then
            Dim strSet = Clipboard.GetText()
            Dim arrayOfStrings As String() = strSet.Split(" "c)

            If arrayOfStrings.Length >= 2 AndAlso IsValidCoordinateFormat(arrayOfStrings(0)) AndAlso IsValidCoordinateFormat(arrayOfStrings(1)) Then
                Dim val1 As Double = DmsToDecimal(arrayOfStrings(0))
                Dim val2 As Double = DmsToDecimal(arrayOfStrings(1))

                ' Each value is written with six decimals and the two are joined by a comma.
                Txt_GetIdoKeido.Text = $"{val1:N6},{val2:N6}"
            End If
        ElseIf mapProvider = "1" Then
            ' With the "1" provider, the text is read from the first page element that has both
            ' the value and latlng classes.
            Dim script As String = "document.querySelector('.value.latlng').innerText;"
            Dim result As String = Await WebView21.ExecuteScriptAsync(script)

            ' ExecuteScriptAsync returns JSON, so a string result arrives wrapped in quotes. Only
            ' those outer quotes are stripped. A result that is not a string is shown as it is.
            If result.StartsWith("""") AndAlso result.EndsWith("""") Then
                result = result.Substring(1, result.Length - 2)
            End If

            Txt_GetIdoKeido.Text = result
        End If
    End Sub

#End Region

    Private Async Sub CacheClear()

        Dim profile = WebView21.CoreWebView2?.Profile

        If profile IsNot Nothing Then

            ' The browsing-data kinds are given as an integer cast to the flags enum. When the
            ' view has no core yet, nothing is cleared and the size is not refreshed.
            Await profile.ClearBrowsingDataAsync(CType(5078, CoreWebView2BrowsingDataKinds))

            ' This is an Async Sub, so the size is recalculated without being awaited.
            CalculateDiskCacheSize()

        End If
    End Sub

    Private Async Sub CalculateDiskCacheSize()
        Dim cacheDirectory = $"{AppDomain.CurrentDomain.BaseDirectory}\TalvaVel.exe.WebView2\EBWebView\Default"
        If Directory.Exists(cacheDirectory) Then
            ' The folder is measured on a worker thread. The byte total is then shown in
            ' megabytes, e.g. 5,242,880 bytes gives 5.00 MB. A missing folder leaves the text
            ' unchanged.
            Dim DiskCacheSize = Await Task.Run(Function() GetDirectorySize(cacheDirectory))
            Txt_cache.Text = $"{DiskCacheSize / (1024 * 1024):F2} MB"
        End If
    End Sub
#Region "検索"
    Private Async Sub Searching()
        ' The search fragments are joined with no separators, so each one must carry its own
        ' spacing and keyword. Rows are sorted by orderer descending, then opening date ascending.
        Dim comm = "SELECT * FROM Table_Koji" & SearchKikan & SearchKibo & SearchHachusya & SearchKojiName & SearchKekka & SearchGtanto & SearchStanto & SearchYtanto & "order by 発注者 desc, 開札日 asc"
        ' SearchFlag 1 marks search mode. The tree is disabled and the end-search panel shown
        ' until DgView sets these back.
        SearchFlag = 1
        Tv_Koji.IsEnabled = False
        Pnl_EndSearch.Visibility = Visibility.Visible
        Await DG_Koji_ShowAsync(comm)

    End Sub
#End Region
#Region "一覧表示"

    Private Async Sub DgView()
        LoadXml()
        SearchFlag = 0
        Tv_Koji.IsEnabled = True
        Pnl_EndSearch.Visibility = Visibility.Collapsed
        ' The list shows projects that open after the filter date, plus any project with no result
        ' yet. The date is compared as stored text, so the order is only right when dates share a
        ' zero-padded, year-first form.
        Dim comm = "SELECT * FROM Table_Koji WHERE 開札日 >@filterDate or 結果 = '' order by 発注者 desc, 開札日 asc"
        Await DG_Koji_ShowAsync(comm, New SQLiteParameter("@filterDate", If(Dtp_Filter.Text, "")))

    End Sub

#End Region
#Region "一覧読み込み"
    ''' <summary>
    ''' All matching rows are read and tallied off the UI thread. The list and the statistics are
    ''' then published together on the dispatcher.
    ''' </summary>
    Private Async Function DG_Koji_ShowAsync(comm As String, ParamArray parameters As SQLiteParameter()) As Task
        Dim tmpKojiIndexes As New List(Of KojiIndex)
        ' 統計情報を格納するための変数
        Dim totalCount As Integer = 0
        Dim wonCount As Integer = 0
        Dim lostCount As Integer = 0  '●
        Dim unsubmittedBidCount As Integer = 0  '-
        Dim emptyResultCount As Integer = 0  '何もないのは？

        Dim wonBidAmount As Long = 0
        Dim lostBidAmount As Long = 0  '●

        ' SQLite接続文字列を生成
        Dim connectionString As String = $"Data Source={appSettings.DBPath}"

        ' 非同期でDBアクセスを行う
        Using connection As New SQLiteConnection(connectionString)
            Await connection.OpenAsync()

            Dim command As New SQLiteCommand(comm, connection)
            ' When the call passes no parameters, an empty array is added.
            command.Parameters.AddRange(parameters)
            Using reader As SQLiteDataReader = CType(Await command.ExecuteReaderAsync(), SQLiteDataReader)
                Dim imageUrl As String
                Dim bidAmount As Long
                Dim kekkaValue As String

                While Await reader.ReadAsync()
                    ' 画像URLを取得アイコン
                    imageUrl = GetImageUrl(reader("結果").ToString())

                    ' 入札金額を数値として取得
                    bidAmount = ParseBidAmount(reader("入札金額").ToString)


                    kekkaValue = reader("結果").ToString()

                    ' ● counts as lost, ◎ as won, - as not submitted, and an empty string as no
                    ' result. Any other value counts only toward the total. Amounts are summed
                    ' only for won and lost rows.
                    Select Case kekkaValue
                        Case "●"
                            lostCount += 1
                            lostBidAmount += bidAmount
                        Case "◎"
                            wonCount += 1
                            wonBidAmount += bidAmount
                        Case "-"
                            unsubmittedBidCount += 1
                        Case ""
                            emptyResultCount += 1
                    End Select

                    ' KojiIndexの作成
                    tmpKojiIndexes.Add(CreateKojiIndex(reader, imageUrl))
                    totalCount += 1

                End While
            End Using
        End Using

        ' List1 gets a new collection rather than being cleared, so anything still holding the old
        ' instance keeps the old rows.
        Await Dispatcher.InvokeAsync(Sub()

                                         ' 統計情報の表示
                                         List1 = New Collections.ObjectModel.ObservableCollection(Of KojiIndex)(tmpKojiIndexes)
                                         UpdateUI(totalCount, wonCount, lostCount, unsubmittedBidCount, emptyResultCount, wonBidAmount, lostBidAmount)
                                     End Sub)
    End Function

#End Region
End Class
