' Stand-in for Microsoft SQL Server, T-SQL engine: the T-SQL data types (replaces SQL Server's
' type system). Values are kept in SQLite in one storage form per type (uniqueidentifier as
' upper-case canonical text, datetime as 'yyyy-MM-dd HH:mm:ss.fff' text, bit as 0/1, decimal
' and float as REAL, integers as INTEGER) and turned back into .NET values on the way out.

Imports System.Globalization

''' <summary>A T-SQL type: lower-case name with precision, scale and length.</summary>
Public Class TType
    Public Name As String
    Public Precision As Integer
    Public Scale As Integer
    Public MaxLength As Integer

    Public Sub New(name As String, Optional precision As Integer = 0, Optional scale As Integer = 0, Optional maxLength As Integer = 0)
        Me.Name = name.ToLowerInvariant()
        Me.Precision = precision
        Me.Scale = scale
        Me.MaxLength = maxLength
        Select Case Me.Name
            Case "int" : Me.Precision = 10 : Me.MaxLength = 4
            Case "bigint" : Me.Precision = 19 : Me.MaxLength = 8
            Case "smallint" : Me.Precision = 5 : Me.MaxLength = 2
            Case "tinyint" : Me.Precision = 3 : Me.MaxLength = 1
            Case "bit" : Me.Precision = 1 : Me.MaxLength = 1
            Case "money" : Me.Precision = 19 : Me.Scale = 4
            Case "smallmoney" : Me.Precision = 10 : Me.Scale = 4
            Case "float" : Me.Precision = 53 : Me.MaxLength = 8
            Case "real" : Me.Precision = 24 : Me.MaxLength = 4
            Case "datetime", "smalldatetime", "date", "datetime2", "time", "datetimeoffset" : Me.MaxLength = 8
            Case "uniqueidentifier" : Me.MaxLength = 16
            Case "decimal", "numeric"
                If Me.Precision = 0 Then Me.Precision = 18
        End Select
    End Sub

    Public Shared ReadOnly Int As New TType("int")
    Public Shared ReadOnly BigInt As New TType("bigint")
    Public Shared ReadOnly Bit As New TType("bit")
    Public Shared ReadOnly Float As New TType("float")
    Public Shared ReadOnly DateTimeT As New TType("datetime")
    Public Shared ReadOnly Guid As New TType("uniqueidentifier")
    Public Shared ReadOnly NullT As New TType("null")

    Public Shared Function VarChar(Optional len As Integer = 8000) As TType
        Return New TType("varchar", 0, 0, len)
    End Function
    Public Shared Function NVarChar(Optional len As Integer = 4000) As TType
        Return New TType("nvarchar", 0, 0, len)
    End Function

    Public ReadOnly Property IsStr As Boolean
        Get
            Select Case Name
                Case "varchar", "nvarchar", "char", "nchar", "text", "ntext", "sysname", "xml" : Return True
            End Select
            Return False
        End Get
    End Property
    Public ReadOnly Property IsInt As Boolean
        Get
            Return Name = "int" OrElse Name = "bigint" OrElse Name = "smallint" OrElse Name = "tinyint"
        End Get
    End Property
    Public ReadOnly Property IsBit As Boolean
        Get
            Return Name = "bit"
        End Get
    End Property
    Public ReadOnly Property IsDec As Boolean
        Get
            Return Name = "decimal" OrElse Name = "numeric" OrElse Name = "money" OrElse Name = "smallmoney"
        End Get
    End Property
    Public ReadOnly Property IsFloat As Boolean
        Get
            Return Name = "float" OrElse Name = "real"
        End Get
    End Property
    ''' <summary>Any number type, bit included.</summary>
    Public ReadOnly Property IsNum As Boolean
        Get
            Return IsInt OrElse IsBit OrElse IsDec OrElse IsFloat
        End Get
    End Property
    Public ReadOnly Property IsDate As Boolean
        Get
            Select Case Name
                Case "datetime", "smalldatetime", "date", "datetime2", "time", "datetimeoffset" : Return True
            End Select
            Return False
        End Get
    End Property
    Public ReadOnly Property IsGuid As Boolean
        Get
            Return Name = "uniqueidentifier"
        End Get
    End Property
    Public ReadOnly Property IsBin As Boolean
        Get
            Return Name = "varbinary" OrElse Name = "binary" OrElse Name = "image" OrElse Name = "timestamp" OrElse Name = "rowversion"
        End Get
    End Property
    Public ReadOnly Property IsNull As Boolean
        Get
            Return Name = "null"
        End Get
    End Property
    Public ReadOnly Property IsUnicode As Boolean
        Get
            Return Name = "nvarchar" OrElse Name = "nchar" OrElse Name = "ntext" OrElse Name = "sysname"
        End Get
    End Property

    ''' <summary>SQL Server's data type precedence (higher wins in implicit conversion).</summary>
    Public ReadOnly Property Rank As Integer
        Get
            Select Case Name
                Case "datetimeoffset" : Return 30
                Case "datetime2" : Return 29
                Case "datetime" : Return 28
                Case "smalldatetime" : Return 27
                Case "date" : Return 26
                Case "time" : Return 25
                Case "float" : Return 24
                Case "real" : Return 23
                Case "decimal", "numeric" : Return 22
                Case "money" : Return 21
                Case "smallmoney" : Return 20
                Case "bigint" : Return 19
                Case "int" : Return 18
                Case "smallint" : Return 17
                Case "tinyint" : Return 16
                Case "bit" : Return 15
                Case "ntext" : Return 14
                Case "text" : Return 13
                Case "image" : Return 12
                Case "uniqueidentifier" : Return 11
                ' xml shares nvarchar's rank here, whereas SQL Server ranks xml above
                ' datetimeoffset. timestamp and rowversion fall through to 0 here, though SQL
                ' Server places timestamp between image and uniqueidentifier.
                Case "nvarchar", "sysname", "xml" : Return 10
                Case "nchar" : Return 9
                Case "varchar" : Return 8
                Case "char" : Return 7
                Case "varbinary" : Return 6
                Case "binary" : Return 5
                Case "null" : Return -1
            End Select
            Return 0
        End Get
    End Property

    ''' <summary>The SQLite affinity word this type is stored with.</summary>
    Public ReadOnly Property Affinity As String
        Get
            If IsInt OrElse IsBit Then Return "integer"
            If IsDec OrElse IsFloat Then Return "real"
            If IsBin Then Return "blob"
            Return "text"
        End Get
    End Property

    ''' <summary>Precision and scale as a decimal (integers as decimal(p,0)).</summary>
    Public Function AsDecimal() As TType
        If IsDec Then Return Me
        If IsInt OrElse IsBit Then Return New TType("decimal", Precision, 0)
        Return New TType("decimal", 38, 6)
    End Function

    Public Function Clone() As TType
        Return New TType(Name, Precision, Scale, MaxLength)
    End Function

    Public Overrides Function ToString() As String
        If IsDec AndAlso Name <> "money" AndAlso Name <> "smallmoney" Then Return $"{Name}({Precision},{Scale})"
        If IsStr OrElse Name = "varbinary" OrElse Name = "binary" Then Return $"{Name}({If(MaxLength = -1, "max", MaxLength.ToString())})"
        Return Name
    End Function

    ''' <summary>The declared column type written into SQLite's schema: the T-SQL type, the
    ''' affinity word, and the size (this text is what PRAGMA table_info gives back).</summary>
    Public Function ToDecl(Optional identity As Boolean = False) As String
        Dim s = Name & " " & Affinity & If(identity, " identity", "")
        If IsDec Then
            s &= $"({Precision},{Scale})"
        ElseIf IsStr OrElse IsBin Then
            s &= $"({MaxLength})"
        End If
        Return s
    End Function

    Public Shared Function FromDecl(decl As String, ByRef identity As Boolean) As TType
        identity = False
        Dim d = decl.Trim()
        Dim args As String = Nothing
        Dim p = d.IndexOf("("c)
        If p >= 0 Then
            args = d.Substring(p + 1).TrimEnd(")"c, " "c)
            d = d.Substring(0, p).Trim()
        End If
        Dim words = d.ToLowerInvariant().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return NVarChar()
        identity = words.Contains("identity")
        Dim t As New TType(words(0))
        If args IsNot Nothing Then
            Dim a = args.Split(","c)
            If t.IsDec Then
                t.Precision = CInt(a(0))
                If a.Length > 1 Then t.Scale = CInt(a(1))
            ElseIf t.IsStr OrElse t.IsBin Then
                t.MaxLength = CInt(a(0))
            End If
        End If
        Return t
    End Function

    ''' <summary>The type for a .NET value (parameters without a stated type).</summary>
    Public Shared Function OfValue(v As Object) As TType
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return NVarChar()
        Select Case True
            Case TypeOf v Is Integer : Return Int
            Case TypeOf v Is Long : Return BigInt
            Case TypeOf v Is Short : Return New TType("smallint")
            Case TypeOf v Is Byte : Return New TType("tinyint")
            Case TypeOf v Is Boolean : Return Bit
            Case TypeOf v Is Decimal : Return New TType("decimal", 38, Math.Min(20, BitConverter.GetBytes(Decimal.GetBits(CDec(v))(3))(2)))
            Case TypeOf v Is Double : Return Float
            Case TypeOf v Is Single : Return New TType("real")
            Case TypeOf v Is DateTime : Return DateTimeT
            Case TypeOf v Is System.Guid : Return Guid
            Case TypeOf v Is Byte() : Return New TType("varbinary", 0, 0, -1)
        End Select
        Return NVarChar()
    End Function
