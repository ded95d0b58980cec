Imports Xunit

Public Class CompressionTests
    <Fact>
    Public Sub CompressedTextComesBackWholeThoughLongerThanOneRead()
        ' Numbers scattered by i * 7919 Mod 100003, so i = 2 gives 15838, make a long and varied
        ' text.
        Dim text As String = String.Join(" ", Enumerable.Range(0, 50000).Select(Function(i) (i * 7919L Mod 100003).ToString()))

        Assert.Equal(text, Compression.Decompress(Compression.Compress(text)))
    End Sub
End Class
