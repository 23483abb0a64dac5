' Stand-in for Microsoft SQL Server: byte readers and writers for the TDS protocol
' (little-endian values, UTF-16 strings) that System.Data.SqlClient speaks.
Imports System.IO
Imports System.Text

''' <summary>Reads the payload of one TDS message.</summary>
Public Class TdsReader
    ''' <summary>
    ''' TdsReader walks a payload from a Position that each Read method advances, and TdsWriter
    ''' appends to a growing buffer. Numbers go through BitConverter, so they are little-endian only
    ''' on a little-endian host. Strings are UTF-16, prefixed with a byte or 16-bit character count.
    ''' </summary>
    Private ReadOnly data As Byte()
    Public Position As Integer

    Public Sub New(data As Byte())
        Me.data = data
    End Sub

    Public ReadOnly Property Length As Integer
        Get
            Return data.Length
        End Get
    End Property

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= data.Length
        End Get
    End Property

    Public Function PeekByte() As Byte
        Return data(Position)
    End Function

    Public Function ReadByte() As Byte
        Dim b = data(Position)
        Position += 1
        Return b
    End Function

    Public Function ReadBytes(count As Integer) As Byte()
        If count < 0 OrElse Position + count > data.Length Then Throw New EndOfStreamException("TDS payload too short")
        Dim b(count - 1) As Byte
        Array.Copy(data, Position, b, 0, count)
        Position += count
        Return b
    End Function

    Public Function ReadUInt16() As Integer
        Dim v = BitConverter.ToUInt16(data, Position)
        Position += 2
        Return v
    End Function

    Public Function ReadInt32() As Integer
        Dim v = BitConverter.ToInt32(data, Position)
        Position += 4
        Return v
    End Function

    Public Function ReadUInt32() As UInteger
        Dim v = BitConverter.ToUInt32(data, Position)
        Position += 4
        Return v
    End Function

    Public Function ReadUInt64() As ULong
        Dim v = BitConverter.ToUInt64(data, Position)
        Position += 8
        Return v
    End Function

    Public Function ReadUnicode(chars As Integer) As String
        Return Encoding.Unicode.GetString(ReadBytes(chars * 2))
    End Function

    ''' <summary>B_VARCHAR: a byte of characters, then UTF-16.</summary>
    Public Function ReadBVarChar() As String
        Return ReadUnicode(ReadByte())
    End Function
End Class

''' <summary>Builds the tokens of one TDS response.</summary>
Public Class TdsWriter
    Private ReadOnly ms As New MemoryStream()

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(ms.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Public Sub WriteByte(b As Integer)
        ms.WriteByte(CByte(b And &HFF))
    End Sub

    Public Sub WriteBytes(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub

    Public Sub WriteUInt16(v As Integer)
        WriteBytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Public Sub WriteInt16(v As Short)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub WriteInt32(v As Integer)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub WriteUInt32(v As UInteger)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub WriteInt64(v As Long)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub WriteUInt64(v As ULong)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub WriteBVarChar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 255 Then s = s.Substring(0, 255)
        WriteByte(s.Length)
        WriteBytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub WriteUsVarChar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 65535 Then s = s.Substring(0, 65535)
        WriteUInt16(s.Length)
        WriteBytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub WriteBVarByte(b As Byte())
        If b Is Nothing Then
            WriteByte(0)
        Else
            WriteByte(b.Length)
            WriteBytes(b)
        End If
    End Sub
End Class
