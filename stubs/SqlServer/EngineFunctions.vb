' Stand-in for Microsoft SQL Server, T-SQL engine: T-SQL's built-in functions, the TSQL
' collation and the implicit conversions, registered as SQLite functions on each session's
' connection (replaces SQL Server's built-in function library).

Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Partial Public Class Session

    ''' <summary>The error a function raised inside SQLite, rethrown as it was.</summary>
    Private pendingError As SqlServerException

    Private Shared ReadOnly Cmp As CompareInfo = CultureInfo.InvariantCulture.CompareInfo
    Private Const CmpOpts As CompareOptions = CompareOptions.IgnoreCase Or CompareOptions.IgnoreKanaType Or CompareOptions.IgnoreWidth

    ''' <summary>Case-insensitive comparison ignoring trailing spaces (the default collation).</summary>
    Public Shared Function CompareText(a As String, b As String) As Integer
        a = If(a, "").TrimEnd(" "c)
        b = If(b, "").TrimEnd(" "c)
        Dim r = Cmp.Compare(a, b, CmpOpts)
        If r = 0 AndAlso Not String.Equals(a, b, StringComparison.OrdinalIgnoreCase) Then
            r = String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
        End If
        Return r
    End Function

    Private Sub Reg(name As String, f As Func(Of Object(), Object))
        conn.CreateFunction(Of Object)(name,
            Function(args As Object())
                Try
                    Dim r = f(args)
                    If r Is Nothing OrElse TypeOf r Is DBNull Then Return Nothing
                    Return r
                Catch ex As SqlServerException
                    pendingError = ex : Throw
                Catch ex As OverflowException
                    pendingError = New SqlServerException(8115, "Arithmetic overflow error converting expression to data type " & "numeric.") : Throw pendingError
                End Try
            End Function, False)
    End Sub

    ''' <summary>uniqueidentifier order: bytes 10-15, then 8-9, 6-7, 4-5, 0-3 of the text form.</summary>
    Public Shared Function CompareGuidText(a As String, b As String) As Integer
        Dim ga, gb As System.Guid
        If Not System.Guid.TryParse(a, ga) OrElse Not System.Guid.TryParse(b, gb) Then Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
        Dim x = ga.ToByteArray(), y = gb.ToByteArray()
        For Each i In {10, 11, 12, 13, 14, 15, 8, 9, 6, 7, 4, 5, 0, 1, 2, 3}
            If x(i) <> y(i) Then Return x(i).CompareTo(y(i))
        Next
        Return 0
    End Function

    Private Shared Function Nul(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Private Shared Function Txt(v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        Return ToText(v, Nothing)
    End Function

    Private Shared Function Num(v As Object) As Object
        Dim n As Object = Nothing
        If TryNumber(v, n) Then Return n
        Throw New SqlServerException(245, $"Conversion failed when converting the varchar value '{Txt(v)}' to data type int.")
    End Function

    Private Shared Function Dbl(v As Object) As Double
        Return CDbl(Num(v))
    End Function

    Private Shared Function Lng(v As Object) As Long
        Dim n = Num(v)
        If TypeOf n Is Long Then Return CLng(n)
        Return CLng(Math.Truncate(CDbl(n)))
    End Function

    Private Shared Function NormPart(p As String) As String
        Select Case p.ToLowerInvariant().Trim("'"c)
            Case "year", "yy", "yyyy" : Return "year"
            Case "quarter", "qq", "q" : Return "quarter"
            Case "month", "mm", "m" : Return "month"
            Case "dayofyear", "dy", "y" : Return "dayofyear"
            Case "day", "dd", "d" : Return "day"
            Case "week", "wk", "ww" : Return "week"
            Case "weekday", "dw", "w" : Return "weekday"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
            Case "millisecond", "ms" : Return "millisecond"
        End Select
        Throw New SqlServerException(155, $"'{p}' is not a recognized datepart option.")
    End Function

    Private Function DateArg(v As Object) As DateTime
        Return ToDate(v)
    End Function

    Private Shared Function DatePartOf(part As String, d As DateTime) As Integer
        Select Case part
            Case "year" : Return d.Year
            Case "quarter" : Return (d.Month - 1) \ 3 + 1
            Case "month" : Return d.Month
            Case "dayofyear" : Return d.DayOfYear
            Case "day" : Return d.Day
            Case "week" : Return (d.DayOfYear + CInt(New DateTime(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1
            ' Sunday is always day 1 here, as under SQL Server's us_english default of DATEFIRST
            ' 7. SQL Server shifts this numbering after SET DATEFIRST or SET LANGUAGE.
            Case "weekday" : Return CInt(d.DayOfWeek) + 1
            Case "hour" : Return d.Hour
            Case "minute" : Return d.Minute
            Case "second" : Return d.Second
            Case "millisecond" : Return d.Millisecond
        End Select
        Return 0
    End Function

    Private Shared ReadOnly LikeCache As New Dictionary(Of String, Regex)

    Public Shared Function LikeMatch(s As String, pattern As String, esc As String) As Boolean
        Dim key = pattern & ChrW(0) & esc
        Dim rx As Regex = Nothing
        SyncLock LikeCache
            LikeCache.TryGetValue(key, rx)
        End SyncLock
        If rx Is Nothing Then
            Dim sb As New StringBuilder("^")
            Dim i = 0
            While i < pattern.Length
                Dim c = pattern(i)
                If esc IsNot Nothing AndAlso esc.Length > 0 AndAlso c = esc(0) AndAlso i + 1 < pattern.Length Then
                    sb.Append(Regex.Escape(pattern(i + 1).ToString())) : i += 2 : Continue While
                End If
                Select Case c
                    Case "%"c : sb.Append(".*")
                    Case "_"c : sb.Append(".")
                    Case "["c
                        Dim j = pattern.IndexOf("]"c, i + 1)
                        If j < 0 Then
                            sb.Append("\[")
                        Else
                            Dim body = pattern.Substring(i + 1, j - i - 1)
                            If body.StartsWith("^") Then
                                sb.Append("[^").Append(body.Substring(1).Replace("\", "\\")).Append("]")
                            Else
                                sb.Append("[").Append(body.Replace("\", "\\")).Append("]")
                            End If
                            i = j
                        End If
                    Case Else : sb.Append(Regex.Escape(c.ToString()))
                End Select
                i += 1
            End While
            sb.Append(" *$")
            rx = New Regex(sb.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
            SyncLock LikeCache
                LikeCache(key) = rx
            End SyncLock
        End If
        Return rx.IsMatch(s)
    End Function

    Private Shared Function RoundAway(v As Double, digits As Integer) As Double
        If digits >= 0 Then
            Return CDbl(Math.Round(CDec(v), Math.Min(digits, 28), MidpointRounding.AwayFromZero))
        End If
        Dim f = Math.Pow(10, -digits)
        Return Math.Round(v / f, MidpointRounding.AwayFromZero) * f
    End Function

    Private Sub RegisterFunctions()
        conn.CreateCollation("TSQL", Function(a, b) CompareText(a, b))
        conn.CreateCollation("TSQLGUID", Function(a, b) CompareGuidText(a, b))

        ' conversions: __conv(value, 'target decl', 'source decl', style, explicit)
        Reg("__conv", Function(a) ConvertValue(a(0), ParseTypeText(CStr(a(1))), If(Nul(a(2)), Nothing, ParseTypeText(CStr(a(2)))), If(Nul(a(3)), -1, CInt(CLng(a(3)))), Not Nul(a(4)) AndAlso CLng(a(4)) <> 0))
        Reg("__guid", Function(a) If(Nul(a(0)), Nothing, GuidText(a(0))))
        Reg("__dt", Function(a) If(Nul(a(0)), Nothing, If(TypeOf a(0) Is String, DateText(ToDate(a(0))), ToStorage(a(0), TType.DateTimeT))))
        Reg("__num", Function(a) If(Nul(a(0)), Nothing, Num(a(0))))
        Reg("__div", Function(a)
                         If Nul(a(0)) OrElse Nul(a(1)) Then Return Nothing
                         Dim x = Num(a(0)), y = Num(a(1))
                         If CDbl(y) = 0 Then Throw New SqlServerException(8134, "Divide by zero error encountered.")
                         If TypeOf x Is Long AndAlso TypeOf y Is Long Then Return CLng(x) \ CLng(y)
                         Return CDbl(x) / CDbl(y)
                     End Function)
        Reg("__like", Function(a)
                          If Nul(a(0)) OrElse Nul(a(1)) Then Return Nothing
                          Return If(LikeMatch(Txt(a(0)), Txt(a(1)), If(a.Length > 2 AndAlso Not Nul(a(2)), Txt(a(2)), Nothing)), 1L, 0L)
                      End Function)
        ' strings
        Reg("__len", Function(a) If(Nul(a(0)), Nothing, CLng(Txt(a(0)).TrimEnd(" "c).Length)))
        Reg("__left", Function(a)
                          If Nul(a(0)) OrElse Nul(a(1)) Then Return Nothing
                          Dim s = Txt(a(0)), n = CInt(Lng(a(1)))
                          If n < 0 Then Throw New SqlServerException(536, "Invalid length parameter passed to the left function.")
                          Return If(n >= s.Length, s, s.Substring(0, n))
                      End Function)
        Reg("__right", Function(a)
                           If Nul(a(0)) OrElse Nul(a(1)) Then Return Nothing
                           Dim s = Txt(a(0)), n = CInt(Lng(a(1)))
                           If n < 0 Then Throw New SqlServerException(536, "Invalid length parameter passed to the right function.")
                           Return If(n >= s.Length, s, s.Substring(s.Length - n))
                       End Function)
        Reg("__substring", Function(a)
                               If Nul(a(0)) OrElse Nul(a(1)) OrElse Nul(a(2)) Then Return Nothing
                               Dim s = Txt(a(0)), st = Lng(a(1)), ln = Lng(a(2))
                               If ln < 0 Then Throw New SqlServerException(537, "Invalid length parameter passed to the LEFT or SUBSTRING function.")
                               Dim e = st + ln ' exclusive, 1-based
                               If st < 1 Then st = 1
                               If e > s.Length + 1 Then e = s.Length + 1
                               If e <= st Then Return ""
                               Return s.Substring(CInt(st - 1), CInt(e - st))
                           End Function)
        Reg("__charindex", Function(a)
                               If Nul(a(0)) OrElse Nul(a(1)) Then Return Nothing
                               Dim find = Txt(a(0)), s = Txt(a(1))
                               Dim st = If(a.Length > 2 AndAlso Not Nul(a(2)), Math.Max(1L, Lng(a(2))), 1L)
                               If find = "" OrElse st > s.Length Then Return 0L
                               Return CLng(s.IndexOf(find, CInt(st - 1), StringComparison.OrdinalIgnoreCase) + 1)
                           End Function)
        Reg("__replace", Function(a)
                             If Nul(a(0)) OrElse Nul(a(1)) OrElse Nul(a(2)) Then Return Nothing
                             Dim s = Txt(a(0)), f = Txt(a(1))
                             If f = "" Then Return s
                             Return Regex.Replace(s, Regex.Escape(f), Txt(a(2)).Replace("$", "$$"), RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
                         End Function)
        Reg("__replicate", Function(a)
                               If Nul(a(0)) OrElse Nul(a(1)) Then Return Nothing
                               Dim n = Lng(a(1))
                               If n < 0 Then Return Nothing
                               Return New StringBuilder().Insert(0, Txt(a(0)), CInt(n)).ToString()
                           End Function)
        Reg("__ltrim", Function(a) If(Nul(a(0)), Nothing, Txt(a(0)).TrimStart(" "c)))
        Reg("__rtrim", Function(a) If(Nul(a(0)), Nothing, Txt(a(0)).TrimEnd(" "c)))
        Reg("__upper", Function(a) If(Nul(a(0)), Nothing, Txt(a(0)).ToUpperInvariant()))
        Reg("__lower", Function(a) If(Nul(a(0)), Nothing, Txt(a(0)).ToLowerInvariant()))
        Reg("__str", Function(a)
                         If Nul(a(0)) Then Return Nothing
                         Dim v = Dbl(a(0))
                         Dim len = If(a.Length > 1 AndAlso Not Nul(a(1)), CInt(Lng(a(1))), 10)
                         Dim dec = If(a.Length > 2 AndAlso Not Nul(a(2)), CInt(Lng(a(2))), 0)
                         Dim s = Math.Round(CDec(v), Math.Min(16, Math.Max(0, dec)), MidpointRounding.AwayFromZero).ToString("F" & Math.Max(0, dec), Inv)
                         If s.Length > len Then
                             Dim intPart = Math.Round(v, MidpointRounding.AwayFromZero).ToString("F0", Inv)
                             If intPart.Length > len Then Return New String("*"c, len)
                             s = Math.Round(CDec(v), Math.Max(0, len - intPart.Length - 1), MidpointRounding.AwayFromZero).ToString(Inv)
                             If s.Length > len Then s = intPart
                         End If
                         Return s.PadLeft(len)
                     End Function)
        ' numbers
        Reg("__round", Function(a)
                           If Nul(a(0)) OrElse Nul(a(1)) Then Return Nothing
                           Dim n = Num(a(0)), d = CInt(Lng(a(1)))
                           Dim trunc = a.Length > 2 AndAlso Not Nul(a(2)) AndAlso Lng(a(2)) <> 0
                           If TypeOf n Is Long Then
                               If d >= 0 Then Return n
                               Dim f = CLng(Math.Pow(10, -d))
                               If trunc Then Return CLng(n) \ f * f
                               Return CLng(Math.Round(CLng(n) / f, MidpointRounding.AwayFromZero)) * f
                           End If
                           If trunc Then
                               Dim f = Math.Pow(10, d)
                               Return Math.Truncate(CDbl(n) * f) / f
                           End If
                           Return RoundAway(CDbl(n), d)
                       End Function)
        Reg("__floor", Function(a)
                           If Nul(a(0)) Then Return Nothing
                           Dim n = Num(a(0))
                           If TypeOf n Is Long Then Return n
                           Return Math.Floor(CDbl(n))
                       End Function)
        Reg("__ceiling", Function(a)
                             If Nul(a(0)) Then Return Nothing
                             Dim n = Num(a(0))
                             If TypeOf n Is Long Then Return n
                             Return Math.Ceiling(CDbl(n))
                         End Function)
        Reg("__abs", Function(a)
                         If Nul(a(0)) Then Return Nothing
                         Dim n = Num(a(0))
                         If TypeOf n Is Long Then Return Math.Abs(CLng(n))
                         Return Math.Abs(CDbl(n))
                     End Function)
        Reg("__sqrt", Function(a) If(Nul(a(0)), Nothing, Math.Sqrt(Dbl(a(0)))))
        ' dates
        Reg("__getdate", Function(a) DateText(DateTime.Now))
        Reg("__newid", Function(a) System.Guid.NewGuid().ToString("D").ToUpperInvariant())
        Reg("__dateadd", Function(a)
                             If Nul(a(1)) OrElse Nul(a(2)) Then Return Nothing
                             Dim part = NormPart(CStr(a(0)))
                             Dim n = Lng(a(1))
                             Dim d = DateArg(a(2))
                             Select Case part
                                 Case "year" : d = d.AddYears(CInt(n))
                                 Case "quarter" : d = d.AddMonths(CInt(n * 3))
                                 Case "month" : d = d.AddMonths(CInt(n))
                                 Case "dayofyear", "day", "weekday" : d = d.AddDays(n)
                                 Case "week" : d = d.AddDays(n * 7)
                                 Case "hour" : d = d.AddHours(n)
                                 Case "minute" : d = d.AddMinutes(n)
                                 Case "second" : d = d.AddSeconds(n)
                                 Case "millisecond" : d = d.AddMilliseconds(n)
                             End Select
                             Return DateText(d)
                         End Function)
        Reg("__datediff", Function(a)
                              If Nul(a(1)) OrElse Nul(a(2)) Then Return Nothing
                              Dim part = NormPart(CStr(a(0)))
                              Dim d1 = DateArg(a(1)), d2 = DateArg(a(2))
                              Select Case part
                                  Case "year" : Return CLng(d2.Year - d1.Year)
                                  Case "quarter" : Return CLng((d2.Year - d1.Year) * 4 + ((d2.Month - 1) \ 3 - (d1.Month - 1) \ 3))
                                  Case "month" : Return CLng((d2.Year - d1.Year) * 12 + d2.Month - d1.Month)
                                  Case "dayofyear", "day", "weekday" : Return CLng((d2.Date - d1.Date).TotalDays)
                                  Case "week" : Return CLng(Math.Floor((d2.Date.AddDays(-CInt(d2.DayOfWeek)) - d1.Date.AddDays(-CInt(d1.DayOfWeek))).TotalDays / 7))
                                  Case "hour" : Return CLng((New DateTime(d2.Year, d2.Month, d2.Day, d2.Hour, 0, 0) - New DateTime(d1.Year, d1.Month, d1.Day, d1.Hour, 0, 0)).TotalHours)
                                  Case "minute" : Return CLng((New DateTime(d2.Year, d2.Month, d2.Day, d2.Hour, d2.Minute, 0) - New DateTime(d1.Year, d1.Month, d1.Day, d1.Hour, d1.Minute, 0)).TotalMinutes)
                                  ' Seconds come from flooring the elapsed time, so 12:00:00.900
                                  ' to 12:00:01.100 gives 0 here. SQL Server's DATEDIFF counts the
                                  ' second boundaries crossed and gives 1 for the same pair.
                                  Case "second" : Return CLng(Math.Floor((d2 - d1).TotalSeconds))
                                  Case "millisecond" : Return CLng((d2 - d1).TotalMilliseconds)
                              End Select
                              Return Nothing
                          End Function)
        Reg("__datepart", Function(a)
                              If Nul(a(1)) Then Return Nothing
                              Return CLng(DatePartOf(NormPart(CStr(a(0))), DateArg(a(1))))
                          End Function)
    End Sub

    ''' <summary>Reads "decimal(18,2)", "varchar(50)", "int" as a type.</summary>
    Public Shared Function ParseTypeText(s As String) As TType
        Dim ident As Boolean
        Return TType.FromDecl(s.Replace(" text(", "(").Replace(" real(", "(").Replace(" integer(", "(").Replace(" blob(", "("), ident)
    End Function

    ''' <summary>CAST/CONVERT and the implicit conversions of assignments.</summary>
    Public Shared Function ConvertValue(v As Object, target As TType, src As TType, style As Integer, explicitCast As Boolean) As Object
        If Nul(v) Then Return Nothing
        If target.IsStr Then
            Dim s As String
            If src IsNot Nothing AndAlso src.IsDate AndAlso Not TypeOf v Is Long Then
                Dim d = ToDate(v, "ymd")
                s = FormatDate(d, If(style < 0, 0, style))
            ElseIf src IsNot Nothing AndAlso src.IsFloat AndAlso style >= 0 Then
                s = If(style = 0, FormatFloat(CDbl(v)), CDbl(v).ToString("R", Inv))
            Else
                s = ToText(v, src)
            End If
            If target.MaxLength > 0 Then
                If s.Length > target.MaxLength Then
                    If explicitCast OrElse (src IsNot Nothing AndAlso Not src.IsStr) Then
                        ' An explicit cast, or any non-string source, keeps only the first
                        ' MaxLength characters of the text, so an int too wide for the target
                        ' loses its last digits here. SQL Server instead gives '*' for an int that
                        ' does not fit a char or varchar, and raises an error for nchar or
                        ' nvarchar.
                        s = s.Substring(0, target.MaxLength)
                    Else
                        Throw New SqlServerException(8152, "String or binary data would be truncated.")
                    End If
                End If
                If (target.Name = "char" OrElse target.Name = "nchar") Then s = s.PadRight(target.MaxLength)
            End If
            Return s
        End If
        If target.IsDate AndAlso TypeOf v Is String AndAlso style >= 0 Then
            Dim d = ToDate(v, DateOrderOfStyle(style))
            Return ToStorage(d, target)
        End If
        If target.IsDate AndAlso src IsNot Nothing AndAlso src.IsDate AndAlso TypeOf v Is String Then
            Return ToStorage(ToDate(v, "ymd"), target)
        End If
        If (target.IsInt OrElse target.IsDec OrElse target.IsFloat OrElse target.IsBit) AndAlso src IsNot Nothing AndAlso src.IsDate Then
            Dim d = ToDate(v, "ymd")
            Dim days = (d - New DateTime(1900, 1, 1)).TotalDays
            If target.IsInt Then Return CLng(Math.Round(days, MidpointRounding.AwayFromZero))
            Return days
        End If
        If target.IsInt AndAlso TypeOf v Is String Then
            Dim n As Object = Nothing
            If TryNumber(v, n) AndAlso TypeOf n Is Long Then Return n
            Throw New SqlServerException(245, $"Conversion failed when converting the {If(src IsNot Nothing AndAlso src.IsUnicode, "nvarchar", "varchar")} value '{v}' to data type {target.Name}.")
        End If
        Return ToStorage(v, target, src)
    End Function
End Class
