Imports System.IO
Imports System.Reflection
Imports Xunit

Public Class TwoLineTests
    ''' <summary>
    ''' It is declared simplified Chinese, with one paragraph of Chinese and one of ASCII only.
    ''' </summary>
    Private Const ChinesePage As String = "<html lang=""zh-Hans""><body><p>中文</p><p>abc 123.</p></body></html>"

    Shared Sub New()
        ' The folder named in the AnnotatorFolder assembly metadata is put first on PATH, so
        ' TwoLine starts the annotator programs from that folder.
        Dim annotatorFolder As String = GetType(TwoLineTests).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().Single(Function(a) a.Key = "AnnotatorFolder").Value
        Environment.SetEnvironmentVariable("PATH", annotatorFolder & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    <Fact>
    Public Sub EachChineseSegmentIsReplacedByWhatTheChosenProgramWrote()
        Dim pinyin As String = New TwoLine(TwoLine.RomanizationType.Pinyin).AddTwoLine(ChinesePage)
        Dim zhuyin As String = New TwoLine(TwoLine.RomanizationType.Zhuyin).AddTwoLine(ChinesePage)

        ' Those programs write each non-ASCII character as ruby with their own name and the
        ' character's code point, so 4E2D is 中 and 6587 is 文.
        Assert.Contains("<p><ruby>中<rt>annotator 4E2D</rt></ruby><ruby>文<rt>annotator 6587</rt></ruby>", pinyin)
        Assert.Contains("<p><ruby>中<rt>annozhuyin 4E2D</rt></ruby>", zhuyin)
        Assert.Contains("<p>abc 123.</p>", pinyin)
    End Sub

    <Fact>
    Public Sub PagesNotInSimplifiedChineseAndNoRomanizationStayAsTheyWere()
        Dim otherPage As String = ChinesePage.Replace("zh-Hans", "zh-Hant")

        ' Traditional Chinese is left alone even when a romanization is chosen, and None leaves
        ' simplified Chinese alone.
        Assert.Equal(otherPage, New TwoLine(TwoLine.RomanizationType.SydneyLau).AddTwoLine(otherPage))
        Assert.Equal(ChinesePage, New TwoLine(TwoLine.RomanizationType.None).AddTwoLine(ChinesePage))
    End Sub
End Class
