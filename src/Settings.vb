' Holds the application's window, theme, toolbar, filter, path and print options as public
' properties, and persists them as XML. The property initializers serve as the defaults.
' LoadFromXml reads a file back into an instance, or returns a fresh default instance when the
' file is absent. SaveToXml writes the current instance over a file. UpdateXmlFile chains the two:
' it loads, replaces properties that came back as Nothing with a new instance's defaults, then
' saves, so a file written with fewer properties gains entries for the ones it lacked.
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' XmlSerializer relies on the implicit public parameterless constructor here. Each initializer
''' below runs on construction, before deserialization overwrites whatever the file contains, so an
''' element absent from the file keeps its initializer value.
''' </summary>
Public Class Settings
    ' ウィンドウサイズとテーマ
    Public Property AppWidth As Double = 1820 ' Settings.vbで数値を型の後に代入すると型固定されてしまう？ myWidth = 20 はcObj(25)の代入ができなくなる
    Public Property AppHeight As Double = 980
    Public Property AppLeft As Double = 10
    Public Property AppTop As Double = 10
    ''' <summary>
    ''' The window state is stored as text such as "Normal", not as an enum value.
    ''' </summary>
    Public Property WState As String = "Normal"
    Public Property Theme As String = "Indigo" 'テーマJson
    Public Property AppFont As String = "Yu Gothic UI"   '（AppFont）ダウンロード必要
    Public Property AppFontWeight As Integer = 500
    Public Property DockTheme As Integer = 2    '0:light,1:dark,2:sync
    Public Property Zoom As Double = 1.0
    ' ツールバーのチェック状態
    Public Property Tgb_Result As Boolean = True
    Public Property Tgb_Nendo As Boolean = True
    Public Property Tgb_Kibo As Boolean = True

    Public Property Tgb_Kickoff As Boolean = True
    Public Property Tgb_TSyubetsu As Boolean = True
    Public Property Tgb_Q1 As Boolean = True
    Public Property Tgb_A1 As Boolean = True
    Public Property Tgb_TTeisyutsu As Boolean = True
    Public Property Tgb_TTanto As Boolean = True
    Public Property Tgb_Kessai As Boolean = True
    Public Property Tgb_Nyusatsu As Boolean = True
    Public Property Tgb_Kaisatsu As Boolean = True
    Public Property Tgb_Q2 As Boolean = True
    Public Property Tgb_A2 As Boolean = True
    Public Property Tgb_Bugakari As Boolean = True  'Kickoffの場合は部門
    Public Property Tgb_STanto As Boolean = True
    Public Property Tgb_YTanto As Boolean = True
    Public Property Tgb_Kingaku As Boolean = True
    Public Property Tgb_Comment As Boolean = True
    Public Property Exp_Comment As Boolean = True

    ' setting
    Public Property TodayColor As String = "#FFFFE7E9"
    Public Property YesterdayColor As String = "#FFE0E0E0"
    Public Property SoonColor As String = "#FFFFFAE0"
    ''' <summary>
    ''' SoonDays is a value type, so UpdateXmlFile keeps a saved 0 rather than resetting it to 7.
    ''' </summary>
    Public Property SoonDays As Integer = 7
    ''' <summary>
    ''' The path is built from the process base directory at construction, so the default follows
    ''' wherever the executable runs from.
    ''' </summary>
    Public Property DBPath As String = System.AppDomain.CurrentDomain.BaseDirectory & "\AppSettings\DB_Koji.db"
    Public Property KokokuDefault As String = "\\203.0.113.14\Every\東京支店\入札公告（R6）\土木"
    Public Property TeianDefault As String = "\\203.0.113.14\eall\★土木部\003総合評価\02提出資料\Ｒ６"
    Public Property SekisanDefault As String = "\\203.0.113.14\eall\★土木部\002積算・見積\01官庁工事\R6"
    Public Property EigyoDefault As String = "\\203.0.113.14\eall\★土木部\003総合評価\99App\営業資料"
    ' ChEMIS
    Public Property ChEMIS As String = ""
    Public Property ChEMISUser As String = ""
    Public Property ChEMISPassword As String = ""

    ''' <summary>
    ''' These String properties receive numeric literals, which Visual Basic converts to text, so
    ''' the serialized defaults are "0" here and "-7" for KaisatsubiFillter.
    ''' </summary>
    Public Property KojiNew As String = 0   ' 0:通常起動、1：画面位置変更
    Public Property KojiID As String = 0
    Public Property KaisatsubiFillter As String = -7
    Public Property Dclick As String = 0

    Public Property AutoReLoad As Boolean = False
    Public Property Chk_Frozen As Boolean = False
    Public Property DMouseWheel As String = "Vertical"
    Public Property Tgb_Browser As Boolean = False
    Public Property MapProvider As String = 0

    Public Property MainWindowDock As Boolean = False   'MainWindow & Gridビューが連動かどうか(Dockならtrue)

    Public Property Orderer As String = ""
    Public Property Fil_Kickoff As Boolean = True
    Public Property Fil_Teisyutsu As Boolean = True
    Public Property Fil_Q1 As Boolean = True
    Public Property Fil_A1 As Boolean = True
    Public Property Fil_Kessai As Boolean = True
    Public Property Fil_Nyusatsu As Boolean = True
    Public Property Fil_Kaisatsu As Boolean = True
    Public Property Fil_Q2 As Boolean = True
    Public Property Fil_A2 As Boolean = True
    Public Property Fil_Bugakari As Boolean = True

    Public Property WeekCount As Integer = 1

    'print
    Public Property PDFRotate As Boolean = True
    Public Property PDFMargin As Integer = 10
    Public Property PDFTableFont As String = "Yu Gothic UI"
    Public Property PDFTableFontSize As Integer = 12
    Public Property PDFHeaderText As String = "印刷システム"
    ''' <summary>
    ''' The brace tokens stay literal text, and nothing in this class substitutes them.
    ''' </summary>
    Public Property PDFFooterText As String = "{PageNumber} / {TotalPages}　　　　出力日時：{PrintDate}"

    'Setting XMLへの保存·読み込み
    Public Sub SaveToXml(filePath As String)
        Dim serializer As New XmlSerializer(GetType(Settings))
        ' StreamWriter creates the file or truncates an existing one, so the file holds only what
        ' this save writes.
        Using writer As New StreamWriter(filePath)
            serializer.Serialize(writer, Me)
        End Using
    End Sub
    Public Shared Function LoadFromXml(filePath As String) As Settings
        ' A missing file is not an error, and callers get the initializer defaults. A malformed
        ' file makes Deserialize throw InvalidOperationException, which propagates to the caller.
        If Not File.Exists(filePath) Then Return New Settings
        Dim serializer As New XmlSerializer(GetType(Settings))
        Using reader As New StreamReader(filePath)
            Return DirectCast(serializer.Deserialize(reader), Settings)
        End Using
    End Function
    Public Shared Sub UpdateXmlFile(filePath As String)
        ' 1. 既存のXMLファイルを読み込む
        '   存在しないプロパティは既定値になる
        Dim existingSettings As Settings = LoadFromXml(filePath)
        ' 2. 新しいクラスの既定値を設定するために新しいインスタンスを作成
        Dim defaultSettings As New Settings()
        ' 3. 既存の設定と新しいインスタンスの設定を比較し、必要に応じて値を更新
        Dim properties As System.Reflection.PropertyInfo() = GetType(Settings).GetProperties()
        For Each currentProperty As System.Reflection.PropertyInfo In properties
            Dim existingValue = currentProperty.GetValue(existingSettings)
            ' Both values are boxed, so the test below uses value equality. For example, SoonDays
            ' saved as 7 matches its default and is left alone. DockTheme saved as 0 against a
            ' default of 2 falls to the Else branch and, being a value type, keeps 0.
            Dim defaultValue = currentProperty.GetValue(defaultSettings)
            ' Only a String property can be Nothing here, and it takes the new default; for
            ' example, an unset Theme becomes "Indigo".
            If IsNothing(existingValue) = True Then
                currentProperty.SetValue(existingSettings, defaultValue)
            ElseIf Object.Equals(existingValue, defaultValue) Then
                ' 既存の設定と新しい設定が同じ場合、何もしない
            Else
                ' 型の既定値のままで新しい既定値と異なる場合は、新しい既定値に更新
                ' Value types keep what was saved: 0 and False are choices a user makes (SoonDays
                ' 0, PDFMargin 0, window left 0), not unset values.
                If Not currentProperty.PropertyType.IsValueType AndAlso
                        existingValue.Equals(GetDefault(currentProperty.PropertyType)) Then
                    currentProperty.SetValue(existingSettings, defaultValue)
                End If
            End If
        Next
        ' 4. 更新された設定をXMLファイルに保存
        existingSettings.SaveToXml(filePath)
    End Sub
    '型の既定値を返す
    Private Shared Function GetDefault(type As Type) As Object
        ' For value types, Activator creates the zero or False instance, for example 0 for
        ' Integer. For reference types such as String, this returns Nothing.
        Return If(type.IsValueType, Activator.CreateInstance(type), Nothing)
    End Function

End Class
