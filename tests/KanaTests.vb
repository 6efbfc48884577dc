' Checks that Kanaxs.Kana.ToHankaku turns full-width letters, digits, spaces and brackets into
' ASCII, and katakana into half-width forms with voicing marks split off, leaving kanji unchanged.
Imports TalvaVel.VisualBasic.Japanese
Imports Xunit

Public Class KanaTests
    <Theory>
    <InlineData("ＡＢＣｘｙｚ", "ABCxyz")>
    <InlineData("Ｒ６　１２３", "R6 123")>
    <InlineData("（Ｎｏ．１）", "(No.1)")>
    <InlineData("カタカナ", "ｶﾀｶﾅ")>
    <InlineData("ガバヴ", "ｶﾞﾊﾞｳﾞ")>
    <InlineData("パピプ", "ﾊﾟﾋﾟﾌﾟ")>
    <InlineData("市道１号線　ポンプ設置工事（Ｒ６）", "市道1号線 ﾎﾟﾝﾌﾟ設置工事(R6)")>
    Public Sub ToHankaku(source As String, expected As String)
        Assert.Equal(expected, Kanaxs.Kana.ToHankaku(source))
    End Sub
End Class
