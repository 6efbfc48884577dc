' Handles the settings panel of a record list backed by SQLite. It builds the period filter for
' queries, fills the two assignee drop-downs, shows and hides groups of columns, picks the date
' cell colours, and stores the double-click action, wheel direction, map choice and auto-reload
' timer. Every setting goes through QsaveXml, which edits one element of the settings file and
' then reloads appSettings through LoadXml, so appSettings always matches the file after a save.
' Most handlers write only when OpenLoad_flag is 1. Tgb_flag stops the column-group methods from
' saving the check states they set.
Imports System.Data.SQLite
Imports System.Net.Http
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text.Json
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Windows.Data
Imports System.IO.Compression
Imports System.Drawing
Imports Drawing = System.Drawing
Imports System.Windows.Controls.Primitives
Imports AutoUpdaterDotNET


Partial Public Class W1_KojiList
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Adds the parameters to cmd and returns the matching WHERE clause, chosen by whichever period
    ''' radio button is selected. The caller must append the result before its ORDER BY, and every
    ''' clause ends with a space so that the join stays valid. If no button is selected, the result
    ''' is a single space, so no filter is applied. BETWEEN includes both end days, which are bound
    ''' as the date pickers' text.
    ''' </summary>
    Private Function KikanWhere(cmd As SQLiteCommand) As String
        If Rbt_Kaisatsu.IsSelected = True Then
            cmd.Parameters.AddWithValue("@StartDay", Dtp_StartDay.Text)
            cmd.Parameters.AddWithValue("@EndDay", Dtp_EndDay.Text)
            Return " WHERE 開札日 BETWEEN @StartDay AND @EndDay "
        ElseIf Rbt_Nendo.IsSelected = True Then
            cmd.Parameters.AddWithValue("@Nendo", Cmb_Nendo.Text)
            Return " WHERE 年度 = @Nendo "
        ElseIf Rbt_Nashi.IsSelected = True Then
            ' The lower bound is the year-1000 date turned into text by CStr, so this branch keeps
            ' rows whose 開札日 compares as greater than that text.
            cmd.Parameters.AddWithValue("@MinDay", CStr(New DateTime(1000, 1, 1)))
            Return " WHERE 開札日 > @MinDay "
        End If
        Return " "
    End Function

    Private Sub Cmb_Stanto_DropDown()
        NullFlag = 1
        Cmb_Stanto.Items.Clear()
        Dim reader As SQLiteDataReader
        Using conn As New SQLiteConnection("Data Source=" & appSettings.DBPath)
            conn.Open()
            Using cmd As SQLiteCommand = conn.CreateCommand
                ' KikanWhere must run before ExecuteReader because it also adds the parameters
                ' that its clause refers to.
                cmd.CommandText = "SELECT DISTINCT 積算担当 FROM Table_Koji " & KikanWhere(cmd) & "order by 積算担当 asc"
                reader = cmd.ExecuteReader()
                Using reader
                    Do While reader.Read()

                        ' Only values that contain "・" add anything, and values without it are
                        ' skipped. The value is split at the first "・": "A・B" gives "A" and "B",
                        ' while "A・B・C" gives "A" and "B・C". DISTINCT works on whole strings, so
                        ' the Contains checks remove names repeated across different pairs. Items
                        ' keep the order of the sorted full values, not an alphabetical order of
                        ' the names themselves.
                        If 0 <= reader.Item("積算担当").IndexOf("・") Then
                            Dim index As Integer = reader.Item("積算担当").IndexOf("・")
                            Dim str1 As String = reader.Item("積算担当").Substring(0, index)
                            Dim str2 As String = reader.Item("積算担当").Substring(index + 1)

                            If Cmb_Stanto.Items.Contains(str1) = False Then Cmb_Stanto.Items.Add(str1)
                            If Cmb_Stanto.Items.Contains(str2) = False Then Cmb_Stanto.Items.Add(str2)

                        End If
                    Loop
                End Using
                cmd.Dispose()
            End Using
            conn.Close()
            conn.Dispose()
        End Using
        NullFlag = 0
    End Sub

    Private Sub Cmb_Ytanto_DropDown()
        NullFlag = 1
        Cmb_Ytanto.Items.Clear()
        Dim reader As SQLiteDataReader
        Using conn As New SQLiteConnection("Data Source=" & appSettings.DBPath)
            conn.Open()
            Using cmd As SQLiteCommand = conn.CreateCommand
                cmd.CommandText = "SELECT DISTINCT 予算担当 FROM Table_Koji " & KikanWhere(cmd) & "order by 予算担当 asc"
                reader = cmd.ExecuteReader()
                Using reader
                    Do While reader.Read()
                        ' Empty assignee strings are left out. DISTINCT with ORDER BY already
                        ' gives a sorted list with no repeats.
                        If Not reader.Item("予算担当") = "" Then
                            Cmb_Ytanto.Items.Add(reader.Item("予算担当"))
                        End If
                    Loop
                End Using
                cmd.Dispose()
            End Using
            conn.Close()
            conn.Dispose()
        End Using
        NullFlag = 0
    End Sub

    Private Sub Txt_KojiNameKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Pressing Enter with an empty name box does not run a search.
            If Not Txt_KojiName.Text = "" Then
                SearchResult()
            End If
        End If
    End Sub

    Private Sub ItemVisibleChecked(sender As Object, e As RoutedEventArgs)
        ' The key saved is the toggle button's own Name, so each button name must match an element
        ' under the settings root. Otherwise QsaveXml finds no element.
        If OpenLoad_flag = 1 AndAlso Tgb_flag = 0 Then QsaveXml(CType(sender, ToggleButton).Name, True, "bool")
    End Sub

    Private Sub ItemVisibleUnchecked(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 AndAlso Tgb_flag = 0 Then QsaveXml(CType(sender, ToggleButton).Name, False, "bool")
    End Sub

    ''' <summary>
    ''' Restores each column toggle from its saved preference. Tgb_flag is 1 while the buttons are
    ''' set, so their Checked/Unchecked handlers do not write these programmatic changes back.
    ''' </summary>
    Private Sub TeianIkkastu_ON()
        If OpenLoad_flag = 1 Then
            Tgb_flag = 1
            Tgb_Kickoff.IsChecked = appSettings.Tgb_Kickoff
            Tgb_TSyubetsu.IsChecked = appSettings.Tgb_TSyubetsu
            Tgb_Q1.IsChecked = appSettings.Tgb_Q1
            Tgb_A1.IsChecked = appSettings.Tgb_A1
            Tgb_TTeisyutsu.IsChecked = appSettings.Tgb_TTeisyutsu
            Tgb_TTanto.IsChecked = appSettings.Tgb_TTanto
            Tgb_flag = 0
        End If
    End Sub

    ''' <summary>
    ''' Hides the whole group without saving, because Tgb_flag blocks the handlers. The stored
    ''' per-column choices stay in place for TeianIkkastu_ON to restore. Unlike the ON method, this
    ''' runs even before loading finishes.
    ''' </summary>
    Private Sub TeianIkkastu_OFF()
        Tgb_flag = 1
        Tgb_Kickoff.IsChecked = False
        Tgb_TSyubetsu.IsChecked = False
        Tgb_Q1.IsChecked = False
        Tgb_A1.IsChecked = False
        Tgb_TTeisyutsu.IsChecked = False
        Tgb_TTanto.IsChecked = False
        Tgb_flag = 0
    End Sub

    ''' <summary>
    ''' Does the same as TeianIkkastu_ON for the nine estimate-side column toggles.
    ''' </summary>
    Private Sub SekisanIkkatsu_ON()
        If OpenLoad_flag = 1 Then
            Tgb_flag = 1
            Tgb_Kessai.IsChecked = appSettings.Tgb_Kessai
            Tgb_Nyusatsu.IsChecked = appSettings.Tgb_Nyusatsu
            Tgb_Kaisatsu.IsChecked = appSettings.Tgb_Kaisatsu
            Tgb_Q2.IsChecked = appSettings.Tgb_Q2
            Tgb_A2.IsChecked = appSettings.Tgb_A2
            Tgb_Bugakari.IsChecked = appSettings.Tgb_Bugakari
            Tgb_STanto.IsChecked = appSettings.Tgb_STanto
            Tgb_YTanto.IsChecked = appSettings.Tgb_YTanto
            Tgb_Kingaku.IsChecked = appSettings.Tgb_Kingaku
            Tgb_flag = 0
        End If
    End Sub

    Private Sub SekisanIkkatsu_OFF()
        Tgb_flag = 1
        Tgb_Kessai.IsChecked = False
        Tgb_Nyusatsu.IsChecked = False
        Tgb_Kaisatsu.IsChecked = False
        Tgb_Q2.IsChecked = False
        Tgb_A2.IsChecked = False
        Tgb_Bugakari.IsChecked = False
        Tgb_STanto.IsChecked = False
        Tgb_YTanto.IsChecked = False
        Tgb_Kingaku.IsChecked = False
        Tgb_flag = 0
    End Sub

    ''' <summary>
    ''' Loads the clicked swatch's stored HTML colour into the picker and records in Cp_flag which
    ''' of the three settings ColorOK must write. A Border with any other name leaves Cp_flag and
    ''' the picker colour unchanged. The popup then opens anchored to that Border.
    ''' </summary>
    Private Sub ColorPick_Show(sender As Object, e As MouseButtonEventArgs)
        Select Case CType(sender, Border).Name
            Case "Cp_Today"
                MaterialDesignThemes.Wpf.HintAssist.SetHint(Txt_ColorPicker, "日付が「今日」のセル色")
                Dim srcColor As Drawing.Color = ColorTranslator.FromHtml(appSettings.TodayColor)
                Dim sourceColor = System.Windows.Media.Color.FromArgb(srcColor.A, srcColor.R, srcColor.G, srcColor.B)
                ColorPicker.Color = sourceColor
                Cp_flag = 0
            Case "Cp_Yesterday"
                MaterialDesignThemes.Wpf.HintAssist.SetHint(Txt_ColorPicker, "日付が「過去」のセル色")
                Dim srcColor As Drawing.Color = ColorTranslator.FromHtml(appSettings.YesterdayColor)
                Dim sourceColor = System.Windows.Media.Color.FromArgb(srcColor.A, srcColor.R, srcColor.G, srcColor.B)
                ColorPicker.Color = sourceColor
                Cp_flag = 1
            Case "Cp_Soon"
                MaterialDesignThemes.Wpf.HintAssist.SetHint(Txt_ColorPicker, "日付が「まもなく」のセル色")
                Dim srcColor As Drawing.Color = ColorTranslator.FromHtml(appSettings.SoonColor)
                Dim sourceColor = System.Windows.Media.Color.FromArgb(srcColor.A, srcColor.R, srcColor.G, srcColor.B)
                ColorPicker.Color = sourceColor
                Cp_flag = 2
        End Select
        ColorPick.PlacementTarget = TryCast(sender, Border)
        ColorPick.IsOpen = True
        Txt_ColorPicker.Focus()
    End Sub

    Private Sub ColorOK(sender As Object, e As RoutedEventArgs)
        Select Case Cp_flag
            Case 0
                Cp_Today.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(ColorPicker.Color.A, ColorPicker.Color.R, ColorPicker.Color.G, ColorPicker.Color.B))

                Dim setColor As Drawing.Color = Drawing.Color.FromArgb(ColorPicker.Color.A, ColorPicker.Color.R, ColorPicker.Color.G, ColorPicker.Color.B)
                ' The saved string keeps only red, green and blue. For example, R=255, G=128, B=0
                ' gives "#FF8000". Alpha changes the swatch background at once, but it is not
                ' stored, so the colour reads back as opaque.
                Dim str As String = String.Format("#{0:X2}{1:X2}{2:X2}", setColor.R, setColor.G, setColor.B)
                QsaveXml("TodayColor", str, "str")
            Case 1
                Cp_Yesterday.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(ColorPicker.Color.A, ColorPicker.Color.R, ColorPicker.Color.G, ColorPicker.Color.B))
                Dim setColor As Drawing.Color = Drawing.Color.FromArgb(ColorPicker.Color.A, ColorPicker.Color.R, ColorPicker.Color.G, ColorPicker.Color.B)
                Dim str As String = String.Format("#{0:X2}{1:X2}{2:X2}", setColor.R, setColor.G, setColor.B)
                QsaveXml("YesterdayColor", str, "str")
            Case 2
                Cp_Soon.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(ColorPicker.Color.A, ColorPicker.Color.R, ColorPicker.Color.G, ColorPicker.Color.B))
                Dim setColor As Drawing.Color = Drawing.Color.FromArgb(ColorPicker.Color.A, ColorPicker.Color.R, ColorPicker.Color.G, ColorPicker.Color.B)
                Dim str As String = String.Format("#{0:X2}{1:X2}{2:X2}", setColor.R, setColor.G, setColor.B)
                QsaveXml("SoonColor", str, "str")
        End Select
        ColorPick.IsOpen = False
        ' Refreshing the grid's default view makes the rows be evaluated again after QsaveXml has
        ' reloaded appSettings with the new colour.
        Dim CView As ICollectionView = CollectionViewSource.GetDefaultView(Dg_Koji.ItemsSource)
        CView.Refresh()
    End Sub

    Private Sub SoondaysTextChanged(sender As Object, e As TextChangedEventArgs)
        ' An emptied box, or text that is not a whole number in the Int32 range, is not saved, so
        ' the previous SoonDays value stays in the file.
        If Integer.TryParse(Txt_Soondays.Text, Nothing) Then
            ' After a valid number is saved, DgView runs again so the grid reflects the new day
            ' count.
            If OpenLoad_flag = 1 Then
                QsaveXml("SoonDays", Txt_Soondays.Text, "int")
                DgView()
            End If
        End If
    End Sub

    Private Sub TextBoxPrice_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Input is rejected unless the entered text contains at least one digit, which blocks
        ' non-digit keys typed one character at a time.
        e.Handled = Not (New Regex("[0-9]").IsMatch(e.Text))
    End Sub

    Private Sub TextBoxPrice_PreviewExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        ' Paste is cancelled so that clipboard text cannot get past the digit filter above.
        If e.Command Is ApplicationCommands.[Paste] Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Each radio button is stored as a code string from "0" to "4" under the Dclick key.
    ''' </summary>
    Private Sub DclickSelect(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 Then
            Select Case CType(sender, RadioButton).Name
                Case "Dclick_Edit"
                    QsaveXml("Dclick", "0", "str")
                Case "Dclick_Kokoku"
                    QsaveXml("Dclick", "1", "str")
                Case "Dclick_Teian"
                    QsaveXml("Dclick", "2", "str")
                Case "Dclick_Sekisan"
                    QsaveXml("Dclick", "3", "str")
                Case "Dclick_KojiInfo"
                    QsaveXml("Dclick", "4", "str")
            End Select
        End If
    End Sub

    Private Sub DMouseExpaOpen()
        ' Any stored value other than "Vertical", including an empty or unknown one, selects the
        ' horizontal button.
        If appSettings.DMouseWheel = "Vertical" Then DMouseW_V.IsChecked = True Else DMouseW_H.IsChecked = True
    End Sub

    Private Sub DMouseWSelect(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 Then
            Select Case CType(sender, RadioButton).Name
                Case "DMouseW_V"
                    QsaveXml("DMouseWheel", "Vertical", "str")
                Case "DMouseW_H"
                    QsaveXml("DMouseWheel", "Horizontal", "str")
                ' The second pair of buttons writes the same two values as the first pair.
                Case "DMouseW_V2"
                    QsaveXml("DMouseWheel", "Vertical", "str")
                Case "DMouseW_H2"
                    QsaveXml("DMouseWheel", "Horizontal", "str")
            End Select
        End If
    End Sub

    Private Sub DBAutoReload_ON()
        ' Starts reloading every ten minutes and records that auto-reload is on.
        SetupTimer(10)
        QsaveXml("AutoReLoad", True, "bool")
    End Sub

    Private Sub DBAutoReload_OFF()
        ' False is saved only when a timer exists. If auto-reload was never started in this
        ' session, the stored setting stays as it was.
        If timer IsNot Nothing Then
            timer.Stop()
            QsaveXml("AutoReLoad", False, "bool")
        End If
    End Sub

    Private Sub SetupTimer(minutes As Integer)
        ' The interval is in minutes, so SetupTimer(10) reloads every ten minutes. Background
        ' priority puts the reload behind input and rendering work. Each call creates a new timer
        ' and Tick handler, kept in the timer field so that DBAutoReload_OFF can stop it.
        timer = New DispatcherTimer(DispatcherPriority.Background) With {.Interval = TimeSpan.FromMinutes(minutes)}
        AddHandler timer.Tick, Sub()
                                   DgView()
                               End Sub
        timer.Start()
        ' Each call adds another Unloaded handler. The handler reads the timer field when the
        ' control unloads, so it stops whichever timer the field holds at that moment.
        AddHandler Unloaded, Sub()
                                 timer.Stop()
                             End Sub
    End Sub

    Private Sub MapProviderSelect(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 Then
            Select Case CType(sender, RadioButton).Name
                Case "Rbt_MapProvider0"
                    QsaveXml("MapProvider", "0", "str")
                Case "Rbt_MapProvider1"
                    QsaveXml("MapProvider", "1", "str")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Writes the whole appSettings object, replacing the file, as UTF-8 without a byte-order mark.
    ''' </summary>
    Private Sub SaveXml()
        Dim serializer As New XmlSerializer(GetType(Settings))
        Using writer As New StreamWriter(fileName, False, New UTF8Encoding(False))
            serializer.Serialize(writer, appSettings)
            writer.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Loads the file, finds the root child named Keys and stores val as the type named by kata.
    ''' Integer.Parse and Boolean.Parse throw on text that does not fit, so nothing is saved in that
    ''' case. Boolean values passed in become "True"/"False" text, which Boolean.Parse accepts, and
    ''' SetValue writes them as "true"/"false" for XmlSerializer to read. Any other kata saves the
    ''' file unchanged.
    ''' </summary>
    Private Sub QsaveXml(Keys As String, val As String, kata As String)
        Dim xDoc = Xml.Linq.XDocument.Load(fileName)
        Dim elem = xDoc.Root.Element(Keys)
        If kata = "str" Then
            elem.SetValue(val)
        ElseIf kata = "int" Then
            Dim int As Integer = Integer.Parse(val)
            elem.SetValue(int)
        ElseIf kata = "bool" Then
            Dim b As [Boolean] = [Boolean].Parse(val)
            elem.SetValue(b)
        End If
        xDoc.Save(fileName)

        ' Reloading keeps appSettings in step with the element just edited, which callers such as
        ' ColorOK depend on.
        LoadXml()
    End Sub

    ''' <summary>
    ''' Replaces appSettings with a new deserialized instance. If the file does not exist, the
    ''' current appSettings is written out so that later QsaveXml calls have a file to edit.
    ''' </summary>
    Private Sub LoadXml()
        If File.Exists(fileName) Then
            Dim serializer As New XmlSerializer(GetType(Settings))
            Using reader As New StreamReader(fileName, New UTF8Encoding(False))
                appSettings = DirectCast(serializer.Deserialize(reader), Settings)
                reader.Close()
            End Using
        Else
            '初回時に読み込もうとしてファイルがない場合は作る
            SaveXml()
        End If
    End Sub
    ''' <summary>
    ''' The dock layout is written only after loading has finished (OpenLoad_flag = 1). That is why
    ''' LoadLayout's fallback creates no file while the control is still loading.
    ''' </summary>
    Private Sub SaveLayout()
        If OpenLoad_flag = 1 Then
            Using writer = New StreamWriter(LayoutFile)
                Dim serializer As New AvalonDock.Layout.Serialization.XmlLayoutSerializer(uxDockingManager)
                serializer.Serialize(writer)
            End Using
        End If
    End Sub

    Private Sub LoadLayout()
        If File.Exists(LayoutFile) Then
            Using reader = New StreamReader(LayoutFile)
                Dim serializer As New AvalonDock.Layout.Serialization.XmlLayoutSerializer(uxDockingManager)
                ' Rebuilds the panes of uxDockingManager from the saved XML layout.
                serializer.Deserialize(reader)
            End Using
        Else
            SaveLayout()
        End If
    End Sub

End Class
