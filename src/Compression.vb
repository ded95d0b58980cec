' Converts text to and from gzip-compressed UTF-8 in two separate formats. The byte-array pair
' passes the raw gzip stream. The string pair wraps it as Base64 behind a 4-byte header that holds
' the uncompressed byte count. Output of one pair cannot be read by the other.
Imports System.IO
Imports System.IO.Compression
Imports System.Text


Module Compression
    Function CompressStringToByte(ByVal text As String) As Byte()
        Dim buffer As Byte() = Encoding.UTF8.GetBytes(text)

        Using mStream = New MemoryStream()
            ' leaveOpen is True so mStream survives disposing gzStream. That disposal flushes the
            ' final gzip block, so ToArray must run after the inner End Using.
            Using gzStream = New GZipStream(mStream, CompressionMode.Compress, True)
                gzStream.Write(buffer, 0, buffer.Length)
            End Using
            Return mStream.ToArray()
        End Using
    End Function

    Function DecompressByteToString(ByVal compressedBytes As Byte()) As String
        Using stream As MemoryStream = New MemoryStream(compressedBytes)
            Using outstream As MemoryStream = New MemoryStream()
                Using gzStream As GZipStream = New GZipStream(stream, CompressionMode.Decompress)
                    gzStream.CopyTo(outstream)
                End Using
                Return New String(Encoding.UTF8.GetChars(outstream.ToArray()))
            End Using
        End Using
    End Function

    Public Function Compress(ByVal text As String) As String
        Dim raw() As Byte = Encoding.UTF8.GetBytes(text)
        Dim memoryStream As New MemoryStream()
        Using gzipStream As New GZipStream(memoryStream, CompressionMode.Compress, True)
            gzipStream.Write(raw, 0, raw.Length)
        End Using
        memoryStream.Position = 0

        ' A VB array bound is the last index, so Length - 1 gives exactly Length bytes.
        Dim compressedData(memoryStream.Length - 1) As Byte

        memoryStream.Read(compressedData, 0, compressedData.Length)

        ' The bound Length + 3 gives Length + 4 bytes: 4 header bytes, then the gzip data from
        ' offset 4. For example, 20 compressed bytes become a 24-byte buffer.
        Dim gzBuffer(compressedData.Length + 3) As Byte
        System.Buffer.BlockCopy(compressedData, 0, gzBuffer, 4, compressedData.Length)
        ' The header holds the UTF-8 byte count, not the character count, in BitConverter's
        ' machine byte order, which Decompress reads back the same way.
        System.Buffer.BlockCopy(BitConverter.GetBytes(raw.Length), 0, gzBuffer, 0, 4)
        Return Convert.ToBase64String(gzBuffer)
    End Function

    Public Function Decompress(ByVal compressedText As String) As String
        Dim gzBuffer() As Byte = Convert.FromBase64String(compressedText)
        Using memoryStream As New MemoryStream()
            ' The stored count sizes the output buffer exactly.
            Dim dataLength As Integer = BitConverter.ToInt32(gzBuffer, 0)
            memoryStream.Write(gzBuffer, 4, gzBuffer.Length - 4)

            Dim buffer(dataLength - 1) As Byte
            memoryStream.Position = 0
            Using gzipStream As New GZipStream(memoryStream, CompressionMode.Decompress)
                ' ReadExactly throws EndOfStreamException if the stream ends before dataLength
                ' bytes are produced.
                gzipStream.ReadExactly(buffer, 0, buffer.Length)
            End Using

            Return Encoding.UTF8.GetString(buffer)
        End Using
    End Function
End Module
