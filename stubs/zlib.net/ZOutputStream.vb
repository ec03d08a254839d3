' Stand-in for the zlib.net library (ComponentAce), which no package registry here serves: only the
' members that FluXX calls. The framework's DeflateStream inflates the zlib data.
Imports System.IO
Imports System.IO.Compression

''' <summary>A stream that inflates the zlib data written to it into the output stream, on Flush or Dispose.</summary>
Public Class ZOutputStream
    Inherits Stream

    Private ReadOnly output As Stream
    Private ReadOnly pending As New MemoryStream

    Public Sub New(output As Stream)
        Me.output = output
    End Sub

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        pending.Write(buffer, offset, count)
    End Sub

    Public Overrides Sub Flush()
        If pending.Length < 2 Then Return
        ' The two bytes of the zlib header come before the deflate data.
        pending.Position = 2
        Using inflater As New DeflateStream(pending, CompressionMode.Decompress, True)
            inflater.CopyTo(output)
        End Using
        pending.SetLength(0)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Flush()
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean = False
    Public Overrides ReadOnly Property CanSeek As Boolean = False
    Public Overrides ReadOnly Property CanWrite As Boolean = True
    Public Overrides ReadOnly Property Length As Long
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides Property Position As Long
        Get
            Throw New NotSupportedException
        End Get
        Set(value As Long)
            Throw New NotSupportedException
        End Set
    End Property
    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Throw New NotSupportedException
    End Function
    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotSupportedException
    End Function
    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException
    End Sub
End Class
