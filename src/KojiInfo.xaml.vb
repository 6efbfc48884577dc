' A WPF user control that shows one Table_Koji record, chosen by the KojiID in an XML settings
' file, and a map for that record's coordinates in an embedded WebView2. On Loaded it reads the
' settings, tints the title grid from the theme's primary brush, fills text boxes, chips and radio
' items from the record, then loads the map. The IdoKeido field carries the coordinates from
' DataLoad to MapStart, so DataLoad must run first, and LoadXml must run before both because the
' database path, record id and map provider come from appSettings. Further methods reload the map,
' open an intranet results page searched by project name, open a stored folder in Explorer, and
' page a calendar by mouse wheel.
Imports System.Xml.Serialization
Imports Microsoft.Web.WebView2.Wpf
Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports MaterialDesignThemes.Wpf
Imports System.Globalization
Imports System.Text.Json

Public Class KojiInfo
    Inherits UserControl

    ''' <summary>
    ''' Only a placeholder until LoadXml replaces the whole object with the deserialized settings.
    ''' </summary>
    Private appSettings As New Settings
    Dim fileName As String = String.Format("{0}\AppSettings\App_settings.config", AppDomain.CurrentDomain.BaseDirectory)

    ''' <summary>
    ''' Holds a "latitude,longitude" string taken from the record only when its Map column is
    ''' non-empty; otherwise it stays Nothing and MapStart does nothing.
    ''' </summary>
    Private IdoKeido As String = Nothing

    Public Sub New()

        InitializeComponent()

        ' Not awaited, so the constructor returns before the WebView2 core is ready.
        WV2.EnsureCoreWebView2Async(Nothing)

    End Sub

    Private Sub Uc_Loaded(sender As Object, e As RoutedEventArgs)

        '設定ファイルを読み込む
        LoadXml()

        'MainColor取得
        Dim mainColor = (TryCast(Application.Current.Resources("MaterialDesign.Brush.Primary"), SolidColorBrush)).Color
        ' An alpha of 10 out of 255 gives a tint about 4% opaque, so primary (33,150,243) becomes
        ' ARGB(10,33,150,243).
        Dim newSubBackColor = Color.FromArgb(10, mainColor.R, mainColor.G, mainColor.B)
        Grid_Title.Background = New SolidColorBrush(newSubBackColor)

        DataLoad()

        MapStart(IdoKeido)

    End Sub

    Private Sub DataLoad()

        Using cn = New SQLiteConnection("Data Source=" & appSettings.DBPath)

            cn.Open()

            Using cm = cn.CreateCommand()
                'クエリ文をセット
                cm.CommandText = "SELECT * FROM Table_Koji WHERE id = @id"
                cm.Parameters.AddWithValue("@id", appSettings.KojiID)

                'クエリ実行（リーダーにデータをセット）
                Using reader As SQLiteDataReader = cm.ExecuteReader
                    ' If no row matches, every control keeps its XAML value; if several did, text
                    ' fields end with the last row's values.
                    While reader.Read

                        ' Non-empty columns overwrite the control text, while empty ones leave the
                        ' control as declared.
                        If Not reader("発注者") = "" Then
                            Txt_Orderer.Text = reader("発注者")
                        End If

                        If Not reader("規模") = "" Then
                            Txt_Kibo.Text = reader("規模")
                        End If

                        If Not reader("年度") = "" Then
                            Txt_Nendo.Text = reader("年度")
                        End If

                        If Not reader("工事件名") = "" Then
                            Txt_KojiName.Text = reader("工事件名")
                        End If

                        If Not reader("Kickoff会議") = "" Then
                            Txt_Kickoff.Text = reader("Kickoff会議")
                        End If

                        ' Only "〇" selects a chip; any other value leaves IsSelected as it was
                        ' rather than clearing it.
                        If reader("ＶＥ") = "〇" Then
                            Chk_VE.IsSelected = True
                        End If

                        If reader("施計") = "〇" Then
                            Chk_Sekokeikaku.IsSelected = True
                        End If

                        If reader("簡易") = "〇" Then
                            Chk_Kani.IsSelected = True
                        End If

                        If Not reader("提案提出") = "" Then
                            Txt_Teishutu.Text = reader("提案提出")
                        End If

                        If Not reader("提案担当") = "" Then
                            Txt_Ttanto.Text = reader("提案担当")
                        End If

                        If Not reader("質問1") = "" Then
                            Txt_Q1.Text = reader("質問1")
                        End If

                        If Not reader("回答1") = "" Then
                            Txt_A1.Text = reader("回答1")
                        End If

                        Dim dates As DateTime
                        ' A time of exactly 00:00 is taken as a date with no time and shown with a
                        ' "(仮) " prefix, so 13:30 shows the date, a full-width space and 13:30,
                        ' while midnight shows "(仮) " and the date only.
                        If Date.TryParse(reader("決裁会議"), dates) = True Then
                            If dates.ToString("HH:mm") <> "00:00" Then
                                Txt_Meeting.Text = dates.ToString("yyyy/MM/dd　HH:mm")
                            Else
                                Txt_Meeting.Text = "(仮) " & dates.ToString("yyyy/MM/dd")
                            End If
                        End If

                        Txt_Bid.Text = reader("入札日")
                        Txt_Open.Text = reader("開札日")

                        ' Adding a month and then subtracting one ends on the month of the opening
                        ' date; a March opening shows April, then March.
                        Calendar03.DisplayDate = Date.Parse(reader("開札日")).AddMonths(1)
                        Calendar03.DisplayDate = Calendar03.DisplayDate.AddMonths(-1)

                        If Not reader("積算担当") = "" Then
                            Txt_Stanto.Text = reader("積算担当")
                        End If

                        If Not reader("質問2") = "" Then
                            Txt_Q2.Text = reader("質問2")
                        End If

                        If Not reader("回答2") = "" Then
                            Txt_A2.Text = reader("回答2")
                        End If

                        If Not reader("歩掛資料") = "" Then
                            Txt_Bugakari.Text = reader("歩掛資料")
                        End If

                        If Not reader("予算担当") = "" Then
                            Txt_Ytanto.Text = reader("予算担当")
                        End If

                        ' Always overwritten by the parse branch below.
                        If Not reader("入札金額") = "" Then
                            Txt_Kingaku.Text = reader("入札金額")
                        End If

                        Dim Money As Decimal
                        ' NumberStyles.Any accepts separators and currency symbols, so "1234567"
                        ' shows as "1,234,567"; a lone "-" is kept, and any other unparsable text
                        ' blanks the box.
                        If Decimal.TryParse(reader("入札金額"), NumberStyles.Any, CultureInfo.CurrentCulture, Money) Then

                            Txt_Kingaku.Text = Money.ToString("N0")

                        Else
                            If reader("入札金額") = "-" Then
                                Txt_Kingaku.Text = "-"
                            Else
                                Txt_Kingaku.Text = ""
                            End If

                        End If

                        If Not reader("コメント") = "" Then

                            ' A comment starting with a full-width bar has every full-width bar
                            ' removed and only half-width bars turned into line breaks, so "｜A|B"
                            ' becomes two lines with no blank first line; otherwise both bar kinds
                            ' become line breaks.
                            If reader("コメント").ToString.Substring(0, 1) = "｜" Then
                                Dim Free As String = reader("コメント").Replace("｜", "")
                                Txt_Free.Text = Free.Replace("|", vbLf)
                            Else
                                Txt_Free.Text = reader("コメント").Replace("|", vbLf).Replace("｜", vbLf)
                            End If
                        End If

                        ' The Map column gates both the displayed text and the coordinates, so a
                        ' record without Map never loads a map even if 緯度経度 is filled.
                        If Not reader("Map") = "" Then
                            Txt_Map.Text = reader("Map")
                            IdoKeido = reader("緯度経度")
                        Else
                            Btn_Googlemap.IsEnabled = False
                        End If

                        ' Each empty path disables its open button; FolderOpen later reads these
                        ' same text boxes.
                        If Not reader("フォルダパス0") = "" Then
                            Txt_Folder0.Text = reader("フォルダパス0")
                        Else
                            Btn_KokokuOpen.IsEnabled = False
                        End If
                        If Not reader("フォルダパス1") = "" Then
                            Txt_Folder1.Text = reader("フォルダパス1")
                        Else
                            Btn_TeianOpen.IsEnabled = False
                        End If

                        If Not reader("フォルダパス2") = "" Then
                            Txt_Folder2.Text = reader("フォルダパス2")
                        Else
                            Btn_SekisanOpen.IsEnabled = False
                        End If


                        Dim Kekka = reader("結果")

                        ' Any value other than these four symbols leaves every result item
                        ' unselected.
                        Select Case Kekka
                            Case "◎"
                                Rbt_Win.IsSelected = True
                            Case "●"
                                Rbt_Lose.IsSelected = True
                            Case "-"
                                Rbt_Quit.IsSelected = True
                            Case ""
                                Rbt_Front.IsSelected = True
                        End Select


                    End While
                End Using

                cm.Dispose()

            End Using

            cn.Close()
            cn.Dispose()


        End Using

    End Sub


    ''' <summary>
    ''' Reuses the coordinates kept from DataLoad without querying again, and the map site still
    ''' follows appSettings.MapProvider.
    ''' </summary>
    Private Sub GooglemapOpen()

        MapStart(IdoKeido)

    End Sub

    ''' <summary>
    ''' The first comma-separated part is used as latitude and the second as longitude, inserted
    ''' into the URL as they stand; a MapProvider other than 0 or 1 leaves the WebView unchanged.
    ''' </summary>
    Private Sub MapStart(ByVal address As String)

        If String.IsNullOrEmpty(address) Then
            Exit Sub
        End If

        '緯度
        '経度
        Dim sp As String() = address.Split(","c, StringSplitOptions.None)

        Select Case appSettings.MapProvider

            Case 0
                Dim Source As String = String.Format("https://earth.google.com/web/@{0},{1},2000a,0d,35y,1h,0t,0r", sp(0), sp(1))

                WV2.Source = New System.Uri(Source)

            Case 1

                Dim Source As String = String.Format("https://maps.gsi.go.jp/vector/index_m.html#15/{0}/{1}/&ls=photo2%7Cvlabel&disp=11&d=l", sp(0), sp(1))

                WV2.Source = New System.Uri(Source)

        End Select

    End Sub


    ''' <summary>
    ''' The project name is taken from the text box as DataLoad left it, so an empty record name
    ''' searches with an empty koji_mei.
    ''' </summary>
    Private Sub IntraEigyoOpen()

        Dim koujimei As String = Txt_KojiName.Text

        Dim baseUrl As String = "http://intranet.example/eigyou/nyusatsu/result.asp?kanri=yes&no=&jimusho_mei=&koji_mei="

        '文字コードを指定するプロバイダーを作成
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        '.NETでは既定でサポートしていないため、登録して使用する必要がある。
        Dim enc As Encoding = Encoding.GetEncoding(932)
        ' Each character is encoded as its code page 932 bytes in percent form, with spaces as
        ' "+", which is what the intranet page is expected to decode.
        Dim Source As String = baseUrl & HttpUtility.UrlEncode(koujimei, enc)

        WV2.Source = New System.Uri(Source)

    End Sub

    Private Sub Calendar_MouseWheel(sender As Object, e As MouseWheelEventArgs)

        Dim cal = TryCast(sender, System.Windows.Controls.Calendar)

        'マウスホイールを向こう側に回した時は前月、手前に回した場合は翌月へ移動します。  
        If e.Delta > 0 Then
            ' A Delta of exactly zero falls into the Else branch and moves forward a month.
            cal.DisplayDate = cal.DisplayDate.AddMonths(-1)
        Else
            cal.DisplayDate = cal.DisplayDate.AddMonths(1)
        End If

    End Sub

    ''' <summary>
    ''' Errors from a missing or malformed file are not caught here and reach Uc_Loaded, which stops
    ''' before loading data.
    ''' </summary>
    Private Sub LoadXml()
        Dim serializer As New XmlSerializer(GetType(Settings))

        Using sr As New StreamReader(fileName, New System.Text.UTF8Encoding(False))
            appSettings = DirectCast(serializer.Deserialize(sr), Settings)
            sr.Close()
        End Using

    End Sub


    Private Async Sub FolderOpen(sender As Object, e As RoutedEventArgs)
        Dim dir As String = Nothing

        ' An unknown sender leaves dir as Nothing. GetParent then throws an ArgumentException
        ' subtype, which the Catch below handles. A drive root has no parent: ?. gives Nothing,
        ' which the existence check rejects with an ArgumentNullException, caught the same way.
        Select Case DirectCast(sender, Button).Name
            Case "Btn_KokokuOpen"
                dir = Txt_Folder0.Text
            Case "Btn_TeianOpen"
                dir = Txt_Folder1.Text
            Case "Btn_SekisanOpen"
                dir = Txt_Folder2.Text
        End Select

        Try
            ' When the stored folder is missing, the parent folder is tried next and the user is
            ' told it was shown instead.
            If Await FileSystemHelper.DirectoryExistsAsync(dir) Then
                Process.Start("EXPLORER.EXE", dir)
            Else
                If Await FileSystemHelper.DirectoryExistsAsync(Directory.GetParent(dir)?.ToString) Then
                    Process.Start("EXPLORER.EXE", Directory.GetParent(dir).ToString)
                    Snackbar1.MessageQueue.Enqueue("アクセスできないため、上層フォルダを表示しました。")
                Else
                    Snackbar1.MessageQueue.Enqueue("フォルダが存在しないか、アクセスできません。")
                End If
            End If
        Catch ex As ArgumentException

            ' Uses the same message as the not-found case, so an invalid path and a missing folder
            ' look alike to the user.
            Snackbar1.MessageQueue.Enqueue("フォルダが存在しないか、アクセスできません。")
        End Try

    End Sub


End Class
