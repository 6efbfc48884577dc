''' <summary>
''' Plain record for one entry, holding mostly strings and nullable dates. 入札日 and 開札日 are plain
''' DateTime rather than Nullable, so when unset they hold DateTime.MinValue and never Nothing. Id
''' is the only integer field. The class has no logic and raises no change notification, so a bound
''' view will not pick up later edits to its properties.
''' </summary>
Public Class KojiIndex
    Public Property FileIcon As String
    Public Property 発注者 As String
    Public Property 工事件名 As String
    Public Property 規模 As String
    Public Property 年度 As String
    Public Property Kickoff会議 As Nullable(Of DateTime)
    Public Property ＶＥ As String
    Public Property 施計 As String
    Public Property 簡易 As String
    Public Property 質問1 As Nullable(Of DateTime)
    Public Property 回答1 As Nullable(Of DateTime)
    Public Property 提案提出 As Nullable(Of DateTime)
    Public Property 提案担当 As String
    Public Property フォルダパス0 As String
    Public Property フォルダパス1 As String
    Public Property 決裁会議 As Nullable(Of DateTime)
    Public Property 入札日 As DateTime
    Public Property 開札日 As DateTime
    Public Property 質問2 As Nullable(Of DateTime)
    Public Property 回答2 As Nullable(Of DateTime)
    Public Property 歩掛資料 As Nullable(Of DateTime)
    Public Property 積算担当 As String
    Public Property フォルダパス2 As String
    Public Property 予算担当 As String
    Public Property コメント As String
    Public Property Map As String
    Public Property 緯度経度 As String
    Public Property 結果 As String
    Public Property 入札金額 As String
    Public Property Id As Integer
End Class