End Class

''' <summary>Conversions between .NET values, the SQLite storage form and T-SQL text forms.</summary>
Public Module TypeConv
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Public Const StoreDateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    Public Function IsNullValue(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Public Function ConversionError(v As Object, target As TType) As SqlServerException
        Dim s = Convert.ToString(v, Inv)
        If target.IsGuid Then Return New SqlServerException(8169, "Conversion failed when converting from a character string to uniqueidentifier.")
        If target.IsDate Then Return New SqlServerException(241, "Conversion failed when converting date and/or time from character string.")
        If target.IsDec Then Return New SqlServerException(8114, $"Error converting data type varchar to numeric.")
        If target.IsFloat Then Return New SqlServerException(8114, $"Error converting data type varchar to {target.Name}.")
        Return New SqlServerException(245, $"Conversion failed when converting the varchar value '{s}' to data type {target.Name}.")
    End Function

    ' ---------------- guids ----------------
    Public Function GuidText(v As Object) As String
        If TypeOf v Is System.Guid Then Return DirectCast(v, System.Guid).ToString("D").ToUpperInvariant()
        If TypeOf v Is Byte() AndAlso DirectCast(v, Byte()).Length = 16 Then Return New System.Guid(DirectCast(v, Byte())).ToString("D").ToUpperInvariant()
        Dim s = Convert.ToString(v, Inv).Trim()
        Dim g As System.Guid
        If System.Guid.TryParse(s, g) Then Return g.ToString("D").ToUpperInvariant()
        Throw ConversionError(v, TType.Guid)
    End Function

    ' ---------------- dates ----------------
    Private ReadOnly DateFormatsIso As String() = {
        "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.ff", "yyyy-MM-dd HH:mm:ss.f", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
        "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fffffff", "yyyy-MM-dd HH:mm:ss.fffffff",
        "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.fff", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss", "yyyy.MM.dd",
        "d-MMM-yyyy", "d-MMM-yyyy HH:mm:ss", "d-MMM-yyyy h:mm:ss tt", "d MMM yyyy", "d MMM yyyy HH:mm:ss", "d MMM yyyy HH:mm:ss:fff", "d-MMM-yy", "d MMM yy",
        "MMM d yyyy", "MMM d yyyy h:mmtt", "MMM d yyyy h:mm:ss:ffftt", "MMM d, yyyy", "MMMM d yyyy", "MMMM d, yyyy", "d MMMM yyyy",
        "HH:mm:ss", "HH:mm", "HH:mm:ss.fff"}
    Private ReadOnly DateFormatsMdy As String() = {
        "M/d/yyyy", "M/d/yyyy h:mm:ss tt", "M/d/yyyy H:mm:ss", "M/d/yyyy H:mm", "M/d/yyyy h:mm tt", "M/d/yyyy H:mm:ss.fff", "M/d/yy",
        "M-d-yyyy", "M-d-yyyy H:mm:ss", "M.d.yyyy"}
    Private ReadOnly DateFormatsDmy As String() = {
        "d/M/yyyy", "d/M/yyyy h:mm:ss tt", "d/M/yyyy H:mm:ss", "d/M/yyyy H:mm", "d/M/yyyy h:mm tt", "d/M/yyyy H:mm:ss.fff", "d/M/yy",
        "d-M-yyyy", "d-M-yyyy H:mm:ss", "d.M.yyyy"}

    Public Function TryParseDate(s As String, ByRef d As DateTime, Optional order As String = Nothing) As Boolean
        If s Is Nothing Then Return False
        s = System.Text.RegularExpressions.Regex.Replace(s.Trim(), "\s+", " ")
        If s = "" Then d = New DateTime(1900, 1, 1) : Return True
        If order Is Nothing Then order = "mdy"
        Dim st = DateTimeStyles.AllowWhiteSpaces
        If DateTime.TryParseExact(s, DateFormatsIso, Inv, st, d) Then
            If d.Year < 1753 AndAlso s.Length <= 12 AndAlso s.Contains(":") Then d = New DateTime(1900, 1, 1) + d.TimeOfDay
            Return True
        End If
        If order = "dmy" Then
            If DateTime.TryParseExact(s, DateFormatsDmy, Inv, st, d) Then Return True
        Else
            If DateTime.TryParseExact(s, DateFormatsMdy, Inv, st, d) Then Return True
        End If
        If DateTime.TryParse(s, Inv, st, d) Then Return True
        Return False
    End Function

    Public Function ToDate(v As Object, Optional order As String = Nothing) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        If TypeOf v Is DateTimeOffset Then Return DirectCast(v, DateTimeOffset).DateTime
        If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal Then
            ' Numbers become days after 1900-01-01 for every date type here, so a number can
            ' become a date. SQL Server allows this only for datetime and smalldatetime, and
            ' raises error 529 for int to date, time, datetime2 or datetimeoffset.
            Return New DateTime(1900, 1, 1).AddDays(CDbl(v))
        End If
        Dim d As DateTime
        If TryParseDate(Convert.ToString(v, Inv), d, order) Then Return d
        Throw ConversionError(v, TType.DateTimeT)
    End Function

    Public Function DateText(d As DateTime) As String
        Return d.ToString(StoreDateFormat, Inv)
    End Function

    ''' <summary>CONVERT(varchar, date, style).</summary>
    Public Function FormatDate(d As DateTime, style As Integer) As String
        Dim mon = d.ToString("MMM", Inv)
        Dim h12 = If(d.Hour Mod 12 = 0, 12, d.Hour Mod 12)
        Dim ampm = If(d.Hour < 12, "AM", "PM")
        Select Case style
            Case 0, 100 : Return $"{mon} {d.Day.ToString().PadLeft(2)} {d.Year} {h12.ToString().PadLeft(2)}:{d:mm}{ampm}"
            Case 1 : Return d.ToString("MM/dd/yy", Inv)
            Case 101 : Return d.ToString("MM/dd/yyyy", Inv)
            Case 2 : Return d.ToString("yy.MM.dd", Inv)
            Case 102 : Return d.ToString("yyyy.MM.dd", Inv)
            Case 3 : Return d.ToString("dd/MM/yy", Inv)
            Case 103 : Return d.ToString("dd/MM/yyyy", Inv)
            Case 4 : Return d.ToString("dd.MM.yy", Inv)
            Case 104 : Return d.ToString("dd.MM.yyyy", Inv)
            Case 5 : Return d.ToString("dd-MM-yy", Inv)
            Case 105 : Return d.ToString("dd-MM-yyyy", Inv)
            Case 6 : Return d.ToString("dd MMM yy", Inv)
            Case 106 : Return d.ToString("dd MMM yyyy", Inv)
            Case 7 : Return d.ToString("MMM dd, yy", Inv)
            Case 107 : Return d.ToString("MMM dd, yyyy", Inv)
            Case 8, 108 : Return d.ToString("HH:mm:ss", Inv)
            Case 9, 109 : Return $"{mon} {d.Day.ToString().PadLeft(2)} {d.Year} {h12.ToString().PadLeft(2)}:{d:mm}:{d:ss}:{d:fff}{ampm}"
            Case 10 : Return d.ToString("MM-dd-yy", Inv)
            Case 110 : Return d.ToString("MM-dd-yyyy", Inv)
            Case 11 : Return d.ToString("yy/MM/dd", Inv)
            Case 111 : Return d.ToString("yyyy/MM/dd", Inv)
            Case 12 : Return d.ToString("yyMMdd", Inv)
            Case 112 : Return d.ToString("yyyyMMdd", Inv)
            Case 13, 113 : Return d.ToString("dd MMM yyyy HH:mm:ss:fff", Inv)
            Case 14, 114 : Return d.ToString("HH:mm:ss:fff", Inv)
            Case 20, 120 : Return d.ToString("yyyy-MM-dd HH:mm:ss", Inv)
            Case 21, 121 : Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
            Case 126 : Return d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv)
            Case 127 : Return d.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", Inv)
        End Select
        Throw New SqlServerException(281, $"{style} is not a valid style number when converting from datetime to a character string.")
    End Function

    Public Function DateOrderOfStyle(style As Integer) As String
        Select Case style
            Case 3, 103, 4, 104, 5, 105, 6, 106, 13, 113 : Return "dmy"
            Case 1, 101, 10, 110, 0, 100, 7, 107 : Return "mdy"
        End Select
        Return Nothing
    End Function

    ' ---------------- numbers ----------------
    Public Function TryNumber(v As Object, ByRef result As Object) As Boolean
        If TypeOf v Is Long OrElse TypeOf v Is Double Then result = v : Return True
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then result = CLng(v) : Return True
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then result = CDbl(v) : Return True
        If TypeOf v Is Boolean Then result = If(CBool(v), 1L, 0L) : Return True
        Dim s = Convert.ToString(v, Inv).Trim()
        Dim l As Long
        If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, l) Then result = l : Return True
        Dim d As Double
        If Double.TryParse(s, NumberStyles.Float, Inv, d) Then result = d : Return True
        If s = "" Then result = 0L : Return True
        Return False
    End Function

    Public Function FormatDecimal(v As Double, scale As Integer) As String
        Return Math.Round(CDec(v), Math.Max(0, Math.Min(scale, 28)), MidpointRounding.AwayFromZero).ToString("F" & Math.Max(0, Math.Min(scale, 28)), Inv)
    End Function

    Public Function FormatFloat(d As Double) As String
        ' SQL Server writes float as text with up to 6 significant digits
        If d = Math.Truncate(d) AndAlso Math.Abs(d) < 1000000.0 Then Return d.ToString("0", Inv)
        Dim a = Math.Abs(d)
        If a >= 1000000.0 OrElse (a < 0.0001 AndAlso a > 0) Then Return d.ToString("0.#####e+000", Inv)
        Return d.ToString("G6", Inv)
    End Function

    ' ---------------- storage ----------------

    ''' <summary>A value (.NET or storage form, of type src when known) in the storage form of type t.</summary>
    Public Function ToStorage(v As Object, t As TType, Optional src As TType = Nothing) As Object
        If IsNullValue(v) Then Return DBNull.Value
        If t Is Nothing OrElse t.IsNull Then Return ToStorageAny(v)
        If t.IsGuid Then Return GuidText(v)
        If t.IsDate Then
            If TypeOf v Is Double OrElse TypeOf v Is Long Then
                If src IsNot Nothing AndAlso src.IsDate Then Return DateText(ToDate(Convert.ToString(v, Inv)))
            End If
            Dim d = ToDate(v)
            If t.Name = "date" Then d = d.Date
            If t.Name = "smalldatetime" Then d = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0).AddMinutes(If(d.Second >= 30, 1, 0))
            ' Milliseconds are kept exactly and anything finer is dropped, for every date type.
            ' SQL Server rounds datetime to steps of .000, .003 and .007, and keeps up to seven
            ' fraction digits for datetime2. A datetime before 1753 is stored here, where SQL
            ' Server reports an out-of-range error.
            Return DateText(d)
        End If
        If t.IsBit Then
            If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
            If TypeOf v Is String Then
                Dim s = CStr(v).Trim()
                If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
                If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
            End If
            Dim n As Object = Nothing
            If Not TryNumber(v, n) Then Throw ConversionError(v, t)
            Return If(CDbl(n) <> 0, 1L, 0L)
        End If
        If t.IsInt Then
            Dim n As Object = Nothing
            If TypeOf v Is DateTime Then Throw New SqlServerException(529, $"Explicit conversion from data type datetime to {t.Name} is not allowed.")
            If TypeOf v Is Decimal Then Return CLng(Math.Truncate(CDec(v)))
            If Not TryNumber(v, n) Then Throw ConversionError(v, t)
            If TypeOf n Is Double Then
                If TypeOf v Is String Then Throw ConversionError(v, t)
                Return CLng(Math.Truncate(CDbl(n)))
            End If
            ' Integers are stored as Long with no range check, so 300 into a tinyint is kept. SQL
            ' Server raises error 8115 at the conversion itself. Here the OverflowException comes
            ' only when FromStorage reads the value back through CByte.
            Return n
        End If
        If t.IsDec OrElse t.IsFloat Then
            Dim n As Object = Nothing
            If TypeOf v Is Decimal Then
                If t.IsDec Then Return CDbl(Math.Round(CDec(v), Math.Min(28, t.Scale), MidpointRounding.AwayFromZero))
                Return CDbl(v)
            End If
            If t.IsDec AndAlso TypeOf v Is String AndAlso CStr(v).Trim() = "" Then Throw ConversionError(v, t)
            If Not TryNumber(v, n) Then Throw ConversionError(v, t)
            ' Decimals are kept as a Double rounded to the scale, holding only about 15 to 17
            ' significant digits, with no check against the precision. SQL Server keeps decimal
            ' exact up to 38 digits and raises error 8115 when there are more integer digits than
            ' precision minus scale allows.
            If t.IsDec Then Return CDbl(Math.Round(CDec(CDbl(n)), Math.Min(28, t.Scale), MidpointRounding.AwayFromZero))
            Return CDbl(n)
        End If
        If t.IsBin Then
            If TypeOf v Is Byte() Then Return v
            If TypeOf v Is System.Guid Then Return DirectCast(v, System.Guid).ToByteArray()
            ' Text becomes one byte per character through Latin-1, whatever the source type. SQL
            ' Server turns nvarchar into UTF-16 bytes, two per character, and turns varchar into
            ' bytes of the collation's code page.
            If TypeOf v Is String Then Return System.Text.Encoding.Latin1.GetBytes(CStr(v))
            Return ToStorageAny(v)
        End If
        ' strings
        Dim str = ToText(v, src)
        If (t.Name = "char" OrElse t.Name = "nchar") AndAlso t.MaxLength > 0 AndAlso str.Length < t.MaxLength Then str = str.PadRight(t.MaxLength)
        ' A string source longer than MaxLength is stored whole here. SQL Server cuts it to length
        ' in CAST and refuses it on insert into such a column. A non-string source is cut to
        ' MaxLength characters here, so 12345 into varchar(2) gives "12", where SQL Server gives
        ' "*" for integer types.
        If t.MaxLength > 0 AndAlso str.Length > t.MaxLength AndAlso src IsNot Nothing AndAlso Not src.IsStr Then str = str.Substring(0, t.MaxLength)
        Return str
    End Function

    ''' <summary>Text form of a value as CAST(v AS varchar) gives it.</summary>
    Public Function ToText(v As Object, src As TType) As String
        If TypeOf v Is String Then
            If src IsNot Nothing Then
                If src.IsDate Then
                    Dim d As DateTime
                    If TryParseDate(CStr(v), d, "ymd") Then Return FormatDate(d, 0)
                End If
            End If
            Return CStr(v)
        End If
        If TypeOf v Is DateTime Then Return FormatDate(CDate(v), 0)
        If TypeOf v Is System.Guid Then Return GuidText(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Double OrElse TypeOf v Is Single Then
            If src IsNot Nothing AndAlso src.IsDec Then Return FormatDecimal(CDbl(v), src.Scale)
            If src IsNot Nothing AndAlso (src.IsInt OrElse src.IsBit) Then Return CLng(Math.Truncate(CDbl(v))).ToString(Inv)
            Return FormatFloat(CDbl(v))
        End If
        If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then
            If src IsNot Nothing AndAlso src.IsDec Then Return FormatDecimal(CDbl(v), src.Scale)
            Return Convert.ToString(v, Inv)
        End If
        If TypeOf v Is Decimal Then
            If src IsNot Nothing AndAlso src.IsDec Then Return FormatDecimal(CDbl(v), src.Scale)
            Return CDec(v).ToString(Inv)
        End If
        If TypeOf v Is Byte() Then Return System.Text.Encoding.Latin1.GetString(DirectCast(v, Byte()))
        Return Convert.ToString(v, Inv)
    End Function

    ''' <summary>Storage form for a value of unknown type (.NET value → what SQLite keeps).</summary>
    Public Function ToStorageAny(v As Object) As Object
        If IsNullValue(v) Then Return DBNull.Value
        Select Case True
            Case TypeOf v Is System.Guid : Return GuidText(v)
            Case TypeOf v Is DateTime : Return DateText(CDate(v))
            Case TypeOf v Is Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeOf v Is Decimal, TypeOf v Is Single : Return CDbl(v)
            Case TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Byte, TypeOf v Is UInteger, TypeOf v Is UShort, TypeOf v Is SByte : Return CLng(v)
            Case TypeOf v Is Char : Return CStr(v)
            Case TypeOf v Is TimeSpan : Return DirectCast(v, TimeSpan).ToString()
            Case TypeOf v Is DateTimeOffset : Return DateText(DirectCast(v, DateTimeOffset).DateTime)
        End Select
        Return v
    End Function

    ''' <summary>A storage value as the .NET value a client receives for type t.</summary>
    Public Function FromStorage(v As Object, t As TType) As Object
        If IsNullValue(v) Then Return DBNull.Value
        If t Is Nothing OrElse t.IsNull Then
            If TypeOf v Is Long Then
                Dim l = CLng(v)
                If l >= Integer.MinValue AndAlso l <= Integer.MaxValue Then Return CInt(l)
            End If
            Return v
        End If
        Try
            Select Case t.Name
                Case "int" : Return CInt(IntOf(v, t))
                Case "bigint" : Return IntOf(v, t)
                Case "smallint" : Return CShort(IntOf(v, t))
                Case "tinyint" : Return CByte(IntOf(v, t))
                Case "bit" : Return CLng(IntOf(ToStorage(v, t))) <> 0
                Case "float" : Return CDbl(ToStorage(v, t))
                Case "real" : Return CSng(CDbl(ToStorage(v, t)))
                Case "uniqueidentifier" : Return New System.Guid(GuidText(v))
                ' A datetimeoffset comes back here as a plain DateTime with no offset, and
                ' ToStorageAny has already kept only its DateTime part. SqlClient returns a
                ' DateTimeOffset for this type.
                Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset"
                    If TypeOf v Is String Then
                        Dim d As DateTime
                        If DateTime.TryParseExact(CStr(v), StoreDateFormat, Inv, DateTimeStyles.None, d) Then Return d
                    End If
                    Return ToDate(v)
                Case "time" : Return ToDate(v).TimeOfDay
            End Select
            If t.IsDec Then
                Dim n As Object = Nothing
                If Not TryNumber(v, n) Then Throw ConversionError(v, t)
                Dim dv = If(TypeOf n Is Long, CDec(CLng(n)), CDec(CDbl(n)))
                Dim sc = Math.Max(0, Math.Min(28, t.Scale))
                Return Decimal.Parse(Math.Round(dv, sc, MidpointRounding.AwayFromZero).ToString("F" & sc, Inv), Inv)
            End If
            If t.IsBin Then
                If TypeOf v Is Byte() Then Return v
                Return System.Text.Encoding.Latin1.GetBytes(Convert.ToString(v, Inv))
            End If
            Return ToText(v, Nothing)
        Catch ex As OverflowException
            Throw New SqlServerException(8115, $"Arithmetic overflow error converting expression to data type {t.Name}.")
        End Try
    End Function

    Private Function IntOf(v As Object, Optional t As TType = Nothing) As Long
        If TypeOf v Is Long Then Return CLng(v)
        If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
        Return CLng(ToStorage(v, If(t, TType.BigInt)))
    End Function
End Module
