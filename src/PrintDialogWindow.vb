' Lays out rows of KojiIndex as a paged A4 table, shows the pages as a zoomable preview and prints
' them to a chosen printer. The constructor fills the printer list. Window_Loaded reads saved
' settings from an XML file into Apps, copies them into the controls, sets OpenLoad_flag and calls
' UpdatePreview. UpdatePreview draws each page into a DrawingVisual in PageVisuals, then calls
' UpdateFooter to redraw headers and footers with the final page count. DisplayPage, the wheel,
' drag and fit handlers show one page at a time through a VisualBrush scaled by zoomFactor.
' Settings handlers write one value with QsaveXml, which reloads Apps, and then rebuild the
' preview.
Imports System.Collections.ObjectModel
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Xps

''' <summary>
''' PageVisuals, pageWidth, pageHeight and CurrentPageIndex are the state that layout, preview and
''' printing share; each settings change rebuilds PageVisuals from DataGridContent and Columns.
''' </summary>
Public Class PrintDialogWindow
    ''' <summary>
    ''' Each item becomes one table row, drawn in the order the collection enumerates.
    ''' </summary>
    Public Property DataGridContent As ObservableCollection(Of KojiIndex)
    ''' <summary>
    ''' List order sets the left-to-right column order. Width is used only as a share of the sum
    ''' over all columns, hidden ones included.
    ''' </summary>
    Public Property Columns As List(Of ColumnInfo)
    ''' <summary>
    ''' Replaced as a whole by LoadXml after every save, so reads always see what was last written
    ''' to the file.
    ''' </summary>
    Private Apps As New Settings
    ''' <summary>
    ''' Settings file next to the executable. QsaveXml writes it from Apps when it is missing, and
    ''' expects the element being written to exist.
    ''' </summary>
    Private fileName As String = $"{AppDomain.CurrentDomain.BaseDirectory}\AppSettings\App_settings.config"

    ''' <summary>
    ''' One visual per page. UpdatePreview rebuilds the list, UpdateFooter replaces every entry, and
    ''' DisplayPage and PrintButton_Click read it.
    ''' </summary>
    Private PageVisuals As New List(Of DrawingVisual)()
    ''' <summary>
    ''' Zero-based; the page box shows it plus one.
    ''' </summary>
    Private CurrentPageIndex As Integer = 0
    Private ColumnWidths As New List(Of Double)()
    ''' <summary>
    ''' Stays 0 until Window_Loaded has copied the settings into the controls; the change handlers
    ''' act only at 1, so filling the controls during load neither saves nor rebuilds.
    ''' </summary>
    Dim OpenLoad_flag As Integer = 0

    ''' <summary>
    ''' Page size in device-independent units at 96 per inch, set by UpdatePreview; portrait A4
    ''' width is 210 / 25.4 * 96 ≈ 793.7.
    ''' </summary>
    Private pageWidth As Double
    Private pageHeight As Double

    Private pageCount As Integer
    Private document As New FixedDocument()
    ''' <summary>
    ''' Scale of the preview frame relative to the page size; 1.0 shows the page at its native size.
    ''' </summary>
    Private zoomFactor As Double = 1.0
    ''' <summary>
    ''' Drag-to-pan state: set on left button down, read on each mouse move, cleared on button up.
    ''' </summary>
    Private isDragging As Boolean = False
    Private lastMousePosition As Point

    ''' <summary>
    ''' Keeps references to the caller's rows and columns; the preview is not built here but in
    ''' Window_Loaded.
    ''' </summary>
    Public Sub New(data As ObservableCollection(Of KojiIndex), columns As List(Of ColumnInfo))
        InitializeComponent()
        Me.DataGridContent = data
        Me.Columns = columns

        ' システム上のプリンターをComboBoxに追加
        Using printing As New System.Printing.PrintServer(), printQueues As PrintQueueCollection = printing.GetPrintQueues()
            For Each printQueue In printQueues
                PrinterComboBox.Items.Add(printQueue.Name)
            Next
        End Using

        ' デフォルトで最初のプリンターを選択
        If PrinterComboBox.Items.Count > 0 Then
            PrinterComboBox.SelectedIndex = 0
        End If

    End Sub


    ''' <summary>
    ''' Order matters: settings are loaded before they are pushed into the controls, and the flag is
    ''' set only afterwards, so the one UpdatePreview at the end builds the first preview.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)


        LoadXml()
        ' True means landscape: Rbt_Yoko is the landscape button and Rbt_Tate the portrait one.
        If Apps.PDFRotate = True Then
            Rbt_Yoko.IsChecked = True
        Else
            Rbt_Tate.IsChecked = True
        End If
        Nud_Margin.Value = Apps.PDFMargin
        Cmb_Font.Text = Apps.PDFTableFont
        Nud_FontSize.Value = Apps.PDFTableFontSize
        Txt_Header.Text = Apps.PDFHeaderText
        Txt_Footer.Text = Apps.PDFFooterText

        OpenLoad_flag = 1
        UpdatePreview()

    End Sub
    ''' <summary>
    ''' Other settings are saved as soon as they change; the header and footer text boxes are saved
    ''' only here, at the default buttons, and nowhere else.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' ウィンドウが閉じられる時にヘッダーとフッターを保存

        QsaveXml("PDFHeaderText", Txt_Header.Text, "str")
        QsaveXml("PDFFooterText", Txt_Footer.Text, "str")
    End Sub

    ''' <summary>
    ''' Measures the page from Apps, then flows the rows top-down. A new page gets a white
    ''' background, a light gray frame, its header and footer, and the column header row with a rule
    ''' below it. Each row's cells are wrapped and drawn, then the row's vertical borders and bottom
    ''' rule are drawn.
    ''' </summary>
    Private Sub UpdatePreview()
        PageVisuals.Clear()
        ' pageCount stays 0 while pages are built. The real total is set after the loop, and
        ' UpdateFooter then redraws the footers and headers with it.
        pageCount = 0

        Dim Header As String = Txt_Header.Text
        Dim Footer As String = Txt_Footer.Text


        Dim dpi = 96.0 ' 標準的なスクリーンDPI

        ' Millimetres become units as mm / 25.4 * dpi; landscape A4 is about 1122.5 wide by 793.7
        ' high.
        If Apps.PDFRotate = False Then
            ' Portrait mode (A4)
            pageWidth = 210 / 25.4 * dpi ' A4 width in inches (210 mm)
            pageHeight = 297 / 25.4 * dpi ' A4 height in inches (297 mm)
        ElseIf Apps.PDFRotate = True Then
            ' Landscape mode (A4)
            pageWidth = 297 / 25.4 * dpi ' A4 height in inches (297 mm)
            pageHeight = 210 / 25.4 * dpi ' A4 width in inches (210 mm)
        End If
        ' A 10 mm margin gives 10 * 96 / 25.4 ≈ 37.8 units.
        Dim margin = Apps.PDFMargin * dpi / 25.4
        Dim rowPadding = 6 * dpi / 96 ' 行の内容の余白
        ' At font size 10 the base row is 10 * 2 + 6 = 26 units high; rows only grow from this.
        Dim rowHeight = Apps.PDFTableFontSize * 2 * dpi / 96 + rowPadding ' 行の高さ（フォントサイズに基づく）
        Dim headerMargin = 0.0

        Dim titleHeight = 0.0
        If Not String.IsNullOrEmpty(Header) Then
            ' At font size 10 the title band is 10 * 1.2 * 1.5 = 18 units, plus a 10-unit gap
            ' below it; an empty header reserves neither.
            titleHeight = Apps.PDFTableFontSize * 1.2 * dpi / 96 * 1.5 ' Header font size adjusted
            headerMargin = 10 * dpi / 96 ' Header margin (10px)
        End If

        Dim footerHeight = 0.0

        If Not String.IsNullOrEmpty(Footer) Then
            ' Same band height as the title but with no gap; an empty footer reserves no space.
            footerHeight = Apps.PDFTableFontSize * 1.2 * dpi / 96 * 1.5 ' Footer font size adjusted
        End If

        Dim availableWidth = pageWidth - 2 * margin
        ' The table area height, which includes the column header row as well as the data rows.
        Dim availableHeight = pageHeight - 2 * margin - titleHeight - footerHeight - headerMargin

        Dim startX = margin
        Dim tableStartY = margin + titleHeight + headerMargin

        Dim currentPageVisual As DrawingVisual = Nothing
        Dim currentContext As DrawingContext = Nothing
        ' Ratios sum to 1 over all columns. Widths 100, 50 and 50 on portrait A4 with a 10 mm
        ' margin (available width about 718) give cells of about 359, 179.5 and 179.5.
        Dim totalColumnWidth As Double = Columns.Sum(Function(c) c.Width)
        Dim columnWidthRatios As New List(Of Double)
        For Each column As ColumnInfo In Columns
            columnWidthRatios.Add(column.Width / totalColumnWidth)
        Next

        ' With no items no page is created, pageCount ends at 0, and DisplayPage leaves the
        ' preview unchanged.
        For Each item In DataGridContent
            Dim currentRowHeight As Double = rowHeight
            Dim currentX = startX
            ' A page starts before the first row and whenever a single-line row would cross the
            ' bottom of the table area, which starts below the title and its gap. A row that grows
            ' by wrapping is measured only after its cells are drawn.
            If currentPageVisual Is Nothing OrElse tableStartY + currentRowHeight > margin + titleHeight + headerMargin + availableHeight Then
                ' 新しいページを作成
                If currentContext IsNot Nothing Then
                    ' Closing the context commits the finished page's drawing to its visual before
                    ' the next page's context is opened.
                    currentContext.Close()
                    currentContext = Nothing
                End If

                currentPageVisual = New DrawingVisual()
                PageVisuals.Add(currentPageVisual)
                currentContext = currentPageVisual.RenderOpen()

                ' 白い背景を描画
                currentContext.DrawRectangle(Brushes.White, Nothing, New Rect(0, 0, pageWidth, pageHeight))

                ' ページの枠線を描画
                Dim pagePen As New Pen(New SolidColorBrush(Colors.LightGray), 1)
                currentContext.DrawRectangle(Nothing, pagePen, New Rect(0, 0, pageWidth, pageHeight))

                ' ヘッダーを描画
                If Not String.IsNullOrEmpty(Header) Then
                    ' PageVisuals.Count is now the one-based number of the page just added.
                    DrawHeaderFooter(currentContext, Header, startX, margin, pageWidth, dpi, True, PageVisuals.Count, pageCount)
                End If

                ' フッターを描画
                If Not String.IsNullOrEmpty(Footer) Then
                    ' The y passed is the bottom margin line; DrawHeaderFooter lifts footer text
                    ' by its own height so that it sits above the line.
                    DrawHeaderFooter(currentContext, Footer, startX, pageHeight - margin, pageWidth, dpi, False, PageVisuals.Count, pageCount)
                End If

                startX = margin
                tableStartY = margin + titleHeight + headerMargin
                currentX = startX

                ' The column header row uses the same height as a base data row, and tableStartY
                ' is moved past it so that the first item starts below it.
                DrawHeaders(currentContext, startX, tableStartY, dpi, margin, rowHeight, columnWidthRatios, availableWidth, pageWidth)
                tableStartY += rowHeight

                ' ヘッダーの区切り線を描画
                Dim headerLinePen As New Pen(Brushes.Black, 0.5)
                currentContext.DrawLine(headerLinePen, New Point(margin, tableStartY), New Point(pageWidth - margin, tableStartY))

            End If

            ' 各行を描画
            Dim textTypeface As New Typeface(New FontFamily(Apps.PDFTableFont), FontStyles.Normal, FontWeights.Normal, FontStretches.Normal)
            Dim textBrush As New SolidColorBrush(Colors.Black)
            ' The font size is used as given at 96 dpi; the dpi factor is 1 here.
            Dim fontSize As Double = Apps.PDFTableFontSize * dpi / 96

            For i = 0 To Columns.Count - 1
                Dim column = Columns(i)
                If column.IsVisible Then
                    Dim propertyValue = GetColumnValue(item, column.PropertyName)
                    Dim columnWidth = columnWidthRatios(i) * availableWidth
                    ' The wrap width leaves rowPadding on both sides, matching the left inset used
                    ' when the lines are drawn.
                    Dim wrappedText As List(Of String) = WrapText(propertyValue, columnWidth - 2 * rowPadding, textTypeface, fontSize, dpi)

                    ' totalTextHeight is measured first so the block can be centred; linesHeight
                    ' accumulates while drawing and sets how far the row grows.
                    Dim linesHeight As Double = 0
                    Dim totalTextHeight As Double = 0
                    For Each line In wrappedText
                        Dim formattedText As New FormattedText(line, System.Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, textTypeface, fontSize, textBrush, dpi)
                        totalTextHeight += formattedText.Height
                    Next
                    ' Lines are centred within the row height known so far; text taller than that
                    ' starts at the row top, and the row grows below.
                    Dim textY = tableStartY + Math.Max(0, (currentRowHeight - totalTextHeight) / 2)
                    For Each line In wrappedText
                        Dim formattedText As New FormattedText(line, System.Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, textTypeface, fontSize, textBrush, dpi)
                        currentContext.DrawText(formattedText, New Point(currentX + rowPadding, textY))
                        textY += formattedText.Height
                        linesHeight += formattedText.Height
                    Next
                    ' The row takes the tallest cell so far. Three wrapped lines of about 13.3
                    ' units in a 26-unit row make it about 40; cells drawn earlier keep their
                    ' first centring.
                    currentRowHeight = Math.Max(currentRowHeight, linesHeight)
                    currentX += columnWidth
                End If
            Next

            ' 列の境界線を描画
            Dim borderX = startX
            ' Stops one column short, so no border follows the last column. The outer left and
            ' right edges get no vertical line. Hidden columns take no width, as in the cells and
            ' headers.
            For i = 0 To Columns.Count - 2 ' 最後の列の境界線は描画しない
                If Columns(i).IsVisible Then
                    Dim borderWidth = columnWidthRatios(i) * availableWidth
                    Dim borderPen As New Pen(Brushes.Black, 0.5) ' 黒い境界線

                    ' 垂直方向の境界線を描画
                    currentContext.DrawLine(borderPen, New Point(borderX + borderWidth, tableStartY), New Point(borderX + borderWidth, tableStartY + currentRowHeight))
                    borderX += borderWidth
                End If
            Next

            ' 行の下部に罫線を描画
            Dim rowBorderPen As New Pen(Brushes.Black, 0.5) ' 黒い境界線
            ' The rule runs from margin to margin, across the whole table width.
            currentContext.DrawLine(rowBorderPen, New Point(margin, tableStartY + currentRowHeight), New Point(pageWidth - margin, tableStartY + currentRowHeight))


            tableStartY += currentRowHeight
            startX = margin
        Next

        ' 現在のページコンテキストを閉じる
        If currentContext IsNot Nothing Then
            currentContext.Close()
            currentContext = Nothing
        End If

        ' ページ数を更新
        pageCount = PageVisuals.Count
        ' Keeps the current page valid when the count shrinks: on page 5 of 5, a rebuild to 3
        ' pages moves to index 2, and 0 pages gives index 0.
        If CurrentPageIndex > pageCount - 1 Then
            CurrentPageIndex = Math.Max(pageCount - 1, 0)
        End If
        Txt_AllPage.Text = pageCount.ToString()
        Txt_CurrentPage.Text = (CurrentPageIndex + 1).ToString()
        DisplayPage(CurrentPageIndex)

        ' Every rebuild resets the zoom so that the whole page fits the viewer.
        FitButton()
        ' Runs after pageCount is final, so {TotalPages} and page numbers in the footer and
        ' header are correct.
        UpdateFooter(Txt_Footer.Text)
    End Sub
    ''' <summary>
    ''' Builds lines one character at a time, measuring the growing line. When it becomes wider than
    ''' maxWidth, the line without the new character is kept and the character starts the next line.
    ''' If "abcd" measures 52 against a width of 50, "abc" is emitted and "d" carries on. Words are
    ''' not kept whole; empty text returns no lines.
    ''' </summary>
    Private Function WrapText(text As String, maxWidth As Double, font As Typeface, fontSize As Double, dpi As Double) As List(Of String)
        Dim wrappedText As New List(Of String)()
        Dim currentLine As String = ""

        For Each character In text
            currentLine &= character
            Dim formattedText As New FormattedText(currentLine, Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, font, fontSize, Brushes.Black, dpi)
            If formattedText.Width > maxWidth Then
                wrappedText.Add(currentLine.Substring(0, currentLine.Length - 1))
                currentLine = character.ToString()
            End If
        Next

        ' Adds the last, partly filled line, which the loop never emits itself.
        If Not String.IsNullOrEmpty(currentLine) Then
            wrappedText.Add(currentLine)
        End If

        Return wrappedText
    End Function


    ''' <summary>
    ''' Draws the column header row: bold text two points larger than the body text, left-padded and
    ''' vertically centred on a light gray band of the full table width. A separator follows each
    ''' visible column, and a 1-unit rule is drawn below the band.
    ''' </summary>
    Private Sub DrawHeaders(context As DrawingContext, startX As Double, startY As Double, dpi As Double, margin As Double, rowHeight As Double, columnRatios As List(Of Double), availableWidth As Double, pageWidth As Double)
        Dim headerTypeface As New Typeface(New FontFamily(Apps.PDFTableFont), FontStyles.Normal, FontWeights.Bold, FontStretches.Normal)
        Dim headerBrush As New SolidColorBrush(Colors.Black)
        Dim headerFontSize = (Apps.PDFTableFontSize + 2) * dpi / 96
        Dim headerPadding = 4 * dpi / 96
        Dim headerBackgroundBrush As New SolidColorBrush(Color.FromRgb(211, 211, 211))

        Dim headerRowHeight = rowHeight

        ' Header background
        context.DrawRectangle(headerBackgroundBrush, Nothing, New Rect(startX, startY, availableWidth, headerRowHeight))


        ' Draw header texts and vertical lines
        Dim currentX = startX
        For i = 0 To Columns.Count - 1
            Dim column = Columns(i)
            If column.IsVisible Then
                Dim columnWidth = columnRatios(i) * availableWidth
                Dim headerText As New FormattedText(column.Header, System.Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, headerTypeface, headerFontSize, headerBrush, dpi)

                Dim headerTextHeight As Double = headerText.Height
                ' At font size 10 the header text is size 12 and is centred in a 26-unit row; text
                ' taller than the row would start above startY.
                Dim textY As Double = startY + (headerRowHeight - headerTextHeight) / 2

                context.DrawText(headerText, New Point(currentX + headerPadding, textY))
                currentX += columnWidth

                ' The test is on the column index, so a separator follows every visible column
                ' except the one at the last index.
                If i < Columns.Count - 1 Then
                    Dim borderPen As New Pen(Brushes.Black, 0.5)
                    context.DrawLine(borderPen, New Point(currentX, startY), New Point(currentX, startY + headerRowHeight))
                End If
            End If
        Next

        ' Draw bottom border
        Dim bottomBorderPen As New Pen(Brushes.Black, 1)
        context.DrawLine(bottomBorderPen, New Point(margin, startY + headerRowHeight), New Point(pageWidth - margin, startY + headerRowHeight))
    End Sub


    ''' <summary>
    ''' Replaces the placeholders each time it is called, then centres the text across the whole
    ''' page width. A header is drawn in bold at 1.2 times the table font size with its top at y; a
    ''' footer uses the plain table font size with its bottom at y. Empty text draws nothing.
    ''' </summary>
    Private Sub DrawHeaderFooter(context As DrawingContext, text As String, startX As Double, y As Double, pageWidth As Double, dpi As Double, isHeader As Boolean, currentPage As Integer, totalPages As Integer)
        If Not String.IsNullOrEmpty(text) Then
            ' Replace placeholders
            text = text.Replace("{PageNumber}", currentPage.ToString())
            text = text.Replace("{TotalPages}", totalPages.ToString())
            ' The date comes from the clock at each redraw, in the form year/month/day
            ' hour:minute.
            text = text.Replace("{PrintDate}", DateTime.Now.ToString("yyyy/MM/dd HH:mm"))

            Dim textTypeface As Typeface
            Dim fontSize As Double
            Dim textBrush As New SolidColorBrush(Colors.Black)

            If isHeader Then
                textTypeface = New Typeface(New FontFamily(Apps.PDFTableFont), FontStyles.Normal, FontWeights.Bold, FontStretches.Normal)
                fontSize = Apps.PDFTableFontSize * 1.2 * dpi / 96
            Else
                textTypeface = New Typeface(New FontFamily(Apps.PDFTableFont), FontStyles.Normal, FontWeights.Normal, FontStretches.Normal)
                fontSize = Apps.PDFTableFontSize * dpi / 96
            End If

            Dim formattedText As New FormattedText(text, System.Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, textTypeface, fontSize, textBrush, dpi)

            ' Calculate text width to center it
            Dim textWidth = formattedText.Width
            ' Text wider than the page gets a negative x and overflows both sides equally.
            Dim centeredX As Double = (pageWidth - textWidth) / 2

            If isHeader Then
                context.DrawText(formattedText, New Point(centeredX, y))
            Else
                ' Adjust the y position for footer to ensure proper alignment
                context.DrawText(formattedText, New Point(centeredX, y - formattedText.Height))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Copies each page into a new visual, paints white over the footer band, and draws the footer
    ''' with the final page number and total; the header is redrawn the same way. A band is
    ''' cleared only when its text is not empty, as the layout reserves no band for empty text.
    ''' </summary>
    Public Sub UpdateFooter(footerText As String)
        ' Recomputes the same margin and DPI as UpdatePreview, because only the page size is kept
        ' in fields.
        Dim dpi = 96.0 ' 標準的なスクリーンDPI
        For i = 0 To PageVisuals.Count - 1
            Dim pageVisual = PageVisuals(i)
            Dim newPageVisual = New DrawingVisual()
            Dim context = newPageVisual.RenderOpen()

            Try
                ' 既存のページの内容をコピー
                context.DrawDrawing(pageVisual.Drawing)

                ' フッターのマージンと位置を設定
                Dim footerMarginX = Apps.PDFMargin * dpi / 25.4 ' フッターの横マージン
                Dim footerMarginY = footerMarginX ' フッターの縦マージン
                ' At font size 10 the cleared footer band is 15 units high and ends at the bottom
                ' margin line.
                Dim footerHeight = Apps.PDFTableFontSize * dpi / 96 * 1.5 ' フッターの高さ

                ' フッター領域をクリア
                If Not String.IsNullOrEmpty(footerText) Then
                    context.DrawRectangle(Brushes.White, Nothing, New Rect(footerMarginX, pageHeight - footerMarginY - footerHeight, pageWidth - 2 * footerMarginX, footerHeight))
                End If
                If Not String.IsNullOrEmpty(Txt_Header.Text) Then
                    ' The title band is 1.2 times as tall, as its font is in UpdatePreview.
                    context.DrawRectangle(Brushes.White, Nothing, New Rect(footerMarginX, footerMarginY, pageWidth - 2 * footerMarginX, footerHeight * 1.2))
                    ' The header is redrawn at the top margin with page i + 1 of the final count.
                    DrawHeaderFooter(context, Txt_Header.Text, footerMarginX, footerMarginY, pageWidth, dpi, True, i + 1, PageVisuals.Count)
                End If

                ' 新しいフッターテキストを描画
                DrawHeaderFooter(context, footerText, footerMarginX, pageHeight - footerMarginY, pageWidth, dpi, False, i + 1, PageVisuals.Count)
            Finally
                ' Closing in Finally commits whatever was drawn, so the new visual is complete
                ' even if a draw call throws.
                context.Close()
            End Try

            ' 新しい描画内容でDrawingVisualを更新
            PageVisuals(i) = newPageVisual
        Next

        ' ページの表示を再描画
        DisplayPage(CurrentPageIndex)
    End Sub

    ''' <summary>
    ''' Reads the named property from the item by reflection. An unknown property name or a Nothing
    ''' value gives an empty string, which WrapText turns into no lines, so the cell stays blank.
    ''' </summary>
    Private Function GetColumnValue(item As KojiIndex, propertyName As String) As String
        Dim propertyInfo = GetType(KojiIndex).GetProperty(propertyName)
        If propertyInfo IsNot Nothing Then
            Dim value = propertyInfo.GetValue(item)
            Return If(value?.ToString(), String.Empty)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Ignores an index outside PageVisuals. The frame is sized to the page times zoomFactor. The
    ''' brush draws the page unscaled at exactly 1.0 and scales it uniformly at any other zoom.
    ''' </summary>
    Private Sub DisplayPage(pageIndex As Integer)
        If pageIndex >= 0 AndAlso pageIndex < PageVisuals.Count Then
            PreviewFrame.Width = pageWidth * zoomFactor
            PreviewFrame.Height = pageHeight * zoomFactor

            Dim visualBrush = New VisualBrush(PageVisuals(pageIndex))


            If zoomFactor = 1.0 Then
                visualBrush.Stretch = Stretch.None
            Else
                visualBrush.Stretch = Stretch.Uniform
            End If

            PreviewFrame.Background = visualBrush

        End If
    End Sub
    ''' <summary>
    ''' Steps back one page and stops at the first; it does not wrap around.
    ''' </summary>
    Private Sub PreviousPage()
        If CurrentPageIndex > 0 Then
            CurrentPageIndex -= 1
            DisplayPage(CurrentPageIndex)
            Txt_CurrentPage.Text = (CurrentPageIndex + 1).ToString()
        End If
    End Sub

    ''' <summary>
    ''' Steps forward one page and stops at the last; it does not wrap around.
    ''' </summary>
    Private Sub NextPage()
        If CurrentPageIndex < PageVisuals.Count - 1 Then
            CurrentPageIndex += 1
            DisplayPage(CurrentPageIndex)
            Txt_CurrentPage.Text = (CurrentPageIndex + 1).ToString()
        End If
    End Sub
    ''' <summary>
    ''' With Ctrl held, each wheel event multiplies or divides the zoom by 1.1 whatever the delta
    ''' size, so 1.0 goes to 1.1 and then 1.21. Without Ctrl, if the page is taller than the viewer
    ''' it scrolls, and turns the page only at the top or bottom edge, jumping to the other end of
    ''' the new page. Otherwise each wheel event turns one page.
    ''' </summary>
    Private Sub PreviewFrame_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs)
        Dim frame As FrameworkElement = TryCast(sender, FrameworkElement)
        Dim scrollViewer = TryCast(frame?.Parent, ScrollViewer)

        If scrollViewer IsNot Nothing Then
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                ' Ctrlキーが押されている場合、ズームを処理
                If e.Delta > 0 Then
                    zoomFactor *= 1.1
                Else
                    zoomFactor /= 1.1
                End If
                ' Stretching is off only when the zoom is exactly 1.0, matching DisplayPage's
                ' native-size case.
                UpdatePreviewScale(zoomFactor <> 1.0)
                e.Handled = True
            Else
                ' Ctrlキーが押されていない場合、ページ送りまたは垂直スクロールを処理
                If scrollViewer.ComputedVerticalScrollBarVisibility = Visibility.Visible Then
                    ' 垂直スクロールバーが表示されている場合

                    If e.Delta > 0 Then
                        ' 上にスクロール
                        If scrollViewer.VerticalOffset <= 0 Then
                            If CurrentPageIndex > 0 Then
                                CurrentPageIndex -= 1
                                DisplayPage(CurrentPageIndex)
                                Txt_CurrentPage.Text = (CurrentPageIndex + 1).ToString()
                                scrollViewer.ScrollToBottom()
                            End If
                        Else
                            ' Delta is positive when rolling up, so subtracting it scrolls up; a
                            ' typical notch of 120 moves 120 units.
                            scrollViewer.ScrollToVerticalOffset(scrollViewer.VerticalOffset - e.Delta)
                        End If
                    Else
                        ' 下にスクロール
                        If scrollViewer.VerticalOffset + scrollViewer.ViewportHeight >= scrollViewer.ExtentHeight Then
                            If CurrentPageIndex < PageVisuals.Count - 1 Then
                                CurrentPageIndex += 1
                                DisplayPage(CurrentPageIndex)
                                Txt_CurrentPage.Text = (CurrentPageIndex + 1).ToString()
                                scrollViewer.ScrollToTop()
                            End If
                        Else
                            scrollViewer.ScrollToVerticalOffset(scrollViewer.VerticalOffset - e.Delta)
                        End If
                    End If
                Else
                    ' 垂直スクロールバーが表示されていない場合、ホイールのスクロールを横判定に変更
                    If e.Delta > 0 Then
                        If CurrentPageIndex > 0 Then
                            CurrentPageIndex -= 1
                            DisplayPage(CurrentPageIndex)
                            Txt_CurrentPage.Text = (CurrentPageIndex + 1).ToString()
                        End If
                    Else
                        If CurrentPageIndex < PageVisuals.Count - 1 Then
                            CurrentPageIndex += 1
                            DisplayPage(CurrentPageIndex)
                            Txt_CurrentPage.Text = (CurrentPageIndex + 1).ToString()
                        End If
                    End If
                End If
                e.Handled = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' Drag-panning starts only when the page is taller than the viewer. Capturing the mouse keeps
    ''' move and release events coming to the frame even when the pointer leaves it.
    ''' </summary>
    Private Sub PreviewFrame_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim scrollViewer = TryCast(PreviewFrame.Parent, ScrollViewer)
        If scrollViewer IsNot Nothing AndAlso scrollViewer.ComputedVerticalScrollBarVisibility = Visibility.Visible Then
            ' マウスの左ボタンが押されたらドラッグ開始
            isDragging = True
            lastMousePosition = e.GetPosition(scrollViewer)
            PreviewFrame.CaptureMouse()
        End If
    End Sub

    Private Sub PreviewFrame_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' マウスの左ボタンが離されたらドラッグ終了
        isDragging = False
        PreviewFrame.ReleaseMouseCapture()
    End Sub

    Private Sub PreviewFrame_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim scrollViewer = TryCast(PreviewFrame.Parent, ScrollViewer)
        If isDragging AndAlso scrollViewer IsNot Nothing Then
            Mouse.OverrideCursor = Cursors.Hand ' マウスカーソルを手のマークに変更
            ' ドラッグ中の処理
            Dim currentMousePosition = e.GetPosition(scrollViewer)
            ' Last minus current makes the content follow the pointer: moving the mouse down 20
            ' units gives offset.Y of -20 and scrolls up by 20.
            Dim offset = lastMousePosition - currentMousePosition
            scrollViewer.ScrollToVerticalOffset(scrollViewer.VerticalOffset + offset.Y)
            scrollViewer.ScrollToHorizontalOffset(scrollViewer.HorizontalOffset + offset.X)
            lastMousePosition = currentMousePosition
        Else
            ' OverrideCursor applies to the whole application, so it is cleared whenever no drag
            ' is running.
            Mouse.OverrideCursor = Nothing ' カーソルをデフォルトに戻す
        End If

    End Sub

    ''' <summary>
    ''' Like DisplayPage but for the current page, with the choice between fill and native size made
    ''' by the caller; the frame keeps the page's aspect ratio, so filling it does not distort the
    ''' page.
    ''' </summary>
    Private Sub UpdatePreviewScale(shouldStretch As Boolean)


        If PageVisuals.Count > 0 Then
            Dim visualBrush = New VisualBrush(PageVisuals(CurrentPageIndex))
            visualBrush.Stretch = If(shouldStretch, Stretch.Fill, Stretch.None)
            PreviewFrame.Width = pageWidth * zoomFactor
            PreviewFrame.Height = pageHeight * zoomFactor
            PreviewFrame.Background = visualBrush
        End If
    End Sub

    Private Sub FitVerticalButton_Click(sender As Object, e As RoutedEventArgs)
        Dim availableHeight As Double = previewScrollViewer.ActualHeight ' 有効な高さを計算
        Dim pdfPageHeight As Double = pageHeight
        Dim scrollbarHeight As Double = SystemParameters.HorizontalScrollBarHeight
        ' The horizontal scroll bar's height is taken off first. A viewer 600 high with a 17-unit
        ' bar and a landscape page 793.7 high gives (600 - 17) / 793.7 ≈ 0.73.
        Dim zoomFactorVertical As Double = (availableHeight - scrollbarHeight) / pdfPageHeight

        zoomFactor = zoomFactorVertical
        UpdatePreviewScale(True)
    End Sub
    Private Sub FitHorizontalButton_Click(sender As Object, e As RoutedEventArgs)
        Dim availableWidth As Double = previewScrollViewer.ActualWidth ' 有効な幅を計算
        Dim pdfPageWidth As Double = pageWidth
        Dim scrollbarWidth As Double = SystemParameters.VerticalScrollBarWidth
        ' The vertical scroll bar's width is taken off before dividing, so the page fills the
        ' viewer's width beside the bar.
        Dim zoomFactorHorizontal As Double = (availableWidth - scrollbarWidth) / pdfPageWidth

        zoomFactor = zoomFactorHorizontal
        UpdatePreviewScale(True)
    End Sub
    Private Sub FitButton()
        Dim availableWidth As Double = previewScrollViewer.ActualWidth
        Dim availableHeight As Double = previewScrollViewer.ActualHeight

        Dim zoomFactorHorizontal As Double = availableWidth / pageWidth
        Dim zoomFactorVertical As Double = availableHeight / pageHeight

        ' The smaller ratio makes the whole page fit. An 800 x 600 viewer with a portrait page of
        ' 793.7 x 1122.5 gives min(1.008, 0.535) = 0.535.
        zoomFactor = Math.Min(zoomFactorHorizontal, zoomFactorVertical)
        UpdatePreviewScale(True)
    End Sub
    ''' <summary>
    ''' Both radio buttons raise this event; only the checked one is saved. True is passed as the
    ''' text "True" and parsed back by QsaveXml.
    ''' </summary>
    Private Sub RotateRadioButton_Checked(sender As Object, e As RoutedEventArgs)
        If OpenLoad_flag = 1 Then
            If Rbt_Yoko.IsChecked = True Then
                QsaveXml("PDFRotate", True, "bool")
            ElseIf Rbt_Tate.IsChecked = True Then
                QsaveXml("PDFRotate", False, "bool")
            End If
            UpdatePreview()
        End If
    End Sub

    Private Sub Nud_Margin_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Integer))
        If OpenLoad_flag = 1 Then
            ' The spinner value reaches QsaveXml as text and is parsed back to an integer there.
            QsaveXml("PDFMargin", Nud_Margin.Value, "int")
            UpdatePreview()
        End If
    End Sub

    Private Sub Cmb_Font_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If OpenLoad_flag = 1 Then
            ' The selected item's content is stored as the font family name that every typeface in
            ' the layout uses.
            Dim selectedFont As ComboBoxItem = DirectCast(Cmb_Font.SelectedItem, ComboBoxItem)
            QsaveXml("PDFTableFont", selectedFont.Content.ToString(), "str")
            UpdatePreview()
        End If
    End Sub

    Private Sub Nud_FontSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Integer))
        If OpenLoad_flag = 1 Then
            QsaveXml("PDFTableFontSize", Nud_FontSize.Value, "int")
            UpdatePreview()
        End If
    End Sub

    Private Sub HeaderDefault_Click(sender As Object, e As RoutedEventArgs)
        ' Sets the default title text, saves it, and rebuilds the preview.
        Txt_Header.Text = "一覧表"
        QsaveXml("PDFHeaderText", Txt_Header.Text, "str")
        UpdatePreview()

    End Sub

    Private Sub FooterDefault_Click(sender As Object, e As RoutedEventArgs)
        ' The default footer uses all three placeholders that DrawHeaderFooter substitutes.
        Txt_Footer.Text = "{PageNumber} / {TotalPages}　　　　出力日時：{PrintDate}"
        QsaveXml("PDFFooterText", Txt_Footer.Text, "str")
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Prints the pages already built for the preview, so the printout matches what is shown. With
    ''' no printer selected, or a name no longer found, nothing happens and the window stays open.
    ''' Orientation follows the saved setting and the copy count comes from Nud_Copies; the window
    ''' closes after Write returns.
    ''' </summary>
    Private Sub PrintButton_Click(sender As Object, e As RoutedEventArgs)
        ' 選択されたプリンターを取得
        Dim selectedPrinterName As String = PrinterComboBox.SelectedItem?.ToString()
        If Not String.IsNullOrEmpty(selectedPrinterName) Then
            ' 選択されたプリンターキューを取得
            Using printing As New PrintServer(), printQueues As PrintQueueCollection = printing.GetPrintQueues()
                Dim selectedPrinterQueue As PrintQueue = printQueues.FirstOrDefault(Function(q) q.Name = selectedPrinterName)

                If selectedPrinterQueue IsNot Nothing Then
                    ' PrintTicketを設定
                    Dim printTicket As New PrintTicket() With {
                .PageOrientation = If(Apps.PDFRotate, PageOrientation.Landscape, PageOrientation.Portrait),
                .CopyCount = Nud_Copies.Value ' コピー部数を設定
            }

                    ' 印刷用のXpsDocumentWriterを作成
                    Dim xpsDocumentWriter As XpsDocumentWriter = PrintQueue.CreateXpsDocumentWriter(selectedPrinterQueue)

                    ' 印刷ジョブの作成
                    Dim document As New FixedDocument()
                    ' Each stored page visual becomes the only child of a FixedPage the size of
                    ' the page, wrapped in a VisualHost.
                    For Each pageVisual In PageVisuals
                        Dim pageContent As New PageContent()
                        Dim fixedPage As New FixedPage() With {
                    .Width = pageWidth,
                    .Height = pageHeight
                }
                        Dim vh As New VisualHost(pageVisual)
                        fixedPage.Children.Add(vh)
                        ' PageContent takes its FixedPage through IAddChild.
                        CType(pageContent, IAddChild).AddChild(fixedPage)
                        document.Pages.Add(pageContent)
                    Next

                    ' 印刷の実行
                    xpsDocumentWriter.Write(document.DocumentPaginator, printTicket)

                    ' ダイアログを閉じる
                    Me.Close()

                End If
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Writes all of Apps to the file, replacing it, as UTF-8 without a byte-order mark; the
    ''' AppSettings folder must already exist.
    ''' </summary>
    Private Sub SaveXml()
        'アプリケーションのパスにXMLファイルを保存
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(Settings))
        Using objStreamWriter As New IO.StreamWriter(fileName, False, New System.Text.UTF8Encoding(False))
            serializer.Serialize(objStreamWriter, Apps)
            objStreamWriter.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Changes only the element named Keys and leaves the rest of the file as it is, then reloads
    ''' Apps so the next UpdatePreview uses the new value. kata chooses the parse: "str", "int",
    ''' "Dou" or "bool". Any other kata saves the file unchanged, and text that fails to parse
    ''' throws.
    ''' </summary>
    Private Sub QsaveXml(Keys As String, val As String, kata As String)
        ' A missing file is written from Apps first. A missing element Keys leaves element as
        ' Nothing, and the SetValue call then fails.
        If Not IO.File.Exists(fileName) Then SaveXml()
        Dim xmlDocument As XDocument = XDocument.Load(fileName) ' XMLファイルを読み込む

        Dim rootElement As XElement = xmlDocument.Root ' ルート要素を取得
        Dim element As XElement = rootElement.Element(Keys) ' キーの要素を取得
        If kata = "str" Then
            element.SetValue(val)
        ElseIf kata = "int" Then
            Dim answer As Integer = Integer.Parse(val)
            element.SetValue(answer)
        ElseIf kata = "Dou" Then
            Dim answer As Double = Double.Parse(val)
            element.SetValue(answer)
        ElseIf kata = "bool" Then
            Dim answer As Boolean = Boolean.Parse(val)
            element.SetValue(answer)
        End If
        xmlDocument.Save(fileName) ' XMLファイルを保存
        LoadXml()

    End Sub
    ''' <summary>
    ''' When the file is missing, Apps keeps its current values; on first load these are the
    ''' defaults of a new Settings.
    ''' </summary>
    Private Sub LoadXml()

        If IO.File.Exists(fileName) Then
            Dim serializer As New Xml.Serialization.XmlSerializer(GetType(Settings))
            Using sr As New IO.StreamReader(fileName, New System.Text.UTF8Encoding(False))
                Apps = CType(serializer.Deserialize(sr), Settings)
                sr.Close()
            End Using

        End If
    End Sub
End Class
