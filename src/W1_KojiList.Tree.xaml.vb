' Builds a two-level tree of construction jobs from SQLite and reacts to selections in it.
' Tv_Koji_MakeAsync reads each distinct 発注者 whose 開札日 is after the date filter. For each one it
' runs a second query to collect that 発注者's rows as level-1 children, with an icon chosen from 結果.
' It then fills the shared CTreeViewDatas and hands off to Tv_Koji_Loaded. Tv_SelectedItemChanged
' uses the node's Level to pick a grid query, and for jobs also fills the map panel or starts the
' intra view, depending on the selected tab.
Imports System.Data.SQLite
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Windows.Threading
Imports AvalonDock.Layout
Imports LiveCharts
Imports LiveCharts.Configurations
Imports LiveCharts.Definitions.Charts
Imports LiveCharts.Wpf
Imports Microsoft.Win32

Partial Public Class W1_KojiList
    Inherits System.Windows.Controls.UserControl

#Region "工事ツリー"


    Private Async Sub Tv_Koji_MakeAsync()

        ' The tree is detached and the shared list cleared before rebuilding, so calling this
        ' again replaces the nodes instead of appending duplicate 発注者 entries.
        Me.Tv_Koji.ItemsSource = Nothing
        CTreeViewDatas.Clear()

        Using connection As New SQLiteConnection("Data Source=" & appSettings.DBPath)
            Await connection.OpenAsync()

            Using command = connection.CreateCommand
                ' Top-level nodes follow the order rows come from this reader, which is descending
                ' 発注者.
                command.CommandText = "SELECT DISTINCT 発注者 FROM Table_Koji WHERE 開札日 > @DtpFilter order by 発注者 desc, 開札日 asc"
                command.Parameters.AddWithValue("@DtpFilter", Dtp_Filter.Text)

                Using reader As SQLiteDataReader = Await command.ExecuteReaderAsync

                    While Await reader.ReadAsync

                        Dim CData As New CTreeViewData With {
                            .Name = reader("発注者").ToString,
                            .Icon = "CityVariantOutline",
                            .Level = 0
                        }
                        Dim NewChildren As New List(Of CTreeViewData)

                        ' A second command runs on the same open connection while the outer reader
                        ' is still reading, giving one query per 発注者 with its rows in ascending
                        ' 開札日 order.
                        Using command_H = connection.CreateCommand
                            command_H.CommandText = "SELECT * FROM Table_Koji WHERE 開札日 > @DtpFilter AND 発注者 = @Hacchu order by 発注者 desc, 開札日 asc"
                            command_H.Parameters.AddWithValue("@DtpFilter", Dtp_Filter.Text)
                            command_H.Parameters.AddWithValue("@Hacchu", reader("発注者").ToString)

                            Using Reader_H As SQLiteDataReader = Await command_H.ExecuteReaderAsync

                                While Await Reader_H.ReadAsync

                                    Dim Icon_Result As String = ""

                                    ' Any 結果 mark other than these four leaves Icon_Result at its
                                    ' initial value.
                                    Select Case reader_H("結果").ToString
                                        Case "●"
                                            Icon_Result = "CloseCircle"

                                        Case "◎"
                                            Icon_Result = "MedalOutline"
                                        Case "-"
                                            Icon_Result = "MinusCircle"
                                        Case ""
                                            Icon_Result = "CircleOutline"

                                    End Select

                                    ' Id, Map and 緯度経度 are kept on the child node so the selection
                                    ' handler can fill the map panel without another query.
                                    NewChildren.Add(New CTreeViewData With {
                                    .Icon = Icon_Result,
                                    .Id = reader_H("id"), .Name = reader_H("工事件名").ToString, .Map = reader_H("Map").ToString, .IdoKeido = reader_H("緯度経度").ToString, .Level = 1
                                                                           })

                                End While

                            End Using

                        End Using
                        CData.Children = NewChildren
                        CTreeViewDatas.Add(CData)

                    End While

                End Using

            End Using

            ' Tv_Koji_Loaded runs only after every 発注者 and its children have been added to
            ' CTreeViewDatas.
            Await Me.Dispatcher.InvokeAsync(AddressOf Tv_Koji_Loaded)

        End Using

    End Sub


    '工種ツリー表示
    Private Async Sub Tv_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))

        Dim selectedNode As CTreeViewData

        selectedNode = Tv_Koji.SelectedItem

        ' With nothing selected, the handler does nothing.
        If selectedNode Is Nothing Then

        Else
            If selectedNode.Level = 0 Then
                Dim sel As String = ""

                ' Single quotes are doubled so the values fit inside SQL string literals. The date
                ' filter matches the tree's, so the grid lists the same rows as the node's
                ' children.
                sel = "SELECT * FROM Table_Koji WHERE 開札日 >'" & Dtp_Filter.Text.Replace("'", "''") & "' and 発注者 = '" & selectedNode.Name.ToString.Replace("'", "''") & "' order by 開札日 asc"

                '工事DG表示プロシージャ
                Await DG_Koji_ShowAsync(sel)


            ElseIf selectedNode.Level = 1 Then
                Dim sel As String = ""

                ' Only 工事件名 is matched, so rows from other 発注者 or dates that share the name also
                ' appear.
                sel = "SELECT * FROM Table_Koji WHERE 工事件名 ='" & selectedNode.Name.ToString.Replace("'", "''") & "'"

                '工事DG表示プロシージャ
                Await DG_Koji_ShowAsync(sel)

                If Lst_Map.IsSelected = True Then

                    Txt_KojiNameMap.Text = selectedNode.Name.ToString
                    Lbl_KojiID.Content = selectedNode.Id.ToString
                    Txt_Maps.Text = selectedNode.Map.ToString
                    Txt_IdoKeido.Text = selectedNode.IdoKeido.ToString

                    ' MapStart is called only when the node has coordinates.
                    If selectedNode.IdoKeido.ToString <> "" Then
                        MapStart(selectedNode.IdoKeido)

                    End If

                ElseIf Lst_Intra.IsSelected = True Then

                    IntraStart(selectedNode.Name)

                End If

            End If


        End If

    End Sub

#End Region

End Class
