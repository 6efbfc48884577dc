Namespace VisualBasic.Japanese.Kanaxs
    ''' <summary>
    ''' Full-width to half-width conversion for project names: full-width ASCII and the ideographic
    ''' space become half-width, full-width katakana become half-width katakana (voiced and
    ''' semi-voiced ones as the base kana followed by ﾞ or ﾟ); all other characters stay.
    ''' </summary>
    Public Class Kana
        Private Const Zenkaku As String = "。「」、・ヲァィゥェォャュョッーアイウエオカキクケコサシスセソタチツテトナニヌネノハヒフヘホマミムメモヤユヨラリルレロワン゛゜" & ChrW(&H3099) & ChrW(&H309A)
        Private Const Hankaku As String = "｡｢｣､･ｦｧｨｩｪｫｬｭｮｯｰｱｲｳｴｵｶｷｸｹｺｻｼｽｾｿﾀﾁﾂﾃﾄﾅﾆﾇﾈﾉﾊﾋﾌﾍﾎﾏﾐﾑﾒﾓﾔﾕﾖﾗﾘﾙﾚﾛﾜﾝﾞﾟﾞﾟ"

        Public Shared Function ToHankaku(source As String) As String
            Dim sb As New Text.StringBuilder(source.Length)
            For Each c As Char In source
                If c >= "！"c AndAlso c <= "～"c Then
                    sb.Append(ChrW(AscW(c) - &HFEE0))
                ElseIf c = "　"c Then
                    sb.Append(" "c)
                Else
                    ' A voiced kana splits into its base kana and the combining mark.
                    For Each d As Char In If(c >= "ァ"c AndAlso c <= "ヴ"c, c.ToString().Normalize(Text.NormalizationForm.FormD), c.ToString())
                        Dim i As Integer = Zenkaku.IndexOf(d)
                        sb.Append(If(i >= 0, Hankaku(i), d))
                    Next
                End If
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace
