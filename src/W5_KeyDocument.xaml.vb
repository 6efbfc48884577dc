' Shows a two-level tree of sales-material PDFs and previews the one the user picks. Settings are
' deserialized from an XML file into appSettings. Tv_Eigyo_Make rebuilds the tree from each
' subfolder of the EigyoDefault folder. Tv_SelectedItemChanged turns a chosen file node back into
' a path for WebView21. Both Setting_Load and Tv_Eigyo_Make reload the file first, so they always
' use its current contents.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Serialization

Public Class W5_KeyDocument
    Inherits UserControl
    Private appSettings As New Settings()
    ''' <summary>
    ''' The path is fixed relative to the application base directory; LoadXml throws if the file is
    ''' absent.
    ''' </summary>
    Private fileName As String = AppDomain.CurrentDomain.BaseDirectory & "\AppSettings\" & "App_settings.config"
    Private Sub Setting_Load()
        LoadXml()
        Txt_EigyoPath.Text = "営業資料フォルダ：" & appSettings.EigyoDefault
    End Sub
    Private _EigyoTVDatas As New List(Of EigyoTVData)
    ''' <summary>
    ''' Always the same list instance, cleared and refilled on each rebuild.
    ''' </summary>
    Private ReadOnly Property EigyoTVDatas As List(Of EigyoTVData)
        Get
            Return _EigyoTVDatas
        End Get
    End Property

    Private Sub Tv_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))

        ' 選択されているアイテムを取得
        Dim selectedItem As EigyoTVData = DirectCast(Tv_Eigyo.SelectedItem, EigyoTVData)
        If selectedItem IsNot Nothing Then
            ' Only PDF nodes (level 1) load a preview. For EigyoDefault C:\Docs, Parent A and Name
            ' B, the source becomes C:\Docs\A\B.pdf.
            If selectedItem.Level = 1 Then
                Dim uri As String = appSettings.EigyoDefault & "\" & selectedItem.Parent & "\" & selectedItem.Name & ".pdf"
                WebView21.Source = New Uri(uri)
            End If
        End If
    End Sub
    Private Sub LoadXml()
        Dim xs As XmlSerializer = New XmlSerializer(GetType(Settings))
        Using sr As StreamReader = New StreamReader(fileName, New UTF8Encoding(False))
            ' Replaces the whole settings object, discarding the one built at construction.
            appSettings = DirectCast(xs.Deserialize(sr), Settings)
            sr.Close()
        End Using

    End Sub


    Private Async Sub Tv_Eigyo_Make()
        LoadXml()
        Dim ExistEigyoFolder As Boolean = Await FileSystemHelper.DirectoryExistsAsync(appSettings.EigyoDefault)
        ' Both the folder and a docu.txt file inside it must exist; otherwise the user is asked to
        ' choose the location on the Setting screen.
        Dim ExistDocu As Boolean = Await FileSystemHelper.FileExistsAsync(appSettings.EigyoDefault & "\docu.txt")
        Dim parentWindow As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        If ExistEigyoFolder Then
            If ExistDocu Then
                ' Detaching first makes the view re-read the reused list when it is assigned again
                ' below.
                Tv_Eigyo.ItemsSource = Nothing
                EigyoTVDatas.Clear()
                'rootフォルダーの情報を取得する
                Dim di As DirectoryInfo
                ' Directory情報の取得
                Dim dirs As DirectoryInfo() = New DirectoryInfo(appSettings.EigyoDefault).GetDirectories()
                For Each di In dirs


                    'TreeViewItemオブジェクトを作成
                    Dim tviParent As New EigyoTVData With {.Name = di.Name, .Icon = "FolderOutline", .Level = 0}

                    Dim list As New List(Of EigyoTVData)
                    ' Only PDFs directly in each subfolder are listed; a folder without any still
                    ' appears with no children.
                    For Each filePath As String In Directory.GetFiles(appSettings.EigyoDefault & "\" & di.Name, "*.pdf")
                        Dim pdfName As String = Path.GetFileNameWithoutExtension(filePath)
                        list.Add(New EigyoTVData With {.Name = pdfName, .Parent = di.Name, .Icon = "FilePdfBox", .Level = 1})
                    Next
                    tviParent.Children = list
                    EigyoTVDatas.Add(tviParent)
                Next
                Tv_Eigyo.ItemsSource = EigyoTVDatas
            Else
                If parentWindow IsNot Nothing Then
                    parentWindow.Snackbar1.MessageQueue.Enqueue("Setting画面で営業資料の場所を選択してください。")
                End If
            End If
        Else
            If parentWindow IsNot Nothing Then
                parentWindow.Snackbar1.MessageQueue.Enqueue("Setting画面で営業資料の場所を選択してください。")
            End If
        End If

    End Sub

End Class
Public Class EigyoTVData
    Public Property Icon As String
    Public Property Name As String
    Public Property Parent As String
    Public Property Level As Integer
    Public Property Children As IEnumerable(Of EigyoTVData)
End Class
