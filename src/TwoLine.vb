' Adds a romanization line to the Chinese text of HTML pages marked zh-Hans by running an external
' annotator once per text segment and caching what it prints. AddTwoLine collects the text between
' tags and fills the cache in parallel through GetSecondLine. It then replaces each segment with
' its cached output. The caches are shared by all instances, one for each romanization. Setting
' Romanization clears the cached start info so that the next process uses the matching executable.
Imports System.Collections.Concurrent
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions

Public Class TwoLine

    Public Enum RomanizationType
        None
        Pinyin
        Zhuyin
        SydneyLau
    End Enum

    ''' <summary>
    ''' Keyed by the original segment text, with the tool's output as the value. They are concurrent
    ''' because Parallel.ForEach fills them from many threads.
    ''' </summary>
    Private Shared _PinyinPhrases As New ConcurrentDictionary(Of String, String)
    Private Shared _ZhuyinPhrases As New ConcurrentDictionary(Of String, String)
    Private Shared _SydneyLauPhrases As New ConcurrentDictionary(Of String, String)


    Private Shared ReadOnly Property TwoLinePhrases(ByVal DictionaryType As RomanizationType) As ConcurrentDictionary(Of String, String)
        Get
            Select Case DictionaryType
                Case RomanizationType.Pinyin : Return _PinyinPhrases
                Case RomanizationType.Zhuyin : Return _ZhuyinPhrases
                Case RomanizationType.SydneyLau : Return _SydneyLauPhrases
                ' None falls back to the Pinyin cache, although AddTwoLine never reaches this
                ' lookup when Romanization is None.
                Case Else : Return _PinyinPhrases
            End Select
        End Get
    End Property


    Private _Romanization As RomanizationType


    Private _startInfo As ProcessStartInfo

    Public Property Romanization() As RomanizationType
        Get
            Return _Romanization
        End Get
        Set(ByVal value As RomanizationType)
            _Romanization = value
            ' Clearing the start info makes the startInfo getter rebuild it with the executable
            ' for the new romanization.
            _startInfo = Nothing
        End Set
    End Property

    Private ReadOnly Property startInfo As ProcessStartInfo
        Get
            If _startInfo Is Nothing Then
                _startInfo = New ProcessStartInfo
                _startInfo.UseShellExecute = False
                _startInfo.RedirectStandardInput = True
                _startInfo.RedirectStandardOutput = True
                _startInfo.RedirectStandardError = True
                _startInfo.CreateNoWindow = True
                _startInfo.StandardOutputEncoding = Encoding.UTF8

                ' None sets no FileName, which is harmless because AddTwoLine starts no process in
                ' that case.
                Select Case Romanization
                    Case RomanizationType.Pinyin : _startInfo.FileName = "annotator.exe"
                    Case RomanizationType.Zhuyin : _startInfo.FileName = "annozhuyin.exe"
                    Case RomanizationType.SydneyLau : _startInfo.FileName = "annocant.exe"
                End Select
            End If

            Return _startInfo
        End Get
    End Property

    Public Sub New()
        Me.Romanization = RomanizationType.Pinyin
    End Sub

    Public Sub New(ByVal Romanization As RomanizationType)
        Me.Romanization = Romanization
    End Sub


    Public Function AddTwoLine(ByVal textPage As String) As String
        If Not Me.Romanization = RomanizationType.None Then
            If textPage.Contains(" lang=""zh-Hans""") OrElse textPage.Contains(" lang='zh-Hans'") Then


                ' Matches text between a closing and an opening angle bracket, so "<p>你好</p>"
                ' yields 你好.
                Dim reg As New Regex("(?<=>)[^<>]+(?=<)")
                Dim allMatches = GetAllTextSegments(textPage, reg)

                ' Skips segments made only of characters from '0' through 'z', the listed
                ' punctuation, and whitespace. For example, "Page 2" is skipped.
                Dim ignoreRegex = New Regex("^[0-z:;%',""=+?/().*{}&\-\.\s]+$")
                Parallel.ForEach(allMatches, Sub(currentElement)
                                                                ' Two threads can both miss the same text and run
                                                                ' the tool twice. TryAdd keeps whichever result
                                                                ' arrives first.
                                                                If Not String.IsNullOrWhiteSpace(currentElement.Value) AndAlso Not ignoreRegex.IsMatch(currentElement.Value) AndAlso Not TwoLinePhrases(Me.Romanization).ContainsKey(currentElement.Value) Then
                                                                    TwoLinePhrases(Me.Romanization).TryAdd(currentElement.Value, Me.GetSecondLine(currentElement))
                                                                End If
                                                            End Sub)

                ' Segments that were skipped, such as whitespace or ASCII text, are not in the
                ' cache and are kept unchanged.
                textPage = reg.Replace(textPage, Function(matchedElement) (If(Not TwoLinePhrases(Me.Romanization).ContainsKey(matchedElement.Value), matchedElement.Value, TwoLinePhrases(Me.Romanization)(matchedElement.Value))))

                Return textPage
            End If
        End If

        Return textPage
    End Function

    Private Function GetAllTextSegments(ByVal textPage As String, ByVal phrasesRegex As Regex) As MatchCollection
        Return phrasesRegex.Matches(textPage)
    End Function

    Private Function GetSecondLine(ByVal ChineseText As Match) As String
        ' One process runs per segment. Disposing the writer closes stdin, which tells the tool
        ' its input has ended so that ReadToEnd can return.
        Using P = New Process
            P.StartInfo = Me.startInfo
            P.Start()
            ' Stderr is read in the background so the tool never blocks on a full pipe.
            P.BeginErrorReadLine()

            ' UTF8Encoding(False) keeps a byte order mark from being written ahead of the text.
            Using wr = New StreamWriter(P.StandardInput.BaseStream, New UTF8Encoding(False)) With {.AutoFlush = True}
                wr.WriteLine(ChineseText.Value)
            End Using

            Using sr = P.StandardOutput
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

End Class
