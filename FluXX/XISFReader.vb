Imports System.IO
Imports System.Xml
Imports FITSIO
Imports ImageData
Imports ComponentAce.Compression.Libs.zlib
Imports System.Reflection
Imports LZ4

''' <summary> 
''' XISF file information as found in its header
''' </summary> 
Public Class XISFReader : Implements IDisposable

    ''' <summary>
    ''' Parses the XISF file signature and reads the two header fields that follow it, leaving the
    ''' stream positioned at the start of the XML header.
    ''' </summary>
    Private Class XISFFileSignature
        Private Const XISFSignature_1 As String = "XISF0100"
        Public magic As Byte()
        Public headerLength As UInteger
        Public reserved As UInteger
        Public valid As Boolean
        Public message As String

        Sub New()

        End Sub

        ''' <summary>
        ''' Expects the stream at offset zero. The first eight bytes are compared with the signature
        ''' one character at a time. Because valid is combined with And, a single mismatch keeps it
        ''' False for the rest of the loop. Any read error is caught and reported through valid and
        ''' message instead of being thrown.
        ''' </summary>
        Sub New(fs As FileStream)
            Try
                valid = True
                ReDim magic(XISFSignature_1.Length - 1)
                fs.Read(magic, 0, magic.Length)
                For i As Integer = 0 To magic.Length - 1
                    valid = valid And Chr(magic(i)) = XISFSignature_1.Chars(i)
                    If Not valid Then
                        If i < 4 Then
                            message = "Not a monolithic XISF file."
                        Else
                            message = "Not an XISF version 1.0 file."
                        End If
                    End If
                Next
                If valid Then
                    ' BinaryReader reads little-endian, matching the XISF header length and
                    ' reserved fields. After these two reads the stream sits sixteen bytes in,
                    ' where the XML header begins.
                    Dim br As New BinaryReader(fs)
                    headerLength = br.ReadUInt32
                    reserved = br.ReadUInt32
                End If
            Catch ex As Exception
                valid = False
                message = ex.Message
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' The values follow the FITS BITPIX convention: positive for integer bit width, negative for
    ''' IEEE floating point.
    ''' </summary>
    Private Enum sampleFormats
        UInt16 = 16
        Float32 = -32
        Float64 = -64
    End Enum

    ''' <summary>
    ''' Property names must match the XML attribute names of the Image element exactly, because
    ''' readAttributes fills them by reflection. An attribute missing from the element leaves its
    ''' property Nothing.
    ''' </summary>
    Private Class xisfAttributes
        Public Property bounds As String
        Public Property checksum As String
        Public Property colorSpace As String
        Public Property compression As String
        Public Property geometry As String
        Public Property location As String
        Public Property sampleFormat As String

        Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Property names must match the part after the colon in a metadata Property id, such as
    ''' CreatorOS in "XISF:CreatorOS". The Object-typed properties accept whatever value type
    ''' Convert.ChangeType produces.
    ''' </summary>
    Private Class xisfMetadata
        Public Property CreationTime As String
        Public Property CreatorApplication As String
        Public Property CreatorModule As String
        Public Property CreatorOS As String
        Public Property BlockAlignmentSize As Object
        Public Property MaxInlineBlockSize As Object
        Public Property CompressionMethod As String
        Public Property CompressionLevel As Integer
        Public Property AbstractCompressionLevel As Object
        Public Property ChecksumMethod As Object

        Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Holds the pixel bytes, either raw or after decompression; Nothing means no usable data, and
    ''' valid depends on that.
    ''' </summary>
    Private buffer_ As Byte() = Nothing
    Private columns_ As Integer
    Private header_ As FITSHeader
    Private layers_ As Integer
    Private rows_ As Integer

    Sub New()

    End Sub
    Public ReadOnly Property buffer As Byte()
        Get
            Return buffer_
        End Get
    End Property
    Public ReadOnly Property geometry As String
        Get
            Return Attributes.geometry
        End Get
    End Property
    Public ReadOnly Property header As FITSHeader
        Get
            Return header_
        End Get
    End Property

    Public ReadOnly Property sampleFormat As String
        Get
            Return Attributes.sampleFormat
        End Get
    End Property
    Public ReadOnly Property colorSpace As String
        Get
            Return Attributes.colorSpace
        End Get
    End Property
    Public ReadOnly Property columns As Integer
        Get
            Return columns_
        End Get
    End Property
    Public ReadOnly Property location As String
        Get
            Return Attributes.location
        End Get
    End Property
    Public ReadOnly Property layers As Integer
        Get
            Return layers_
        End Get
    End Property
    Public ReadOnly Property rows As Integer
        Get
            Return rows_
        End Get
    End Property

    ' metadata properties
    Public ReadOnly Property CreationTime As String
        Get
            Return metadata.CreationTime
        End Get
    End Property
    Public ReadOnly Property CreatorApplication As String
        Get
            Return metadata.CreatorApplication
        End Get
    End Property
    Public ReadOnly Property CreatorModule As String
        Get
            Return metadata.CreatorModule
        End Get
    End Property
    Public ReadOnly Property CreatorOS As String
        Get
            Return metadata.CreatorOS
        End Get
    End Property
    Public ReadOnly Property BlockAlignmentSize()
        Get
            Return metadata.BlockAlignmentSize
        End Get
    End Property
    Public ReadOnly Property MaxInlineBlockSize()
        Get
            Return metadata.MaxInlineBlockSize
        End Get
    End Property
    ''' <summary>
    ''' Any failed or unsupported decompression sets buffer_ to Nothing, so this also turns False in
    ''' that case.
    ''' </summary>
    Public ReadOnly Property valid As Boolean
        Get
            Return buffer IsNot Nothing
        End Get
    End Property

    Private metadata As New xisfMetadata
    Private filename_ As String

    Private Attributes As New xisfAttributes
    ''' <summary>
    ''' Bytes per sample. readImage sets it from sampleFormat, and the third field of the
    ''' compression attribute can then override it. It also serves as the item size for byte
    ''' unshuffling.
    ''' </summary>
    Private wordLen As Integer
    ''' <summary>
    ''' Handle the header of a XISF image file
    ''' </summary>
    ''' <param name="filename">path to XISF file</param>
    Public Sub read(filename As String)

        ' Header, buffer and word length are reset first, so a reader used again does not mix in
        ' data from an earlier file.
        filename_ = filename

        header_ = New FITSHeader
        buffer_ = Nothing
        wordLen = 0
        Using fs As New FileStream(filename_, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim signature As New XISFFileSignature(fs)
            If Not signature.valid Then
                MsgBox("Error reading from XISF: " & signature.message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                Exit Sub
            End If
            Dim xset As New XmlReaderSettings
            xset.IgnoreComments = True
            xset.IgnoreProcessingInstructions = True
            xset.IgnoreWhitespace = True
            ' The XmlReader starts at the stream's current position, just after the sixteen-byte
            ' signature block, so it sees only the XML header.
            Using xr As XmlReader = XmlReader.Create(fs, xset)
                Do While xr.Read
                    Select Case xr.NodeType
                        Case XmlNodeType.Element
                            If xr.Name = "xisf" Then
                                readXISF(xr)
                                ' Stops as soon as the xisf element has been handled, so the XML
                                ' reader does not try to parse the binary data that follows the
                                ' header.
                                Exit Do
                            End If
                        Case XmlNodeType.Text
                    End Select
                Loop
                ' An attached block has the form "attachment:offset:length"; for example,
                ' "attachment:4096:8192" reads 8192 bytes starting at byte 4096. Other location
                ' forms are not read here; any Data element text has already been decoded by
                ' readImage.
                Dim st() As String = Split(Attributes.location, ":")
                If st.Length = 3 AndAlso st(0) = "attachment" Then
                    Dim offset As Integer = st(1)
                    Dim bufLen As Integer = st(2)
                    ' The sum is computed as a Long so that a large offset plus a large length
                    ' cannot overflow Integer before it is compared with the file length.
                    If offset < 0 OrElse bufLen < 0 OrElse CLng(offset) + CLng(bufLen) > fs.Length Then
                        MsgBox("Error reading from XISF: the attached data block lies outside the file.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                        Exit Sub
                    End If
                    ' The position is set explicitly because the XmlReader may have read ahead in
                    ' the stream past the end of the header.
                    fs.Position = offset
                    ReDim buffer_(bufLen - 1)
                    fs.Read(buffer_, 0, bufLen)
                End If
                Dim originalLen As Integer = 0
                If Not String.IsNullOrEmpty(Attributes.compression) Then
                    ' The form is "codec:uncompressedSize" with an optional ":itemSize"; for
                    ' example, "lz4:1000" gives originalLen 1000 and keeps the wordLen taken from
                    ' sampleFormat.
                    st = Split(Attributes.compression, ":")
                    originalLen = st(1)
                    If st.Length > 2 Then
                        wordLen = st(2)
                    End If
                End If

                ' The block's own compression attribute names its codec, e.g. "zlib+sh:24:2".
                If buffer IsNot Nothing And Not String.IsNullOrEmpty(Attributes.compression) Then
                    ' The uncompressed length is required because the LZ4 decoder needs the output
                    ' size in advance.
                    If originalLen > 0 Then
                        buffer_ = decompress(buffer_, wordLen, Attributes.compression, originalLen)
                    Else
                        MsgBox("XISF error, the original file length is onknown. Decompression " & Attributes.compression & " skipped", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Compression attribute missing")
                    End If

                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Chooses the codec from the text before the first colon. A codec other than zlib or lz4
    ''' returns Nothing without unshuffling. A decoding failure shows a message and also gives
    ''' Nothing, which the caller stores in buffer_, so valid becomes False.
    ''' </summary>
    Private Function decompress(inBuf As Byte(), wordLen As Integer, compressionMethod As String, outBufferLen As Integer) As Byte()

        Dim outBuf As Byte() = Nothing
        ' methodName is the first part of the compressionMethod
        Dim methodName As String = Split(compressionMethod, ":")(0)
        If methodName.StartsWith("zlib") Then
            Try
                Using outStream As New MemoryStream()
                    Using inStream As New MemoryStream(inBuf)
                        ' Created without a compression level, ZOutputStream inflates whatever is
                        ' written to it into outStream. The result is taken after the flush, while
                        ' the streams are still open.
                        Using ds As New ZOutputStream(outStream)
                            ' http://www.componentace.com/zlib_.NET.htm
                            CopyStream(inStream, ds)
                            ds.Flush()
                            outBuf = outStream.ToArray
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                outBuf = Nothing
                MsgBox("Error in decompression sub, method " & methodName & vbCrLf & ex.Message)
            End Try
        ElseIf methodName.StartsWith("lz4") Then
            Try
                outBuf = LZ4Codec.Decode(inBuf, 0, inBuf.Length, outBufferLen)
            Catch ex As Exception
                outBuf = Nothing
                MsgBox("Error in decompression sub, method " & methodName & vbCrLf & ex.Message)
            End Try

        Else
            Return Nothing
        End If

        ' the method xisf-zlib+sh (and others) interleave bytes
        If compressionMethod.Contains("+sh") And wordLen > 0 And outBuf IsNot Nothing Then
            Dim unshuffledBuf As Byte() = New Byte(outBuf.Length - 1) {}
            unshuffle(outBuf, unshuffledBuf, wordLen)
            outBuf = unshuffledBuf
        End If
        Return outBuf
    End Function

    ''' <summary>
    ''' Copies the stream in 65536-byte chunks, because a VB upper bound of 65535 gives that many
    ''' elements. The last pass writes zero bytes and ends the loop.
    ''' </summary>
    Public Shared Sub CopyStream(input As Stream, ByVal output As Stream)
        Dim chunk As Byte() = New Byte(65535) {}
        Dim bytesRead As Integer
        Do
            bytesRead = input.Read(chunk, 0, chunk.Length)
            output.Write(chunk, 0, bytesRead)
        Loop While bytesRead <> 0
        output.Flush()
    End Sub


    ''' <summary>
    ''' Reverses byte shuffling, in which all first bytes of the items are stored, then all second
    ''' bytes, and so on. With itemSize 2 and input A0 B0 A1 B1 T, packetSize is 2 and the output is
    ''' A0 A1 B0 B1 T. The trailing bytes that do not fill a whole item are copied unchanged.
    ''' </summary>
    Private Sub unshuffle(ByRef inBuf As Byte(), ByRef outBuf As Byte(), itemSize As Integer)
        Dim packetSize As Integer = inBuf.Length \ itemSize
        Dim nn As Integer = 0
        Dim mm As Integer = 0
        For ii As Integer = 0 To itemSize - 1
            mm = ii
            For jj As Integer = 0 To packetSize - 1
                outBuf(mm) = inBuf(nn)
                mm += itemSize
                nn += 1
            Next
        Next
        For kk As Integer = packetSize * itemSize To inBuf.Length - 1
            outBuf(kk) = inBuf(kk)
        Next
    End Sub
    ''' <summary>
    ''' Sends Image and Metadata children to their readers. Each of those returns after its own end
    ''' tag, so the first end element seen here is normally the closing xisf tag.
    ''' </summary>
    Private Sub readXISF(xr As XmlReader)
        Do While xr.Read
            Select Case xr.NodeType
                Case XmlNodeType.Element
                    If xr.Name = "Image" Then
                        readImage(xr)
                    ElseIf xr.Name = "Metadata" Then
                        readMetaData(xr)
                    End If
                Case XmlNodeType.Text
                Case XmlNodeType.EndElement
                    Exit Do
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Every xisfAttributes property is overwritten, so an attribute absent from this element
    ''' clears any earlier value to Nothing.
    ''' </summary>
    Private Sub readAttributes(reader As Xml.XmlReader)
        Dim pl As PropertyInfo() = GetType(xisfAttributes).GetProperties
        For Each pi In pl
            Dim attr As String = reader.GetAttribute(pi.Name)
            pi.SetValue(Attributes, attr)
        Next
    End Sub
    Private Sub readImage(reader As Xml.XmlReader)
        readAttributes(reader)
        ' Geometry is "width:height:channels"; for example, "640:480:1" gives 640 columns, 480
        ' rows and 1 layer.
        Dim t() As String = Split(geometry, ":")
        columns_ = t(0)
        rows_ = t(1)
        layers_ = t(2)

        Do While reader.Read()
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    If reader.Name = "Data" Then
                        Do While reader.Read
                            If reader.NodeType = XmlNodeType.Text Then
                                ' The text of a Data element is base64-encoded pixel data, decoded
                                ' straight into the buffer.
                                buffer_ = Convert.FromBase64String(reader.Value)
                            End If
                            If reader.NodeType = XmlNodeType.EndElement Then
                                Exit Do
                            End If
                        Loop
                    ElseIf reader.Name = "FITSKeyword" Then
                        ' Each FITSKeyword element becomes a card in the FITS header, keeping its
                        ' name, value and comment.
                        Dim fc As New FITSCard(reader.GetAttribute("name"), reader.GetAttribute("value"), reader.GetAttribute("comment"))
                        header_.Add(fc)
                    ElseIf reader.Name = "DisplayFunction" Then
                    ElseIf reader.Name = "Resolution" Then
                    End If
                Case XmlNodeType.Text
                Case XmlNodeType.EndElement
                    ' A child with text content, such as a string Property, ends before the Image.
                    If reader.Name = "Image" Then Exit Do

            End Select

        Loop

        ' A sample format not listed here leaves wordLen at 0, which convertToFITS rejects.
        If sampleFormat = "UInt16" Then
            wordLen = 2
        ElseIf sampleFormat = "UInt32" Then
            wordLen = 4
        ElseIf sampleFormat = "Float32" Then
            wordLen = 4
        ElseIf sampleFormat = "Float64" Then
            wordLen = 8
        End If
    End Sub
    ''' <summary>
    ''' Fills xisfMetadata properties chosen by the id suffix. String values come from the following
    ''' text node; other types are converted from the value attribute with the System type of that
    ''' name. For example, type "Int32" with value "6" becomes an Integer.
    ''' </summary>
    Private Sub readMetaData(xr As Xml.XmlReader)
        Do While xr.Read()
            Select Case xr.NodeType
                Case XmlNodeType.Element
                    If xr.Name = "Property" Then
                        ' Any error here, such as an id without a colon or a failed conversion, is
                        ' swallowed, so that property is simply skipped.
                        Try
                            Dim propertyLongName As String = xr.GetAttribute("id")
                            If Not String.IsNullOrEmpty(propertyLongName) Then
                                Dim p1 As String = Split(propertyLongName, ":")(0)
                                Dim p2 As String = Split(propertyLongName, ":")(1)
                                Dim pi As PropertyInfo = metadata.GetType.GetProperty(p2)
                                If pi IsNot Nothing Then
                                    Dim dataType As String = xr.GetAttribute("type")
                                    If dataType = "String" Then
                                        xr.Read()
                                        pi.SetValue(metadata, xr.Value)
                                    Else
                                        Dim ob As String = xr.GetAttribute("value")
                                        Dim ct As Type = Type.GetType("System." & dataType)
                                        If ct IsNot Nothing Then
                                            Dim val As Object = Convert.ChangeType(ob, ct)
                                            pi.SetValue(metadata, val)
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Case XmlNodeType.EndElement
                    If xr.Name = "Metadata" Then
                        Exit Do
                    End If
            End Select
        Loop

    End Sub

    ''' <summary>
    ''' Writes a single-plane float FITS image of columns by rows. It throws with a message unless
    ''' the data is valid, the creator OS is "Windows", the color space is "Gray" and a word length
    ''' is known.
    ''' </summary>
    Public Sub convertToFITS(filename As String, overwrite As Boolean)
        If valid Then
            If metadata.CreatorOS = "Windows" Then
                If Attributes.colorSpace = "Gray" Then
                    If wordLen > 0 Then
                        Dim outFile As New FITSImage(BitpixNums.BITPIX_FLOAT, columns, rows)
                        outFile.SaveDirect(filename, getNormalizedPixelArray, overwrite)
                    Else
                        Throw New Exception("The sampleformat '" & sampleFormat & "' is not supported")
                    End If
                Else
                    Throw New Exception("File is not single layer grayscale or invalid data format")
                End If
            Else
                Throw New Exception("File is not created by Windows")
            End If
        Else
            Throw New Exception("File is not valid")
        End If
    End Sub

    ''' <summary>
    ''' Returns an Object holding a Single or Double array with one element per pixel. Float samples
    ''' are copied as they are; unsigned integers are scaled into the range 0 to 1.
    ''' </summary>
    Public Function getNormalizedPixelArray()
        Dim pixelArray As Object = Nothing
        ' Products are computed as Long to avoid overflow; for example, 640 by 480 UInt16 pixels
        ' need 614,400 bytes.
        If buffer IsNot Nothing AndAlso (rows_ < 0 OrElse columns_ < 0 OrElse CLng(rows_) * CLng(columns_) * CLng(Math.Max(wordLen, 0)) > buffer.Length) Then
            Throw New Exception("The pixel data is shorter than the image geometry")
        End If
        Dim pixNum As Integer = rows_ * columns_
        Using ms As New MemoryStream(buffer)
            Using br As BinaryReader = New BinaryReader(ms)
                If sampleFormat = "Float32" Then
                    Dim data(pixNum - 1) As Single
                    ' BlockCopy copies raw bytes, so the floats keep the byte order of the buffer.
                    System.Buffer.BlockCopy(buffer, 0, data, 0, pixNum * wordLen)
                    pixelArray = data
                ElseIf sampleFormat = "Float64" Then
                    Dim data(pixNum - 1) As Double
                    System.Buffer.BlockCopy(buffer, 0, data, 0, pixNum * wordLen)
                    pixelArray = data
                Else
                    Dim data(pixNum - 1) As Single ' normalize to 0-1
                    If sampleFormat = "UInt16" And wordLen = 2 Then
                        ' Dividing by 65535 maps 65535 to 1.0 and 32768 to about 0.50001.
                        Dim r As Single = 1.0F / 65535.0F
                        For i As Integer = 0 To pixNum - 1
                            Dim u16 As UInt16 = br.ReadUInt16
                            data(i) = u16 * r
                        Next
                    ElseIf sampleFormat = "UInt16" And wordLen = 4 Then
                        Dim r As Single = 1.0F / 65535.0F
                        For i As Integer = 0 To pixNum - 1
                            Dim u16 As UInt16 = br.ReadUInt16
                            data(i) = u16 * r
                            br.ReadUInt16()
                        Next
                    ElseIf sampleFormat = "UInt32" And wordLen = 4 Then
                        ' The factor is computed in Double so that large 32-bit values keep
                        ' precision until they are stored as Single.
                        Dim r As Double = 1.0 / 4294967295.0
                        For i As Integer = 0 To pixNum - 1
                            Dim u32 As UInt32 = br.ReadUInt32
                            data(i) = u32 * r
                        Next
                    End If
                    pixelArray = data
                End If
            End Using
        End Using
        Return pixelArray
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the buffer reference is released; disposedValue makes repeated calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                buffer_ = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
End Class
''' <summary>
''' Describes a routine that takes a WorkItem and returns nothing.
''' </summary>
Public Delegate Sub WorkProcess(wfe As WorkItem)
