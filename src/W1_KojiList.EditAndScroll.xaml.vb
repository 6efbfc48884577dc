' Provides the edit, copy, map and intranet actions for the project grid Dg_Koji, plus
' right-button drag scrolling and row numbering. Edit and CopyNew follow the same path. Each
' stores a mode value and the selected row's id through QsaveXml, then opens Wd1_KojiAdd as a
' modal dialog. Only when the dialog returns True does it turn the dialog's controls into 28
' SQLite parameters, run an UPDATE of that id or an INSERT of a new row, and refresh through
' DgView and Tv_Koji_MakeAsync. The map and intranet openers copy the selected row into the
' browser panel and activate the AvalonDock document titled " Browser ". The mouse handlers share
' lastPosition, isScrolling and rightClickTimer: a press starts the timer, a move past
' ScrollThreshold becomes scrolling, and a release resets both the flag and the cursor.
Imports System.Windows.Controls.Primitives
Imports System.Linq
Imports System.Globalization
Imports System.Data.SQLite
Imports System.Windows.Threading
Imports System.Windows.Interop
Imports AvalonDock
Imports AvalonDock.Layout
Imports TalvaVel.VisualBasic.Japanese


Partial Public Class W1_KojiList
    Inherits System.Windows.Controls.UserControl
    ''工事台帳
    ''ListView(DataGrid):Dg_Koji

    'DataGridはデフォルトで仮想化がかかっているため、
    '項目数が何万行になっても、表示する行だけで動作が軽い。
    'ユーザーコントロールでH/Wアクセラレーションが作動しないので、
    '途中からスクロールバーが表示される場合がある。
    '3種類のMAPを表示するため、ブラウザコントロールを使用している。




    ''' <summary>
    ''' 右クリックのコンテキストメニュー表示制御
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ContextMenu_Opening(sender As Object, e As MouseButtonEventArgs)
        ' When Rclick_flag is non-zero, the menu is suppressed by marking the event handled, and
        ' none of the menu items are updated.
        If Rclick_flag = 0 Then
            ' DirectCast of SelectedItem assumes a KojiIndex row is selected whenever the menu
            ' opens with the flag at 0.
            Dim selectedProduct As KojiIndex = DirectCast(Dg_Koji.SelectedItem, KojiIndex)
            ' Each folder-path button is enabled only when its path text is non-empty, so a
            ' project with no folder registered cannot be opened from the menu.
            If selectedProduct.フォルダパス0.ToString = "" Then
                Btn_KokokuOpen.IsEnabled = False
            Else
                Btn_KokokuOpen.IsEnabled = True
            End If
            If selectedProduct.フォルダパス1.ToString = "" Then
                Btn_TeianOpen.IsEnabled = False
            Else
                Btn_TeianOpen.IsEnabled = True
            End If
            If selectedProduct.フォルダパス2.ToString = "" Then
                Btn_SekisanOpen.IsEnabled = False
            Else
                Btn_SekisanOpen.IsEnabled = True
            End If
            ' The map button follows the same rule, keyed on the Map field.
            If selectedProduct.Map.ToString = "" Then
                Btn_Googlemap.IsEnabled = False
            Else
                Btn_Googlemap.IsEnabled = True
            End If
            ' MapProvider picks the map button's label and icon. 0 and 1 are the only handled
            ' values, and any other value leaves the header and icon as they were.
            Select Case appSettings.MapProvider
                Case 0
                    Btn_Googlemap.Header = "GoogleEarthを開く (_M)"
                    Btn_GooglemapIcon.Kind = MaterialDesignThemes.Wpf.PackIconKind.Google
                Case 1
                    Btn_Googlemap.Header = "地理院地図を開く (_M)"
                    Btn_GooglemapIcon.Kind = CType(4411, MaterialDesignThemes.Wpf.PackIconKind)
            End Select
            ' Remove-sort is offered only while the grid's default view has at least one
            ' SortDescription, which is the state ColumnSortOff clears.
            ColumnSort.IsEnabled = CollectionViewSource.GetDefaultView(Dg_Koji.ItemsSource).SortDescriptions.Count > 0
        Else
            e.Handled = True
        End If

        ' This runs whether or not the menu was suppressed, and it syncs the two wheel-direction
        ' radio items to the saved setting. Any value other than "Vertical" checks the horizontal
        ' item.
        If appSettings.DMouseWheel = "Vertical" Then
            DMouseW_V2.IsChecked = True
        Else
            DMouseW_H2.IsChecked = True
        End If
    End Sub
    '編集
    Private Sub Edit()
        ' Mode "1" and the row id are written before the dialog is created. CopyNew writes mode
        ' "2" under the same keys, so the two paths differ in that value and in the SQL run
        ' afterwards.
        QsaveXml("KojiNew", "1", "str")

        Dim selectedProduct As KojiIndex = DirectCast(Dg_Koji.SelectedItem, KojiIndex)
        QsaveXml("KojiID", selectedProduct.Id.ToString, "str")

        Dim Wd1_KojiAdd As New Wd1_KojiAdd With {
            .Owner = Window.GetWindow(Me)
        }
        Wd1_KojiAdd.ShowDialog()
        ' The database is touched only when the dialog was closed with True. A cancelled or closed
        ' dialog leaves the row unchanged and skips the refresh.
        If Wd1_KojiAdd.DialogResult.Value = True Then
            Using sqcn As New SQLiteConnection("Data Source=" & appSettings.DBPath)
                sqcn.Open()
                Using scmd As SQLiteCommand = sqcn.CreateCommand
                    Dim sql As String
                    ' The parameters @id1 to @id28 map one-to-one onto the listed columns, and
                    ' @id0 selects the row by id. Every parameter must be added below for the
                    ' command to match.
                    sql = "UPDATE Table_Koji SET
                    発注者 = @id1, 工事件名 = @id2, 規模 = @id3, 年度 = @id4, Kickoff会議 = @id5,
                    ＶＥ = @id6, 施計 = @id7, 簡易 = @id8, 提案提出 = @id9, 提案担当 = @id10,
                    質問1 = @id11, 回答1 = @id12, フォルダパス0 = @id13, フォルダパス1 = @id14, 決裁会議 = @id15,
                    入札日 = @id16, 開札日 = @id17, 積算担当 = @id18, 質問2 = @id19, 回答2 = @id20,
                    歩掛資料 = @id21, フォルダパス2 = @id22, 予算担当 = @id23, 入札金額 = @id24, コメント = @id25,
                    Map = @id26, 緯度経度 = @id27, 結果 = @id28 WHERE id = @id0"

                    scmd.CommandText = sql

                    ' Combo boxes are stored by their displayed Text, so a typed value that is not
                    ' in the list is saved as typed.
                    scmd.Parameters.Add(New SQLiteParameter("@id1", Wd1_KojiAdd.Cmb_Orderer.Text))

                    ' The project name is passed through Kanaxs.Kana.ToHankaku before saving, and
                    ' CopyNew does the same, so both paths store names in one form.
                    Dim HankakuText1 As String = Kanaxs.Kana.ToHankaku(Wd1_KojiAdd.Txt_KojiName.Text)
                    scmd.Parameters.Add(New SQLiteParameter("@id2", HankakuText1))

                    scmd.Parameters.Add(New SQLiteParameter("@id3", Wd1_KojiAdd.Cmb_Kibo.Text))
                    scmd.Parameters.Add(New SQLiteParameter("@id4", Wd1_KojiAdd.Cmb_Nendo.Text))

                    ' Optional dates follow one pattern: a chosen date is stored as
                    ' ToShortDateString in the current culture, and no date is stored as an empty
                    ' string.
                    If Wd1_KojiAdd.Dtp_Kickoff.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id5", Wd1_KojiAdd.Dtp_Kickoff.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id5", ""))
                    End If

                    ' Each of the three proposal options is saved as "〇" when selected and "-"
                    ' when not.
                    If Wd1_KojiAdd.Chk_VE.IsSelected = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id6", "〇"))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id6", "-"))
                    End If
                    If Wd1_KojiAdd.Chk_Sekokeikaku.IsSelected = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id7", "〇"))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id7", "-"))
                    End If
                    If Wd1_KojiAdd.Chk_Kani.IsSelected = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id8", "〇"))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id8", "-"))
                    End If


                    ' The submission date is read with .Value and no HasValue check. This branch
                    ' therefore requires Dtp_Teishutu to hold a date whenever any of the three
                    ' options is selected. With none selected, the column is blank.
                    If Wd1_KojiAdd.Chk_VE.IsSelected Or Wd1_KojiAdd.Chk_Sekokeikaku.IsSelected Or Wd1_KojiAdd.Chk_Kani.IsSelected = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id9", Wd1_KojiAdd.Dtp_Teishutu.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id9", ""))
                    End If

                    scmd.Parameters.Add(New SQLiteParameter("@id10", Wd1_KojiAdd.Cmb_Ttanto.Text))

                    If Wd1_KojiAdd.Dtp_Q1.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id11", Wd1_KojiAdd.Dtp_Q1.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id11", ""))
                    End If

                    If Wd1_KojiAdd.Dtp_A1.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id12", Wd1_KojiAdd.Dtp_A1.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id12", ""))
                    End If

                    scmd.Parameters.Add(New SQLiteParameter("@id13", Wd1_KojiAdd.Txt_Gpath.Text))

                    scmd.Parameters.Add(New SQLiteParameter("@id14", Wd1_KojiAdd.Txt_Tpath.Text))

                    If Wd1_KojiAdd.Dtp_Meeting.SelectedDate.HasValue = True And Wd1_KojiAdd.Dtp_MeetingTime.SelectedTime.HasValue = True Then
                        ' IndexOf finds the first space in the time picker's full string. The span
                        ' taken from that index keeps the space itself, so the result is the
                        ' meeting date, one space, and the picker's time text.
                        Dim startIndex As Integer = Wd1_KojiAdd.Dtp_MeetingTime.SelectedTime.ToString().IndexOf(" "c)
                        'スペース以降の部分を取得して新しい文字列を作成

                        Dim dateStr As String = Wd1_KojiAdd.Dtp_Meeting.SelectedDate.Value.ToShortDateString
                        ' Concatenating "" adds nothing. For example, if the first space is at
                        ' index 10, the span from index 10 starts with that space, and the date
                        ' and time come out separated by exactly one space.
                        scmd.Parameters.Add(New SQLiteParameter("@id15", String.Concat(dateStr, "", Wd1_KojiAdd.Dtp_MeetingTime.SelectedTime.ToString.AsSpan(startIndex))))

                    ElseIf Wd1_KojiAdd.Dtp_Meeting.SelectedDate.HasValue = True And Wd1_KojiAdd.Dtp_MeetingTime.SelectedTime.HasValue = False Then
                        ' A meeting date with no time is stored with " 00:00" appended, so the
                        ' value keeps its date-plus-time shape.
                        scmd.Parameters.Add(New SQLiteParameter("@id15", Wd1_KojiAdd.Dtp_Meeting.SelectedDate.Value.ToShortDateString & " 00:00"))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id15", ""))
                    End If

                    ' The bid and opening dates are also read with .Value and no HasValue check,
                    ' so both pickers must hold a date when the dialog returns True.
                    scmd.Parameters.Add(New SQLiteParameter("@id16", Wd1_KojiAdd.Dtp_Bid.SelectedDate.Value.ToShortDateString))
                    scmd.Parameters.Add(New SQLiteParameter("@id17", Wd1_KojiAdd.Dtp_Open.SelectedDate.Value.ToShortDateString))
                    scmd.Parameters.Add(New SQLiteParameter("@id18", Wd1_KojiAdd.Cmb_Stanto.Text))

                    If Wd1_KojiAdd.Dtp_Q2.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id19", Wd1_KojiAdd.Dtp_Q2.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id19", ""))
                    End If

                    If Wd1_KojiAdd.Dtp_A2.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id20", Wd1_KojiAdd.Dtp_A2.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id20", ""))
                    End If

                    If Wd1_KojiAdd.Dtp_Bugakari.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id21", Wd1_KojiAdd.Dtp_Bugakari.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id21", ""))
                    End If

                    scmd.Parameters.Add(New SQLiteParameter("@id22", Wd1_KojiAdd.Txt_Spath.Text))


                    scmd.Parameters.Add(New SQLiteParameter("@id23", Wd1_KojiAdd.Cmb_Ytanto.Text))
                    '-----------------------------------------------------------
                    If Wd1_KojiAdd.Rbt_Quit.IsSelected Then
                        scmd.Parameters.Add(New SQLiteParameter("@id24", "-"))
                    Else
                        Dim num As Decimal
                        ' NumberStyles.Any スタイルの場合、先頭及び末尾の空白は無視され、
                        ' 符号及び通貨記号も使用できますが、小数点及びグループ区切り記号を使用する場合は、
                        ' 先頭の数字に 1 つ以上の 0 が使用されていることが前提となります。
                        ' CurrentCultureは現在のシステムのカルチャ設定に基づいたカルチャ情報を表します。
                        If Decimal.TryParse(Wd1_KojiAdd.Txt_Kingaku.Text, NumberStyles.Any, CultureInfo.CurrentCulture, num) Then
                            ' 変換成功時の処理
                            scmd.Parameters.Add(New SQLiteParameter("@id24", num))
                        Else
                            ' A lone "-" is not a number, so it fails TryParse and is kept
                            ' literally as "-". Any other unparsable text is stored as an empty
                            ' string. The column therefore holds a number, "-" or "".
                            If Wd1_KojiAdd.Txt_Kingaku.Text = "-" Then
                                scmd.Parameters.Add(New SQLiteParameter("@id24", "-"))
                            Else
                                ' 変換失敗時の処理
                                scmd.Parameters.Add(New SQLiteParameter("@id24", ""))
                            End If

                        End If
                    End If
                    '----------------------------
                    Dim TrimText As String = Wd1_KojiAdd.Txt_Free.Text.Trim(Chr(13), Chr(10))
                    ' CR and LF are first trimmed from both ends, then each CRLF pair becomes "|".
                    ' For example, "a\r\nb\r\n" trims to "a\r\nb" and is stored as "a|b". A lone
                    ' LF inside the text is not replaced.
                    Dim ReplaceText As String = TrimText.Replace(Chr(13) + Chr(10), "|")

                    scmd.Parameters.Add(New SQLiteParameter("@id25", ReplaceText))
                    scmd.Parameters.Add(New SQLiteParameter("@id26", Wd1_KojiAdd.Txt_Map.Text))
                    scmd.Parameters.Add(New SQLiteParameter("@id27", Wd1_KojiAdd.Txt_IdoKeido.Text))
                    '-------------------------
                    If Wd1_KojiAdd.Rbt_Win.IsSelected Then
                        ' The result column takes "◎", "●", "-" or "" from the four radio buttons,
                        ' checked in that order.
                        scmd.Parameters.Add(New SQLiteParameter("@id28", "◎"))
                    ElseIf Wd1_KojiAdd.Rbt_Lose.IsSelected Then
                        scmd.Parameters.Add(New SQLiteParameter("@id28", "●"))
                    ElseIf Wd1_KojiAdd.Rbt_Quit.IsSelected Then
                        scmd.Parameters.Add(New SQLiteParameter("@id28", "-"))
                    ElseIf Wd1_KojiAdd.Rbt_Front.IsSelected Then
                        scmd.Parameters.Add(New SQLiteParameter("@id28", ""))
                    End If

                    ' The id is passed as a string from the row that was selected before the
                    ' dialog opened, so the UPDATE targets that row even if the selection changes
                    ' meanwhile.
                    scmd.Parameters.Add(New SQLiteParameter("@id0", selectedProduct.Id.ToString))

                    scmd.ExecuteNonQuery()
                End Using
                sqcn.Close()
            End Using


            ' The grid and the tree are rebuilt from the database after the write, so they show
            ' the saved values rather than the dialog's.
            DgView()
            ' Tv_Koji_MakeAsync is called without awaiting, so the tree rebuild may still be
            ' running when Edit returns.
            Tv_Koji_MakeAsync()
        End If

    End Sub
    'コピー
    Private Sub CopyNew()
        ' Mode "2" and the source row's id are stored so the dialog opens in copy mode for that
        ' row. The source row itself is never written.
        QsaveXml("KojiNew", "2", "str")

        Dim selectedProduct As KojiIndex = DirectCast(Dg_Koji.SelectedItem, KojiIndex)
        QsaveXml("KojiID", selectedProduct.Id.ToString, "str")

        Dim Wd1_KojiAdd As New Wd1_KojiAdd With {
            .Owner = Window.GetWindow(Me)
        }
        Wd1_KojiAdd.ShowDialog()
        If Wd1_KojiAdd.DialogResult.Value = True Then
            Using sqcn As New SQLiteConnection("Data Source=" & appSettings.DBPath)
                sqcn.Open()
                Using scmd As SQLiteCommand = sqcn.CreateCommand
                    ' The id column is not listed, so the new row gets whatever id the table
                    ' assigns, and the copied row is left untouched.
                    scmd.CommandText = "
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

                    ' The parameter handling matches Edit field for field, with two exceptions:
                    ' the amount ignores Rbt_Quit, and the result is always blank.
                    scmd.Parameters.Add(New SQLiteParameter("@id1", Wd1_KojiAdd.Cmb_Orderer.Text))
                    Dim HankakuText1 As String = Kanaxs.Kana.ToHankaku(Wd1_KojiAdd.Txt_KojiName.Text)
                    scmd.Parameters.Add(New SQLiteParameter("@id2", HankakuText1))
                    scmd.Parameters.Add(New SQLiteParameter("@id3", Wd1_KojiAdd.Cmb_Kibo.Text))
                    scmd.Parameters.Add(New SQLiteParameter("@id4", Wd1_KojiAdd.Cmb_Nendo.Text))

                    If Wd1_KojiAdd.Dtp_Kickoff.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id5", Wd1_KojiAdd.Dtp_Kickoff.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id5", ""))
                    End If

                    If Wd1_KojiAdd.Chk_VE.IsSelected = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id6", "〇"))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id6", "-"))
                    End If
                    If Wd1_KojiAdd.Chk_Sekokeikaku.IsSelected = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id7", "〇"))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id7", "-"))
                    End If
                    If Wd1_KojiAdd.Chk_Kani.IsSelected = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id8", "〇"))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id8", "-"))
                    End If
                    ' The same precondition as Edit applies: Dtp_Teishutu must hold a date
                    ' whenever any of the three options is selected.
                    If Wd1_KojiAdd.Chk_VE.IsSelected Or Wd1_KojiAdd.Chk_Sekokeikaku.IsSelected Or Wd1_KojiAdd.Chk_Kani.IsSelected = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id9", Wd1_KojiAdd.Dtp_Teishutu.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id9", ""))
                    End If
                    scmd.Parameters.Add(New SQLiteParameter("@id10", Wd1_KojiAdd.Cmb_Ttanto.Text))

                    If Wd1_KojiAdd.Dtp_Q1.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id11", Wd1_KojiAdd.Dtp_Q1.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id11", ""))
                    End If

                    If Wd1_KojiAdd.Dtp_A1.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id12", Wd1_KojiAdd.Dtp_A1.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id12", ""))
                    End If

                    scmd.Parameters.Add(New SQLiteParameter("@id13", Wd1_KojiAdd.Txt_Gpath.Text))
                    scmd.Parameters.Add(New SQLiteParameter("@id14", Wd1_KojiAdd.Txt_Tpath.Text))

                    If Wd1_KojiAdd.Dtp_Meeting.SelectedDate.HasValue = True And Wd1_KojiAdd.Dtp_MeetingTime.SelectedTime.HasValue = True Then
                        ' The time text is built the same way as in Edit: from the first space of
                        ' the picker's string, so the stored value is the date, a space and the
                        ' time.
                        Dim startIndex As Integer = Wd1_KojiAdd.Dtp_MeetingTime.SelectedTime.ToString().IndexOf(" "c)
                        'スペース以降の部分を取得して新しい文字列を作成

                        Dim dateStr As String = Wd1_KojiAdd.Dtp_Meeting.SelectedDate.Value.ToShortDateString
                        scmd.Parameters.Add(New SQLiteParameter("@id15", String.Concat(dateStr, "", Wd1_KojiAdd.Dtp_MeetingTime.SelectedTime.ToString.AsSpan(startIndex))))
                    ElseIf Wd1_KojiAdd.Dtp_Meeting.SelectedDate.HasValue = True And Wd1_KojiAdd.Dtp_MeetingTime.SelectedTime.HasValue = False Then
                        scmd.Parameters.Add(New SQLiteParameter("@id15", Wd1_KojiAdd.Dtp_Meeting.SelectedDate.Value.ToShortDateString & " 00:00"))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id15", ""))
                    End If

                    ' As in Edit, the bid and opening dates are read with .Value, so both must be
                    ' set when the dialog returns True.
                    scmd.Parameters.Add(New SQLiteParameter("@id16", Wd1_KojiAdd.Dtp_Bid.SelectedDate.Value.ToShortDateString))
                    scmd.Parameters.Add(New SQLiteParameter("@id17", Wd1_KojiAdd.Dtp_Open.SelectedDate.Value.ToShortDateString))
                    scmd.Parameters.Add(New SQLiteParameter("@id18", Wd1_KojiAdd.Cmb_Stanto.Text))

                    If Wd1_KojiAdd.Dtp_Q2.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id19", Wd1_KojiAdd.Dtp_Q2.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id19", ""))
                    End If

                    If Wd1_KojiAdd.Dtp_A2.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id20", Wd1_KojiAdd.Dtp_A2.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id20", ""))
                    End If

                    If Wd1_KojiAdd.Dtp_Bugakari.SelectedDate.HasValue = True Then
                        scmd.Parameters.Add(New SQLiteParameter("@id21", Wd1_KojiAdd.Dtp_Bugakari.SelectedDate.Value.ToShortDateString))
                    Else
                        scmd.Parameters.Add(New SQLiteParameter("@id21", ""))
                    End If

                    scmd.Parameters.Add(New SQLiteParameter("@id22", Wd1_KojiAdd.Txt_Spath.Text))
                    scmd.Parameters.Add(New SQLiteParameter("@id23", Wd1_KojiAdd.Cmb_Ytanto.Text))

                    Dim num As Decimal
                    ' NumberStyles.Any スタイルの場合、先頭及び末尾の空白は無視され、
                    ' 符号及び通貨記号も使用できますが、小数点及びグループ区切り記号を使用する場合は、
                    ' 先頭の数字に 1 つ以上の 0 が使用されていることが前提となります。
                    ' CurrentCultureは現在のシステムのカルチャ設定に基づいたカルチャ情報を表します。
                    If Decimal.TryParse(Wd1_KojiAdd.Txt_Kingaku.Text, NumberStyles.Any, CultureInfo.CurrentCulture, num) Then
                        ' 変換成功時の処理
                        scmd.Parameters.Add(New SQLiteParameter("@id24", num))
                    Else
                        If Wd1_KojiAdd.Txt_Kingaku.Text = "-" Then
                            scmd.Parameters.Add(New SQLiteParameter("@id24", "-"))
                        Else
                            ' 変換失敗時の処理
                            scmd.Parameters.Add(New SQLiteParameter("@id24", ""))
                        End If
                    End If

                    Dim TrimText As String = Wd1_KojiAdd.Txt_Free.Text.Trim(Chr(13), Chr(10))
                    ' CRLF pairs are folded to "|" after trimming the ends, exactly as in Edit, so
                    ' comments saved by either path share one format.
                    Dim ReplaceText As String = TrimText.Replace(Chr(13) + Chr(10), "|")

                    scmd.Parameters.Add(New SQLiteParameter("@id25", ReplaceText))
                    scmd.Parameters.Add(New SQLiteParameter("@id26", Wd1_KojiAdd.Txt_Map.Text))
                    scmd.Parameters.Add(New SQLiteParameter("@id27", Wd1_KojiAdd.Txt_IdoKeido.Text))

                    ' A copied project always starts with an empty result, whatever the dialog's
                    ' result buttons show.
                    scmd.Parameters.Add(New SQLiteParameter("@id28", ""))

                    scmd.ExecuteNonQuery()
                End Using
                sqcn.Close()
            End Using

            ' The grid and tree refresh the same way as after Edit, so the new row appears without
            ' a manual reload.
            DgView()
            Tv_Koji_MakeAsync()
        End If

    End Sub
    'Googleマップ表示
    Private Sub GooglemapOpen()

        Dim selectedProduct As KojiIndex = DirectCast(Dg_Koji.SelectedItem, KojiIndex)
        ' The panel shows the selected project's name, id and Map text. These are assigned before
        ' the list item switches, so the map view already holds this project's data when it opens.
        Txt_KojiNameMap.Text = selectedProduct.工事件名.ToString
        Lbl_KojiID.Content = selectedProduct.Id.ToString
        Txt_Maps.Text = selectedProduct.Map.ToString

        Lst_Map.IsSelected = True

        ' The map and the coordinates only for a project that has them, so one without can be
        ' brought here to have them set.
        Dim IdoKeido As String = selectedProduct.緯度経度.ToString
        ' The coordinate box is cleared first so an earlier project's coordinates do not stay
        ' visible for a project that has none.
        Txt_IdoKeido.Text = ""
        If IdoKeido <> "" Then
            MapStart(selectedProduct.緯度経度)
            ' The stored value is split on a comma and each part goes through CDbl, so it must be
            ' "latitude,longitude" in a form CDbl can read in the current culture.
            Dim IdoKeidoCSV() As String = IdoKeido.Split(","c)
            Dim latitude As Double = CDbl(IdoKeidoCSV(0))
            Dim longitude As Double = CDbl(IdoKeidoCSV(1))
            ' N6 gives six decimals with group separators. For example, "35.1,139.2" is displayed
            ' as "35.100000 N ,139.200000 E".
            Txt_IdoKeido.Text = String.Format("{0:N6} N ,{1:N6} E", latitude, longitude)
        End If

        ' Only the first LayoutDocumentPane in the dock layout is searched for the browser
        ' document.
        Dim contents = uxDockingManager.Layout.Descendents().OfType(Of LayoutDocumentPane).FirstOrDefault().Children.OfType(Of LayoutDocument)()

        'タイトルを元にLayoutDocumentを検索
        Dim content = contents.FirstOrDefault(Function(d) d.Title = " Browser ")

        ' The document whose Title is exactly " Browser ", including the surrounding spaces, is
        ' made active, which brings the map view to the front.
        uxDockingManager.ActiveContent = content

    End Sub
    ''' <summary>
    ''' Opens the intranet view for the selected project's name in the same browser document the map
    ''' uses.
    ''' </summary>
    Private Sub IntraEigyoOpen()

        Dim selectedProduct As KojiIndex = DirectCast(Dg_Koji.SelectedItem, KojiIndex)

        ' The intranet list item is selected before IntraStart runs and before the browser
        ' document is activated, the same order as GooglemapOpen.
        Lst_Intra.IsSelected = True

        IntraStart(selectedProduct.工事件名)

        Dim contents = uxDockingManager.Layout.Descendents().OfType(Of LayoutDocumentPane).FirstOrDefault().Children.OfType(Of LayoutDocument)()

        'タイトルを元にLayoutDocumentを検索
        Dim content = contents.FirstOrDefault(Function(d) d.Title = " Browser ")

        uxDockingManager.ActiveContent = content

    End Sub

    ''' <summary>
    ''' One handler serves any number of CheckBoxes, because the setting key is the sender's Name. A
    ''' state change is saved only when OpenLoad_flag is 1 and Tgb_flag is 0, so changes made while
    ''' those flags differ are not persisted.
    ''' </summary>
    Private Sub Frozen_Checked(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 Then
            If Tgb_flag = 0 Then
                QsaveXml(CType(sender, CheckBox).Name, "True", "bool")
            End If
        End If
    End Sub
    ''' <summary>
    ''' This is the unchecked counterpart, saving "False" under the same key with the same two flag
    ''' conditions.
    ''' </summary>
    Private Sub Frozen_Unchecked(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 Then
            If Tgb_flag = 0 Then
                QsaveXml(CType(sender, CheckBox).Name, "False", "bool")
            End If
        End If
    End Sub

    ''列のソートを解除
    Private Sub ColumnSortOff()
        ' Clearing the Items SortDescriptions empties the collection the context menu checks, so
        ' remove-sort becomes disabled the next time the menu opens.
        Dg_Koji.Items.SortDescriptions.Clear()
        ' ソートが解除されたことを示すために、列のソート方向をクリアする
        For Each column As DataGridColumn In Dg_Koji.Columns
            ' The columns' SortDirection is reset separately, because clearing the descriptions
            ' does not remove the header arrows.
            column.SortDirection = Nothing
        Next
    End Sub

    ''DataGridで右クリック長押し＆移動でスクロールする処理
    Private Sub DataGrid_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' マウスの右クリックボタンが押された際の処理
        lastPosition = e.GetPosition(Dg_Koji)
        ' Each right or left press restarts a 200 ms timer and records the start point. This timer
        ' runs independently of the drag check in the move handler.
        rightClickTimer.Interval = TimeSpan.FromMilliseconds(200)
        rightClickTimer.Start()
        ' Removed first, so one handler stays attached however often the grid is pressed.
        RemoveHandler rightClickTimer.Tick, AddressOf RightClickTimer_Tick
        AddHandler rightClickTimer.Tick, AddressOf RightClickTimer_Tick
    End Sub

    ''' <summary>
    ''' Drag scrolling works only while the right button is held. Moves with the button up or with
    ''' only the left button pressed fall through untouched.
    ''' </summary>
    Private Sub DataGrid_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.RightButton = MouseButtonState.Pressed Then
            ' マウスの右クリックボタンが押されている状態でドラッグされている場合の処理
            Dim currentPosition = e.GetPosition(Dg_Koji)
            ' delta is the previous point minus the current one. For example, moving from Y=100 to
            ' Y=80 gives delta.Y = 20, and the vertical offset grows by 20.
            Dim delta = lastPosition - currentPosition
            ' Scrolling starts only after a move of more than ScrollThreshold pixels on either
            ' axis. Once isScrolling is set, every later move scrolls.
            If isScrolling OrElse Math.Abs(delta.X) > ScrollThreshold OrElse Math.Abs(delta.Y) > ScrollThreshold Then
                ' Once set, isScrolling keeps every later move scrolling, even under the
                ' threshold, until the button is released.
                isScrolling = True
                Dg_Koji.Cursor = Cursors.ScrollAll
                rightClickTimer.Stop()
                ' In the default DataGrid template, the first visual child is a Border (a
                ' Decorator) whose child is the ScrollViewer. If the template differs, the casts
                ' yield Nothing and no scrolling happens.
                Dim decorator = TryCast(VisualTreeHelper.GetChild(Dg_Koji, 0), Decorator)
                If decorator IsNot Nothing Then
                    Dim scrollViewer = TryCast(decorator.Child, ScrollViewer)
                    If scrollViewer IsNot Nothing Then
                        scrollViewer.ScrollToHorizontalOffset(scrollViewer.HorizontalOffset + delta.X)
                        scrollViewer.ScrollToVerticalOffset(scrollViewer.VerticalOffset + delta.Y)
                    End If
                End If
                ' Updating lastPosition makes each move scroll only by the distance since the
                ' previous move rather than since the press.
                lastPosition = currentPosition
                ' Marking the move handled keeps the drag from reaching the grid's own mouse
                ' handling, such as row selection, while scrolling.
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub DataGrid_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Any release stops the timer and restores the arrow cursor, whether or not a drag
        ' happened.
        rightClickTimer.Stop()
        Dg_Koji.Cursor = Cursors.Arrow
        If isScrolling Then
            isScrolling = False
            ' The release is swallowed only after a drag, so the grid's normal right-button-up
            ' handling does not run at the end of a drag-scroll.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped on its first tick, so it fires at most once per press.
    ''' </summary>
    Private Sub RightClickTimer_Tick(sender As Object, e As EventArgs)
        ' マウスの右クリックボタンが長押しされた際の処理
        rightClickTimer.Stop()
        If isScrolling = False Then
            ' 右クリック長押しによるスクロール中でない場合の処理
        End If
    End Sub

    Private Sub Dg_Koji_LoadingRow(sender As Object, e As DataGridRowEventArgs)
        ' Row headers are one-based and left-padded to five characters. For example, index 0 shows
        ' "    1" and index 12344 shows "12345". The header is set each time a row is realized, so
        ' recycled rows are renumbered.
        e.Row.Header = (e.Row.GetIndex() + 1).ToString().PadLeft(5)
    End Sub

End Class
