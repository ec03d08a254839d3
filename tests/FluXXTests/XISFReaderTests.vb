Imports System.IO.Compression
Imports System.Text
Imports FITSIO
Imports FluXX

Public Class XISFReaderTests

    ''' <summary>
    ''' The samples 0, 5000, … 55000 fill the 4×3 frame row by row.
    ''' </summary>
    Private Shared ReadOnly pixels As UShort() = Enumerable.Range(0, 12).Select(Function(i) CUShort(i * 5000)).ToArray

    ' A monolithic XISF file of the 4x3 UInt16 Gray frame, its data block attached as given.
    Friend Shared Function WriteXISF(name As String, block As Byte(), method As String, compression As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), name & ".xisf")
        ' The file starts with an 8-byte signature, a 4-byte header length and 4 reserved bytes,
        ' 16 bytes in all. The XML, all ASCII, is padded to 4096 − 16 = 4080 bytes, so the data
        ' block starts exactly at the offset the location attribute declares.
        Const dataOffset As Integer = 4096
        Dim xml As String = "<?xml version=""1.0"" encoding=""UTF-8""?><xisf version=""1.0"">" &
            "<Image geometry=""4:3:1"" sampleFormat=""UInt16"" colorSpace=""Gray"" location=""attachment:" & dataOffset & ":" & block.Length & """" &
            If(compression Is Nothing, "", " compression=""" & compression & """") & ">" &
            "<Property id=""Observation:Object:Name"" type=""String"">M 67</Property>" &
            "<FITSKeyword name=""OBJECT"" value=""'M 67'"" comment=""""/></Image>" &
            "<Metadata><Property id=""XISF:CreatorOS"" type=""String"">Windows</Property>" &
            If(method Is Nothing, "", "<Property id=""XISF:CompressionMethod"" type=""String"">" & method & "</Property>") &
            "</Metadata></xisf>"
        Dim header As Byte() = Encoding.UTF8.GetBytes(xml.PadRight(dataOffset - 16))
        Using fs As New FileStream(file, FileMode.Create), bw As New BinaryWriter(fs)
            bw.Write(Encoding.ASCII.GetBytes("XISF0100"))
            ' The header length is written as a 32-bit unsigned value, followed by a zero reserved
            ' word.
            bw.Write(CUInt(header.Length))
            bw.Write(0UI)
            bw.Write(header)
            bw.Write(block)
        End Using
        Return file
    End Function

    Friend Shared Function Raw() As Byte()
        ' BlockCopy copies each UInt16 as two bytes in the machine's byte order, 24 bytes for the
        ' 12 samples.
        Dim b(pixels.Length * 2 - 1) As Byte
        Buffer.BlockCopy(pixels, 0, b, 0, b.Length)
        Return b
    End Function

    Private Shared Function Zlib(data As Byte()) As Byte()
        Using ms As New MemoryStream
            ' A zlib stream is built as a two-byte header, then raw deflate data, then the
            ' Adler-32 of the uncompressed bytes. The DeflateStream leaves ms open and must be
            ' disposed before the checksum, so its last block is written first.
            ms.WriteByte(&H78) : ms.WriteByte(&H9C)
            Using ds As New DeflateStream(ms, CompressionMode.Compress, True)
                ds.Write(data, 0, data.Length)
            End Using
            Dim a As UInteger = 1, b As UInteger = 0
            For Each x In data
                ' Adler-32: a sums the bytes starting from 1, and b sums the running a, both
                ' modulo 65521. For a single byte 5, a = 6 and b = 6, giving 0x00060006.
                a = (a + x) Mod 65521UI : b = (b + a) Mod 65521UI
            Next
            Dim adler As UInteger = (b << 16) Or a
            ' The checksum is written most significant byte first.
            For shift As Integer = 24 To 0 Step -8
                ms.WriteByte(CByte((adler >> shift) And &HFF))
            Next
            Return ms.ToArray
        End Using
    End Function

    Private Shared Function Shuffle(data As Byte(), itemSize As Integer) As Byte()
        ' Shuffling groups byte k of every item together. For 12 two-byte samples, the first bytes
        ' go to res(0..11) and the second bytes to res(12..23).
        Dim n As Integer = data.Length \ itemSize
        Dim res(data.Length - 1) As Byte
        For i As Integer = 0 To n - 1
            For k As Integer = 0 To itemSize - 1
                res(k * n + i) = data(i * itemSize + k)
            Next
        Next
        Return res
    End Function

    ''' <summary>
    ''' The OBJECT keyword comes from the FITSKeyword element. The frame is converted to a FITS file
    ''' beside the XISF file and read back as singles.
    ''' </summary>
    Private Shared Function Converted(file As String) As Single(,)
        Using x As New XISFReader
            x.read(file)
            Assert.True(x.valid)
            Assert.Equal("M 67", x.header.getString("OBJECT"))
            Dim fit As String = Path.ChangeExtension(file, ".fit")
            x.convertToFITS(fit, True)
            Return New FITSImage(fit, True).getArrayOfSingle()
        End Using
    End Function

    <Fact>
    Public Sub UncompressedZlibShuffledAndLz4FramesGiveTheSamePixels()
        Dim raw As Byte() = XISFReaderTests.Raw()
        Dim plain = Converted(WriteXISF("plain", raw, Nothing, Nothing))
        Assert.Equal(4, plain.GetLength(0))
        ' UInt16 samples come back divided by 65535. GetLength(0) is 4, the width, so the first
        ' index is x. plain(3, 2) is the last sample, 55000, and plain(1, 0) is the second, 5000.
        Assert.Equal(55000.0F / 65535.0F, plain(3, 2), 5)
        Assert.Equal(5000.0F / 65535.0F, plain(1, 0), 5)
        ' Each variant declares its compression as codec:uncompressed size, with :2 as the item
        ' size when shuffled. zlibshbare omits the CompressionMethod property, so only the image's
        ' compression attribute tells the reader how to decode it.
        Dim variants = {
            WriteXISF("zlib", Zlib(raw), "zlib", "zlib:" & raw.Length),
            WriteXISF("zlibsh", Zlib(Shuffle(raw, 2)), "zlib+sh", "zlib+sh:" & raw.Length & ":2"),
            WriteXISF("zlibshbare", Zlib(Shuffle(raw, 2)), Nothing, "zlib+sh:" & raw.Length & ":2"),
            WriteXISF("lz4", LZ4.LZ4Codec.Encode(raw, 0, raw.Length), "lz4", "lz4:" & raw.Length)}
        For Each file In variants
            ' Every compressed variant must decode to exactly the pixels of the uncompressed file.
            Assert.Equal(plain, Converted(file))
        Next
    End Sub

End Class
