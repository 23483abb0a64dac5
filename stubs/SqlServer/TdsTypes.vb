' Stand-in for Microsoft SQL Server: TDS data types (TYPE_INFO and values) as SQL Server
' sends and receives them, converted to and from the engine's .NET values.
Imports System.Globalization
Imports System.Numerics
Imports System.Text

''' <summary>One TYPE_INFO of the TDS protocol.</summary>
Public Class TdsTypeInfo
    Public Const GUIDTYPE As Byte = &H24
    Public Const INTNTYPE As Byte = &H26
    Public Const BITNTYPE As Byte = &H68
    Public Const DECIMALNTYPE As Byte = &H6A
    Public Const NUMERICNTYPE As Byte = &H6C
    Public Const FLTNTYPE As Byte = &H6D
    Public Const MONEYNTYPE As Byte = &H6E
    Public Const DATETIMNTYPE As Byte = &H6F
    Public Const NTEXTTYPE As Byte = &H63
    Public Const BIGVARBINTYPE As Byte = &HA5
    Public Const BIGVARCHRTYPE As Byte = &HA7
    Public Const BIGCHARTYPE As Byte = &HAF
    Public Const NVARCHARTYPE As Byte = &HE7

    ''' <summary>SQL_Latin1_General_CP1_CI_AS (code page 1252).</summary>
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Type As Byte
    ''' <summary>Bytes of the value (fixed types) or maximum bytes (variable types).</summary>
    Public Length As Integer
    Public Precision As Integer
    Public Scale As Integer
    Public Collation As Byte()
    ''' <summary>A (max) type whose values go as partially length-prefixed chunks.</summary>
    Public IsPlp As Boolean

    Public Shared Function Fixed(type As Byte, length As Integer) As TdsTypeInfo
        Return New TdsTypeInfo With {.Type = type, .Length = length}
    End Function

    Public ReadOnly Property IsUnicode As Boolean
        Get
            Return Type = NVARCHARTYPE OrElse Type = NTEXTTYPE
        End Get
    End Property

    Public ReadOnly Property IsString As Boolean
        Get
            Return IsUnicode OrElse Type = BIGVARCHRTYPE OrElse Type = BIGCHARTYPE
        End Get
    End Property

    ''' <summary>The encoding of a non-Unicode string in this collation.</summary>
    Public Function AnsiEncoding() As Encoding
        Dim codePage = 1252
        ' SQL Server derives the code page from the sort ID for SQL collations whose fifth byte is
        ' nonzero. This stub looks up the LCID only when that byte is 0 and otherwise always uses
        ' code page 1252.
        If Collation IsNot Nothing AndAlso Collation.Length = 5 AndAlso Collation(4) = 0 Then
            Try
                Dim lcid = BitConverter.ToInt32(Collation, 0) And &HFFFFF
                codePage = New CultureInfo(lcid).TextInfo.ANSICodePage
            Catch ex As Exception
                codePage = 1252
            End Try
        End If
        Try
            Return Encoding.GetEncoding(codePage)
        Catch ex As Exception
            Return Encoding.Latin1
        End Try
    End Function

    ''' <summary>The lower-case T-SQL type name the engine knows this type by.</summary>
    Public Function SqlTypeName() As String
        Select Case Type
            Case INTNTYPE
                Select Case Length
                    Case 1 : Return "tinyint"
                    Case 2 : Return "smallint"
                    Case 8 : Return "bigint"
                    Case Else : Return "int"
                End Select
            Case BITNTYPE : Return "bit"
            Case FLTNTYPE : Return If(Length = 4, "real", "float")
            Case MONEYNTYPE : Return "money"
            Case DATETIMNTYPE : Return "datetime"
            Case GUIDTYPE : Return "uniqueidentifier"
            Case DECIMALNTYPE : Return "decimal"
            Case NUMERICNTYPE : Return "numeric"
            Case BIGVARCHRTYPE : Return "varchar"
            Case BIGCHARTYPE : Return "char"
            Case NVARCHARTYPE : Return "nvarchar"
            Case NTEXTTYPE : Return "ntext"
            Case BIGVARBINTYPE : Return "varbinary"
            Case Else : Return "nvarchar"
        End Select
    End Function

    ''' <summary>Characters for strings (-1 for max), bytes for binaries.</summary>
    Public Function SqlMaxLength() As Integer
        If IsPlp OrElse Type = NTEXTTYPE Then Return -1
        If Type = NVARCHARTYPE Then Return Length \ 2
        If IsString OrElse Type = BIGVARBINTYPE Then Return Length
        Return 0
    End Function

    ' ---------------------------------------------------------------- reading (RPC parameters)

    Public Shared Function Read(r As TdsReader) As TdsTypeInfo
        Dim ti As New TdsTypeInfo With {.Type = r.ReadByte()}
        Select Case ti.Type
            Case GUIDTYPE, INTNTYPE, BITNTYPE, FLTNTYPE, MONEYNTYPE, DATETIMNTYPE
                ti.Length = r.ReadByte()
                If ti.Length = 4 AndAlso (ti.Type = MONEYNTYPE OrElse ti.Type = DATETIMNTYPE) Then
                    ' SQL Server accepts MONEYN and DATETIMN parameters of length 4 (smallmoney
                    ' and smalldatetime), but this stub rejects them with NotSupportedException.
                    Throw New NotSupportedException(If(ti.Type = MONEYNTYPE, "smallmoney", "smalldatetime") & " parameters are not supported by this stand-in")
                End If
            Case DECIMALNTYPE, NUMERICNTYPE
                ti.Length = r.ReadByte()
                ti.Precision = r.ReadByte()
                ti.Scale = r.ReadByte()
            Case BIGVARCHRTYPE, BIGCHARTYPE, NVARCHARTYPE
                ti.Length = r.ReadUInt16()
                ti.IsPlp = ti.Length = &HFFFF
                ti.Collation = r.ReadBytes(5)
            Case BIGVARBINTYPE
                ti.Length = r.ReadUInt16()
                ti.IsPlp = ti.Length = &HFFFF
            Case NTEXTTYPE
                ti.Length = r.ReadInt32()
                ti.Collation = r.ReadBytes(5)
            Case Else
                ' Any other TYPE_INFO byte is refused here, for example the date, time, datetime2,
                ' datetimeoffset, nchar, text, image and xml parameter types, all of which SQL
                ' Server itself accepts in RPC parameters.
                Throw New NotSupportedException("TDS data type 0x" & ti.Type.ToString("X2") & " is not supported by this stand-in")
        End Select
        Return ti
    End Function

    Private Shared Function ReadPlp(r As TdsReader) As Byte()
        Dim total = r.ReadUInt64()
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New IO.MemoryStream()
        Do
            Dim chunk = CInt(r.ReadUInt32())
            If chunk = 0 Then Exit Do
            Dim b = r.ReadBytes(chunk)
            ms.Write(b, 0, b.Length)
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>Reads one value of this type; DBNull.Value for NULL.</summary>
    Public Function ReadValue(r As TdsReader) As Object
        Dim len As Integer
        Select Case Type
            Case GUIDTYPE, INTNTYPE, BITNTYPE, FLTNTYPE, MONEYNTYPE, DATETIMNTYPE, DECIMALNTYPE, NUMERICNTYPE
                len = r.ReadByte()
                If len = 0 Then Return DBNull.Value
            Case BIGVARCHRTYPE, BIGCHARTYPE, NVARCHARTYPE, BIGVARBINTYPE
                Dim bytes As Byte()
                If IsPlp Then
                    bytes = ReadPlp(r)
                    If bytes Is Nothing Then Return DBNull.Value
                Else
                    len = r.ReadUInt16()
                    If len = &HFFFF Then Return DBNull.Value
                    bytes = r.ReadBytes(len)
                End If
                Return BytesToValue(bytes)
            Case NTEXTTYPE
                len = r.ReadInt32()
                If len = -1 Then Return DBNull.Value
                Return BytesToValue(r.ReadBytes(len))
        End Select
        Dim b = r.ReadBytes(len)
        Select Case Type
            Case INTNTYPE
                Select Case len
                    Case 1 : Return b(0)
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case BITNTYPE : Return b(0) <> 0
            Case FLTNTYPE
                If len = 4 Then Return BitConverter.ToSingle(b, 0)
                Return BitConverter.ToDouble(b, 0)
            Case MONEYNTYPE
                Dim hi = CLng(BitConverter.ToInt32(b, 0))
                Dim lo = CLng(BitConverter.ToUInt32(b, 4))
                Return ((hi << 32) Or lo) / 10000D
            Case DATETIMNTYPE
                Return DecodeDateTime(BitConverter.ToInt32(b, 0), BitConverter.ToUInt32(b, 4))
            Case GUIDTYPE : Return New Guid(b)
            Case DECIMALNTYPE, NUMERICNTYPE
                Return DecodeDecimal(b, Scale)
        End Select
        Return DBNull.Value
    End Function

    Private Function BytesToValue(bytes As Byte()) As Object
        If IsUnicode Then Return Encoding.Unicode.GetString(bytes)
        If IsString Then Return AnsiEncoding().GetString(bytes)
        Return bytes
    End Function

    Public Shared Function DecodeDateTime(days As Integer, ticks300 As UInteger) As DateTime
        Dim ms = CLng(Math.Floor(ticks300 / 0.3 + 0.5))
        Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(ms)
    End Function

    Public Shared Function DecodeDecimal(b As Byte(), scale As Integer) As Decimal
        Dim positive = b(0) <> 0
        Dim mag(b.Length - 1) As Byte
        Array.Copy(b, 1, mag, 0, b.Length - 1)
        mag(b.Length - 1) = 0
        Dim n As New BigInteger(mag)
        If Not positive Then n = -n
        If scale <= 28 AndAlso BigInteger.Abs(n) < BigInteger.Pow(2, 96) Then
            Dim m = BigInteger.Abs(n).ToByteArray()
            Dim full(12) As Byte
            Array.Copy(m, full, Math.Min(m.Length, 12))
            Return New Decimal(BitConverter.ToInt32(full, 0), BitConverter.ToInt32(full, 4), BitConverter.ToInt32(full, 8), Not positive, CByte(scale))
        End If
        Dim s = BigInteger.Abs(n).ToString().PadLeft(scale + 1, "0"c)
        If scale > 0 Then s = s.Substring(0, s.Length - scale) & "." & s.Substring(s.Length - scale)
        Return Decimal.Parse(If(positive, "", "-") & s, CultureInfo.InvariantCulture)
    End Function

    ' ---------------------------------------------------------------- writing (COLMETADATA, ROW, RETURNVALUE)

    Public Sub WriteTypeInfo(w As TdsWriter)
        w.WriteByte(Type)
        Select Case Type
            Case GUIDTYPE, INTNTYPE, BITNTYPE, FLTNTYPE, MONEYNTYPE, DATETIMNTYPE
                w.WriteByte(Length)
            Case DECIMALNTYPE, NUMERICNTYPE
                ' SQL Server gives DECIMALN/NUMERICN a length of 5, 9, 13 or 17 depending on the
                ' precision. This stub always declares 17 here, and WriteValue always sends a
                ' 17-byte value.
                w.WriteByte(17)
                w.WriteByte(Precision)
                w.WriteByte(Scale)
            Case BIGVARCHRTYPE, BIGCHARTYPE, NVARCHARTYPE
                w.WriteUInt16(If(IsPlp, &HFFFF, Length))
                w.WriteBytes(If(Collation, DefaultCollation))
            Case BIGVARBINTYPE
                w.WriteUInt16(If(IsPlp, &HFFFF, Length))
            Case Else
                Throw New NotSupportedException("cannot send TDS type 0x" & Type.ToString("X2"))
        End Select
    End Sub

    ''' <summary>Writes one value (any .NET value the engine gives) as this type.</summary>
    Public Sub WriteValue(w As TdsWriter, value As Object)
        Dim isNull = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case Type
            Case BIGVARCHRTYPE, BIGCHARTYPE, NVARCHARTYPE, BIGVARBINTYPE
                If isNull Then
                    If IsPlp Then w.WriteUInt64(&HFFFFFFFFFFFFFFFFUL) Else w.WriteUInt16(&HFFFF)
                    Return
                End If
                Dim bytes = ValueBytes(value)
                If IsPlp Then
                    w.WriteUInt64(CULng(bytes.Length))
                    Dim pos = 0
                    While pos < bytes.Length
                        Dim chunk = Math.Min(8000, bytes.Length - pos)
                        w.WriteUInt32(CUInt(chunk))
                        Dim part(chunk - 1) As Byte
                        Array.Copy(bytes, pos, part, 0, chunk)
                        w.WriteBytes(part)
                        pos += chunk
                    End While
                    w.WriteUInt32(0)
                Else
                    If bytes.Length > 8000 Then ReDim Preserve bytes(7999)
                    w.WriteUInt16(bytes.Length)
                    w.WriteBytes(bytes)
                End If
                Return
        End Select
        If isNull Then
            w.WriteByte(0)
            Return
        End If
        Select Case Type
            Case INTNTYPE
                w.WriteByte(Length)
                Dim v = ToInt64(value)
                Select Case Length
                    Case 1 : w.WriteByte(CInt(v And &HFF))
                    Case 2 : w.WriteInt16(CShort(v))
                    Case 4 : w.WriteInt32(CInt(v))
                    Case Else : w.WriteInt64(v)
                End Select
            Case BITNTYPE
                w.WriteByte(1)
                w.WriteByte(If(ToBoolean(value), 1, 0))
            Case FLTNTYPE
                w.WriteByte(Length)
                If Length = 4 Then w.WriteBytes(BitConverter.GetBytes(CSng(ToDouble(value)))) Else w.WriteBytes(BitConverter.GetBytes(ToDouble(value)))
            Case MONEYNTYPE
                w.WriteByte(8)
                Dim v = CLng(Math.Round(ToDecimal(value) * 10000D, MidpointRounding.AwayFromZero))
                w.WriteInt32(CInt(v >> 32))
                w.WriteUInt32(CUInt(v And &HFFFFFFFFL))
            Case DATETIMNTYPE
                w.WriteByte(8)
                Dim d = ToDateTime(value)
                Dim days = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks / 10000D * 0.3D, MidpointRounding.AwayFromZero))
                If ticks >= 25920000 Then
                    days += 1
                    ticks -= 25920000
                End If
                w.WriteInt32(days)
                w.WriteUInt32(CUInt(ticks))
            Case GUIDTYPE
                w.WriteByte(16)
                w.WriteBytes(ToGuid(value).ToByteArray())
            Case DECIMALNTYPE, NUMERICNTYPE
                Dim n = ScaledInteger(ToDecimal(value), Scale)
                w.WriteByte(17)
                w.WriteByte(If(n.Sign < 0, 0, 1))
                Dim m = BigInteger.Abs(n).ToByteArray()
                Dim full(15) As Byte
                Array.Copy(m, full, Math.Min(m.Length, 16))
                w.WriteBytes(full)
            Case Else
                Throw New NotSupportedException("cannot send TDS type 0x" & Type.ToString("X2"))
        End Select
    End Sub

    Private Function ValueBytes(value As Object) As Byte()
        If Type = BIGVARBINTYPE Then
            If TypeOf value Is Byte() Then Return DirectCast(value, Byte())
            If TypeOf value Is Guid Then Return DirectCast(value, Guid).ToByteArray()
            If TypeOf value Is String Then Return Encoding.Unicode.GetBytes(DirectCast(value, String))
            Return Encoding.UTF8.GetBytes(ToText(value))
        End If
        Dim s = ToText(value)
        If IsUnicode Then Return Encoding.Unicode.GetBytes(s)
        Return AnsiEncoding().GetBytes(s)
    End Function

    ''' <summary>value rounded to scale decimals, as an integer (value * 10^scale).</summary>
    Public Shared Function ScaledInteger(value As Decimal, scale As Integer) As BigInteger
        Dim bits = Decimal.GetBits(value)
        Dim mag(12) As Byte
        Array.Copy(BitConverter.GetBytes(bits(0)), 0, mag, 0, 4)
        Array.Copy(BitConverter.GetBytes(bits(1)), 0, mag, 4, 4)
        Array.Copy(BitConverter.GetBytes(bits(2)), 0, mag, 8, 4)
        Dim n As New BigInteger(mag)
        Dim e = (bits(3) >> 16) And &HFF
        If scale >= e Then
            n *= BigInteger.Pow(10, scale - e)
        Else
            Dim div = BigInteger.Pow(10, e - scale)
            Dim remainder As BigInteger
            n = BigInteger.DivRem(n, div, remainder)
            If remainder * 2 >= div Then n += 1
        End If
        If bits(3) < 0 Then n = -n
        Return n
    End Function

    ' ---------------------------------------------------------------- value conversions

    Public Shared Function ToInt64(v As Object) As Long
        If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), 1L, 0L)
        If TypeOf v Is String Then
            Dim s = DirectCast(v, String).Trim()
            Dim l As Long
            If Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, l) Then Return l
            Return CLng(Math.Truncate(Decimal.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture)))
        End If
        If TypeOf v Is Double OrElse TypeOf v Is Single Then Return CLng(Math.Truncate(Convert.ToDouble(v)))
        If TypeOf v Is Decimal Then Return CLng(Math.Truncate(DirectCast(v, Decimal)))
        Return Convert.ToInt64(v, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToBoolean(v As Object) As Boolean
        If TypeOf v Is Boolean Then Return DirectCast(v, Boolean)
        If TypeOf v Is String Then
            Dim s = DirectCast(v, String).Trim()
            If String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then Return False
        End If
        Return ToDecimal(v) <> 0D
    End Function

    Public Shared Function ToDouble(v As Object) As Double
        If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), 1.0, 0.0)
        If TypeOf v Is String Then Return Double.Parse(DirectCast(v, String).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
        Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToDecimal(v As Object) As Decimal
        If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), 1D, 0D)
        If TypeOf v Is String Then Return Decimal.Parse(DirectCast(v, String).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
        If TypeOf v Is Double OrElse TypeOf v Is Single Then
            Dim d = Convert.ToDouble(v)
            Return Decimal.Parse(d.ToString("R", CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture)
        End If
        Return Convert.ToDecimal(v, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToDateTime(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return DirectCast(v, DateTime)
        If TypeOf v Is String Then
            Dim s = DirectCast(v, String).Trim()
            Dim d As DateTime
            If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return DateTime.Parse(s, CultureInfo.CurrentCulture)
        End If
        If TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Integer OrElse TypeOf v Is Long Then
            Return New DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v))
        End If
        Return Convert.ToDateTime(v, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToGuid(v As Object) As Guid
        If TypeOf v Is Guid Then Return DirectCast(v, Guid)
        If TypeOf v Is Byte() Then Return New Guid(DirectCast(v, Byte()))
        Return Guid.Parse(Convert.ToString(v, CultureInfo.InvariantCulture).Trim())
    End Function

    Public Shared Function ToText(v As Object) As String
        If TypeOf v Is String Then Return DirectCast(v, String)
        If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), "1", "0")
        If TypeOf v Is DateTime Then Return DirectCast(v, DateTime).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return Convert.ToHexString(DirectCast(v, Byte()))
        If TypeOf v Is Guid Then Return DirectCast(v, Guid).ToString().ToUpperInvariant()
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ' ---------------------------------------------------------------- result columns

    ''' <summary>The TYPE_INFO SQL Server gives a result column of this type, widened where the values need it.</summary>
    Public Shared Function ForColumn(col As SqlColumn, rows As List(Of Object()), index As Integer) As TdsTypeInfo
        Dim t = If(col.SqlType, "").Trim().ToLowerInvariant()
        Dim p = t.IndexOf("("c)
        If p >= 0 Then t = t.Substring(0, p).Trim()
        Select Case t
            Case "int" : Return Fixed(INTNTYPE, 4)
            Case "bigint" : Return Fixed(INTNTYPE, 8)
            Case "smallint" : Return Fixed(INTNTYPE, 2)
            Case "tinyint" : Return Fixed(INTNTYPE, 1)
            Case "bit" : Return Fixed(BITNTYPE, 1)
            Case "float" : Return Fixed(FLTNTYPE, 8)
            Case "real" : Return Fixed(FLTNTYPE, 4)
            Case "money" : Return Fixed(MONEYNTYPE, 8)
            Case "datetime" : Return Fixed(DATETIMNTYPE, 8)
            Case "uniqueidentifier" : Return Fixed(GUIDTYPE, 16)
            Case "decimal", "numeric"
                Dim ti As New TdsTypeInfo With {.Type = If(t = "numeric", NUMERICNTYPE, DECIMALNTYPE), .Length = 17,
                    .Precision = If(col.Precision > 0, Math.Min(col.Precision, 38), 18), .Scale = Math.Max(0, Math.Min(col.Scale, 38))}
                ' widen where a value has more decimals or digits than the column says
                For Each row In rows
                    Dim v = row(index)
                    If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                    Dim d As Decimal
                    Try
                        d = ToDecimal(v)
                    Catch ex As Exception
                        Continue For
                    End Try
                    Dim text = d.ToString(CultureInfo.InvariantCulture)
                    Dim dot = text.IndexOf("."c)
                    Dim valueScale = If(dot < 0, 0, text.Substring(dot + 1).TrimEnd("0"c).Length)
                    If valueScale > ti.Scale Then ti.Scale = valueScale
                Next
                For Each row In rows
                    Dim v = row(index)
                    If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                    Try
                        Dim digits = BigInteger.Abs(ScaledInteger(ToDecimal(v), ti.Scale)).ToString().Length
                        If digits > ti.Precision Then ti.Precision = Math.Min(38, digits)
                    Catch ex As Exception
                    End Try
                Next
                If ti.Scale > ti.Precision Then ti.Precision = Math.Min(38, ti.Scale + 1)
                Return ti
            Case "varbinary"
                Dim ti As New TdsTypeInfo With {.Type = BIGVARBINTYPE}
                ' As with strings, the declared length is widened to the longest value found in
                ' the rows, and the column goes as varbinary(max) above 8000 bytes. SQL Server
                ' reports the column's declared length instead.
                Dim need = MaxBytes(rows, index, ti)
                If col.MaxLength < 0 OrElse need > 8000 Then
                    ti.IsPlp = True
                Else
                    ti.Length = Math.Max(1, Math.Max(Math.Min(col.MaxLength, 8000), need))
                End If
                Return ti
            Case "varchar", "nvarchar", "char", "nchar", "text", "ntext"
                ' every string type goes as nvarchar (nvarchar(max) where longer than 4000)
                Dim ti As New TdsTypeInfo With {.Type = NVARCHARTYPE, .Collation = DefaultCollation}
                ' SQL Server sends varchar columns as BIGVARCHRTYPE and char columns as
                ' BIGCHARTYPE, both with their own collation, and sends text and ntext as
                ' TEXT/NTEXT types. This stub widens the declared length to fit the longest value
                ' in the rows.
                Dim need = MaxBytes(rows, index, ti)
                If col.MaxLength < 0 OrElse col.MaxLength > 4000 OrElse t = "text" OrElse t = "ntext" OrElse need > 8000 Then
                    ti.IsPlp = True
                Else
                    ti.Length = Math.Max(2, Math.Max(col.MaxLength * 2, need))
                End If
                Return ti
            Case Else
                ' Result columns of other types are refused here, for example date, time,
                ' datetime2, smallmoney, smalldatetime, xml and image, all of which SQL Server
                ' returns normally.
                Throw New NotSupportedException("result column type " & t & " is not supported by this stand-in")
        End Select
    End Function

    Private Shared Function MaxBytes(rows As List(Of Object()), index As Integer, ti As TdsTypeInfo) As Integer
        Dim max = 0
        For Each row In rows
            Dim v = row(index)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
            max = Math.Max(max, ti.ValueBytes(v).Length)
        Next
        Return max
    End Function
End Class
