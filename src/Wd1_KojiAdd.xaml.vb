Imports System.Data.SQLite

''' <summary>
''' New, edit and copy dialog for one Table_Koji row. The caller saves KojiNew (0 new, 1 edit, 2
''' copy) and KojiID to the settings file first; for 1 and 2 that row fills the controls, and the
''' caller writes the controls back when DialogResult is True.
''' </summary>
Public Class Wd1_KojiAdd
    Private appSettings As Settings = Settings.LoadFromXml($"{AppDomain.CurrentDomain.BaseDirectory}\AppSettings\App_settings.config")

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Using conn As New SQLiteConnection("Data Source=" & appSettings.DBPath)
            conn.Open()
            FillChoices(conn, Cmb_Orderer, "発注者")
            FillChoices(conn, Cmb_Nendo, "年度")
            FillChoices(conn, Cmb_Ttanto, "提案担当")
            FillChoices(conn, Cmb_Stanto, "積算担当")
            FillChoices(conn, Cmb_Ytanto, "予算担当")
            If appSettings.KojiNew = "0" Then
                Rbt_Front.IsSelected = True
                Exit Sub
            End If
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT * FROM Table_Koji WHERE id = @id"
                cmd.Parameters.AddWithValue("@id", appSettings.KojiID)
                Using reader = cmd.ExecuteReader()
                    If reader.Read() Then
                        Cmb_Orderer.Text = reader("発注者").ToString
                        Txt_KojiName.Text = reader("工事件名").ToString
                        Cmb_Kibo.Text = reader("規模").ToString
                        Cmb_Nendo.Text = reader("年度").ToString
                        Dtp_Kickoff.SelectedDate = ToDate(reader("Kickoff会議"))
                        Chk_VE.IsSelected = reader("ＶＥ").ToString = "〇"
                        Chk_Sekokeikaku.IsSelected = reader("施計").ToString = "〇"
                        Chk_Kani.IsSelected = reader("簡易").ToString = "〇"
                        Dtp_Teishutu.SelectedDate = ToDate(reader("提案提出"))
                        Cmb_Ttanto.Text = reader("提案担当").ToString
                        Dtp_Q1.SelectedDate = ToDate(reader("質問1"))
                        Dtp_A1.SelectedDate = ToDate(reader("回答1"))
                        Txt_Gpath.Text = reader("フォルダパス0").ToString
                        Txt_Tpath.Text = reader("フォルダパス1").ToString
                        ' A meeting saved without a time carries 00:00, which leaves the time empty.
                        Dim meeting = ToDate(reader("決裁会議"))
                        Dtp_Meeting.SelectedDate = meeting?.Date
                        If meeting.HasValue AndAlso meeting.Value.TimeOfDay <> TimeSpan.Zero Then Dtp_MeetingTime.SelectedTime = meeting
                        Dtp_Bid.SelectedDate = ToDate(reader("入札日"))
                        Dtp_Open.SelectedDate = ToDate(reader("開札日"))
                        Cmb_Stanto.Text = reader("積算担当").ToString
                        Dtp_Q2.SelectedDate = ToDate(reader("質問2"))
                        Dtp_A2.SelectedDate = ToDate(reader("回答2"))
                        Dtp_Bugakari.SelectedDate = ToDate(reader("歩掛資料"))
                        Txt_Spath.Text = reader("フォルダパス2").ToString
                        Cmb_Ytanto.Text = reader("予算担当").ToString
                        Txt_Kingaku.Text = reader("入札金額").ToString
                        Txt_Free.Text = reader("コメント").ToString.Replace("|", vbCrLf)
                        Txt_Map.Text = reader("Map").ToString
                        Txt_IdoKeido.Text = reader("緯度経度").ToString
                        Select Case reader("結果").ToString
                            Case "◎"
                                Rbt_Win.IsSelected = True
                            Case "●"
                                Rbt_Lose.IsSelected = True
                            Case "-"
                                Rbt_Quit.IsSelected = True
                            Case Else
                                Rbt_Front.IsSelected = True
                        End Select
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Offers the values a column already holds in Table_Koji.
    ''' </summary>
    Private Shared Sub FillChoices(conn As SQLiteConnection, box As ComboBox, column As String)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = $"SELECT DISTINCT {column} FROM Table_Koji WHERE {column} <> '' ORDER BY {column}"
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    box.Items.Add(reader(0).ToString)
                End While
            End Using
        End Using
    End Sub

    Private Shared Function ToDate(value As Object) As Date?
        Dim day As Date
        If Date.TryParse(value.ToString, day) Then Return day
        Return Nothing
    End Function

    ''' <summary>
    ''' The callers read the bid and opening dates, and the proposal date when VE, 施計 or 簡易 is
    ''' selected, without a check, so OK closes only when those are chosen.
    ''' </summary>
    Private Sub Btn_OK_Click(sender As Object, e As RoutedEventArgs)
        Dim missing As New List(Of String)
        If Not Dtp_Bid.SelectedDate.HasValue Then missing.Add("入札日")
        If Not Dtp_Open.SelectedDate.HasValue Then missing.Add("開札日")
        If (Chk_VE.IsSelected OrElse Chk_Sekokeikaku.IsSelected OrElse Chk_Kani.IsSelected) AndAlso Not Dtp_Teishutu.SelectedDate.HasValue Then missing.Add("提案提出")
        If missing.Count > 0 Then
            MessageBox.Show(String.Join("、", missing) & " を入力してください。", Title)
        Else
            DialogResult = True
        End If
    End Sub

    Private Sub Btn_Cancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Closing from the title bar also counts as Cancel, since the callers read DialogResult.Value.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As ComponentModel.CancelEventArgs)
        If Not DialogResult.HasValue Then DialogResult = False
    End Sub
End Class
