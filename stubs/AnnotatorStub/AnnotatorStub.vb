' A stand-in for the annotator programs that TwoLine starts (annotator.exe for Pinyin,
' annozhuyin.exe for Zhuyin, annocant.exe for Sydney Lau), which can't be had here. The build
' copies it under each of the three names. It reads UTF-8 text on standard input and writes it
' back as ruby markup, each character beyond ASCII with a second line made of the name it ran under
' and the character's code point: no real romanization.
Imports System.IO
Imports System.Text

Module AnnotatorStub
    Sub Main()
        Dim programName As String = Path.GetFileNameWithoutExtension(Environment.ProcessPath)
        ' Plain UTF-8, as the annotators read it: a byte order mark is read as a character.
        Dim text As String = New StreamReader(Console.OpenStandardInput(), New UTF8Encoding(False), False).ReadToEnd()

        Dim output As New StringBuilder
        For Each character As Rune In text.EnumerateRunes()
            If character.IsAscii Then
                output.Append(character.ToString())
            Else
                output.AppendFormat("<ruby>{0}<rt>{1} {2:X4}</rt></ruby>", character, programName, character.Value)
            End If
        Next

        Using writer As New StreamWriter(Console.OpenStandardOutput(), New UTF8Encoding(False))
            writer.Write(output.ToString())
        End Using
    End Sub
End Module
