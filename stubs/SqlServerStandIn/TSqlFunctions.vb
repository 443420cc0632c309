' Stands in for SQL Server's built-in functions that SQLite lacks (GETDATE, NEWID, SYSDATETIMEOFFSET, DATEADD,
' DATEDIFF, DATEPART, YEAR, MONTH, DAY, LEN, CONVERT, RIGHT, STUFF, DATALENGTH, SERVERPROPERTY, OBJECTPROPERTY, STRING_AGG, REGEXP for LIKE
' with [ ] classes, RAISERROR), added to SQLite as functions of the same name, and for what the stand-in's
' rewriting calls: the database's functions (TSQL_CALL, TSQL_TABLE), variables set row by row (TSQL_SETVAR,
' TSQL_GETVAR) and + where the batch doesn't show text or numbers (TSQL_ADD). Dates travel as ISO text, as
' SQLite keeps them.
Imports System.Globalization

Friend Module TSqlDates
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    ''' <summary>A SQLite value as a date: ISO or other invariant text, or SQL Server's day number after 1900-01-01.</summary>
    Public Function ToDate(oValue As Object, Optional iStyle As Integer = 0) As DateTime
        If TypeOf oValue Is DateTime Then Return CType(oValue, DateTime)
        If TypeOf oValue Is Long OrElse TypeOf oValue Is Double OrElse TypeOf oValue Is Integer Then
            Return New DateTime(1900, 1, 1).AddDays(Convert.ToDouble(oValue))
        End If
        Dim sValue As String = Convert.ToString(oValue, CultureInfo.InvariantCulture).Trim()
        Select Case iStyle
            Case 103 : Return DateTime.ParseExact(sValue.Split(" "c)(0), {"dd/MM/yyyy", "d/M/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
            Case 101 : Return DateTime.ParseExact(sValue.Split(" "c)(0), {"MM/dd/yyyy", "M/d/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
            Case 112 : Return DateTime.ParseExact(sValue, "yyyyMMdd", CultureInfo.InvariantCulture)
        End Select
        Dim dto As DateTimeOffset
        If sValue.Length > 19 AndAlso (sValue.Contains("+") OrElse sValue.LastIndexOf("-"c) > 10) AndAlso
           DateTimeOffset.TryParse(sValue, CultureInfo.InvariantCulture, DateTimeStyles.None, dto) Then
            Return dto.DateTime
        End If
        ' A time alone (e.g. from style 8) is that time on SQL Server's day 0, 1900-01-01.
        Dim ts As TimeSpan
        If sValue.Contains(":") AndAlso TimeSpan.TryParse(sValue, CultureInfo.InvariantCulture, ts) Then Return New DateTime(1900, 1, 1).Add(ts)
        ' 'yyyyMMdd': SQL Server's unseparated date, read so whatever the language.
        If sValue.Length = 8 AndAlso sValue.All(AddressOf Char.IsDigit) Then Return DateTime.ParseExact(sValue, "yyyyMMdd", CultureInfo.InvariantCulture)
        Return DateTime.Parse(sValue, CultureInfo.InvariantCulture)
    End Function

    Public Function IsNull(oValue As Object) As Boolean
        Return oValue Is Nothing OrElse TypeOf oValue Is DBNull
    End Function
End Module

''' <summary>GETDATE(): as in SQL Server, one time for all its calls in a statement, the time the statement started.</summary>
<SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class TSqlGetDate
    Inherits SqliteFunction
    <ThreadStatic> Friend Shared StatementTime As DateTime
    Public Overrides Function Invoke(args() As Object) As Object
        Return If(StatementTime = Nothing, DateTime.Now, StatementTime).ToString(DateFormat, CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>NEWID(): a new uniqueidentifier on each call, as text in SQL Server's form (upper-case hex digits in 8-4-4-4-12 groups).</summary>
<SqliteFunction(Name:="NEWID", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class TSqlNewId
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return Guid.NewGuid().ToString("D").ToUpperInvariant()
    End Function
End Class

<SqliteFunction(Name:="SYSDATETIMEOFFSET", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class TSqlSysDateTimeOffset
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return DateTimeOffset.Now.ToString("yyyy-MM-dd HH:mm:ss.fff zzz", CultureInfo.InvariantCulture)
    End Function
End Class

<SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class TSqlLen
    Inherits SqliteFunction
    ''' <summary>T-SQL's LEN leaves trailing blanks out.</summary>
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(0)) Then Return DBNull.Value
        Return CLng(Convert.ToString(args(0), CultureInfo.InvariantCulture).TrimEnd(" "c).Length)
    End Function
End Class

<SqliteFunction(Name:="DATEADD", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class TSqlDateAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(1)) OrElse IsNull(args(2)) Then Return DBNull.Value
        Dim iNumber As Long = CLng(Math.Truncate(Convert.ToDouble(args(1), CultureInfo.InvariantCulture)))
        Dim dte As DateTime = ToDate(args(2))
        Select Case Convert.ToString(args(0)).ToLowerInvariant()
            Case "year", "yy", "yyyy" : dte = dte.AddYears(CInt(iNumber))
            Case "quarter", "qq", "q" : dte = dte.AddMonths(CInt(iNumber * 3))
            Case "month", "mm", "m" : dte = dte.AddMonths(CInt(iNumber))
            Case "dayofyear", "dy", "y", "day", "dd", "d", "weekday", "dw", "w" : dte = dte.AddDays(iNumber)
            Case "week", "wk", "ww" : dte = dte.AddDays(iNumber * 7)
            Case "hour", "hh" : dte = dte.AddHours(iNumber)
            Case "minute", "mi", "n" : dte = dte.AddMinutes(iNumber)
            Case "second", "ss", "s" : dte = dte.AddSeconds(iNumber)
            Case "millisecond", "ms" : dte = dte.AddMilliseconds(iNumber)
            Case Else : Throw New ArgumentException("DATEADD: unknown date part " & Convert.ToString(args(0)))
        End Select
        Return dte.ToString(DateFormat, CultureInfo.InvariantCulture)
    End Function
End Class

<SqliteFunction(Name:="DATEDIFF", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class TSqlDateDiff
    Inherits SqliteFunction
    ''' <summary>Counts the date-part boundaries crossed between the two dates, as T-SQL does.</summary>
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(1)) OrElse IsNull(args(2)) Then Return DBNull.Value
        Dim dteStart As DateTime = ToDate(args(1))
        Dim dteEnd As DateTime = ToDate(args(2))
        Select Case Convert.ToString(args(0)).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return CLng(dteEnd.Year - dteStart.Year)
            Case "quarter", "qq", "q" : Return CLng((dteEnd.Year - dteStart.Year) * 4 + (dteEnd.Month - 1) \ 3 - (dteStart.Month - 1) \ 3)
            Case "month", "mm", "m" : Return CLng((dteEnd.Year - dteStart.Year) * 12 + dteEnd.Month - dteStart.Month)
            Case "dayofyear", "dy", "y", "day", "dd", "d", "weekday", "dw", "w" : Return CLng((dteEnd.Date - dteStart.Date).TotalDays)
            Case "week", "wk", "ww" : Return CLng((dteEnd.Date.AddDays(-dteEnd.DayOfWeek) - dteStart.Date.AddDays(-dteStart.DayOfWeek)).TotalDays / 7)
            Case "hour", "hh" : Return CLng((Truncate(dteEnd, TimeSpan.TicksPerHour) - Truncate(dteStart, TimeSpan.TicksPerHour)) \ TimeSpan.TicksPerHour)
            Case "minute", "mi", "n" : Return CLng((Truncate(dteEnd, TimeSpan.TicksPerMinute) - Truncate(dteStart, TimeSpan.TicksPerMinute)) \ TimeSpan.TicksPerMinute)
            Case "second", "ss", "s" : Return CLng((Truncate(dteEnd, TimeSpan.TicksPerSecond) - Truncate(dteStart, TimeSpan.TicksPerSecond)) \ TimeSpan.TicksPerSecond)
            Case "millisecond", "ms" : Return CLng((Truncate(dteEnd, TimeSpan.TicksPerMillisecond) - Truncate(dteStart, TimeSpan.TicksPerMillisecond)) \ TimeSpan.TicksPerMillisecond)
            Case Else : Throw New ArgumentException("DATEDIFF: unknown date part " & Convert.ToString(args(0)))
        End Select
    End Function

    Private Shared Function Truncate(dte As DateTime, lTicks As Long) As Long
        Return dte.Ticks - dte.Ticks Mod lTicks
    End Function
End Class

<SqliteFunction(Name:="CONVERT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class TSqlConvert
    Inherits SqliteFunction
    ''' <summary>CONVERT(type, value [, style]); the rewriting of the batch passes the type as text.</summary>
    Public Overrides Function Invoke(args() As Object) As Object
        Dim oValue As Object = args(1)
        If IsNull(oValue) Then Return DBNull.Value
        Dim iStyle As Integer = If(args.Length > 2 AndAlso Not IsNull(args(2)), Convert.ToInt32(args(2)), 0)
        Dim sType As String = Convert.ToString(args(0)).Replace("[", "").Replace("]", "").Trim().ToLowerInvariant()
        Dim iLength As Integer = -1
        Dim iParen As Integer = sType.IndexOf("("c)
        Dim sArgs As String = ""
        If iParen > 0 Then
            sArgs = sType.Substring(iParen + 1).TrimEnd(")"c)
            sType = sType.Substring(0, iParen).Trim()
            Integer.TryParse(sArgs.Split(","c)(0), iLength)
        End If

        Select Case sType
            Case "varchar", "nvarchar", "char", "nchar", "text", "ntext"
                Dim sResult As String
                Dim sFormat As String = DateStyleFormat(iStyle)
                If sFormat IsNot Nothing AndAlso Not TypeOf oValue Is Long AndAlso Not TypeOf oValue Is Double Then
                    sResult = ToDate(oValue).ToString(sFormat, CultureInfo.InvariantCulture)
                Else
                    sResult = Convert.ToString(oValue, CultureInfo.InvariantCulture)
                End If
                If iLength > 0 AndAlso sResult.Length > iLength Then sResult = sResult.Substring(0, iLength)
                Return sResult
            Case "int", "bigint", "smallint", "tinyint"
                If TypeOf oValue Is Double Then Return CLng(Math.Truncate(CDbl(oValue)))
                Return Long.Parse(Convert.ToString(oValue, CultureInfo.InvariantCulture).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture)
            Case "bit"
                Return If(Convert.ToString(oValue, CultureInfo.InvariantCulture).Trim().ToLowerInvariant() = "true" OrElse
                          (IsNumeric(oValue) AndAlso Convert.ToDouble(oValue, CultureInfo.InvariantCulture) <> 0), 1L, 0L)
            Case "decimal", "numeric", "money", "smallmoney", "float", "real"
                Dim dbl As Double = Convert.ToDouble(oValue, CultureInfo.InvariantCulture)
                Dim iScale As Integer
                If sArgs.Contains(",") AndAlso Integer.TryParse(sArgs.Split(","c)(1), iScale) Then dbl = Math.Round(dbl, iScale, MidpointRounding.AwayFromZero)
                If sType = "money" OrElse sType = "smallmoney" Then dbl = Math.Round(dbl, 4, MidpointRounding.AwayFromZero)
                Return dbl
            Case "datetime", "datetime2", "smalldatetime"
                Return ToDate(oValue, iStyle).ToString(DateFormat, CultureInfo.InvariantCulture)
            Case "date"
                Return ToDate(oValue, iStyle).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case "time"
                Return ToDate(oValue, iStyle).ToString("HH:mm:ss.fffffff", CultureInfo.InvariantCulture)
            Case "datetimeoffset"
                Dim dto As DateTimeOffset = DateTimeOffset.Parse(Convert.ToString(oValue, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                Return dto.ToString("yyyy-MM-dd HH:mm:ss.fff zzz", CultureInfo.InvariantCulture)
            Case Else
                Return oValue
        End Select
    End Function

    Private Shared Function DateStyleFormat(iStyle As Integer) As String
        Select Case iStyle
            Case 101 : Return "MM/dd/yyyy"
            Case 102 : Return "yyyy.MM.dd"
            Case 103 : Return "dd/MM/yyyy"
            Case 104 : Return "dd.MM.yyyy"
            Case 105 : Return "dd-MM-yyyy"
            Case 108, 8 : Return "HH:mm:ss"
            Case 112 : Return "yyyyMMdd"
            Case 120, 20 : Return "yyyy-MM-dd HH:mm:ss"
            Case 121, 21 : Return "yyyy-MM-dd HH:mm:ss.fff"
            Case 23 : Return "yyyy-MM-dd"
            Case 126 : Return "yyyy-MM-ddTHH:mm:ss.fff"
            Case Else : Return Nothing
        End Select
    End Function
End Class

<SqliteFunction(Name:="RIGHT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlRight
    Inherits SqliteFunction
    ''' <summary>RIGHT(text, n): the last n characters.</summary>
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
        Dim sValue As String = Convert.ToString(args(0), CultureInfo.InvariantCulture)
        Dim iLength As Integer = Math.Max(0, Convert.ToInt32(args(1), CultureInfo.InvariantCulture))
        Return If(iLength >= sValue.Length, sValue, sValue.Substring(sValue.Length - iLength))
    End Function
End Class

''' <summary>T-SQL's LIKE pattern (%, _, [abc], [a-z], [^a]) as a .NET regular expression over the whole text.</summary>
Friend Module TSqlLikePattern
    Public Function ToRegex(sPattern As String) As String
        Dim sb As New System.Text.StringBuilder("^")
        Dim i As Integer = 0
        While i < sPattern.Length
            Dim c As Char = sPattern(i)
            If c = "%"c Then
                sb.Append(".*")
            ElseIf c = "_"c Then
                sb.Append(".")
            ElseIf c = "["c AndAlso sPattern.IndexOf("]"c, i + 1) > i Then
                Dim iClose As Integer = sPattern.IndexOf("]"c, i + 1)
                Dim sClass As String = sPattern.Substring(i + 1, iClose - i - 1)
                Dim bNot As Boolean = sClass.StartsWith("^")
                If bNot Then sClass = sClass.Substring(1)
                sb.Append(If(bNot, "[^", "[")).Append(sClass.Replace("\", "\\").Replace("[", "\[")).Append("]")
                i = iClose
            Else
                sb.Append(System.Text.RegularExpressions.Regex.Escape(c.ToString()))
            End If
            i += 1
        End While
        Return sb.Append("$").ToString()
    End Function
End Module

<SqliteFunction(Name:="REGEXP", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlRegexp
    Inherits SqliteFunction
    ''' <summary>x REGEXP pattern (SQLite calls regexp(pattern, x)), case-insensitive as SQL Server's LIKE.</summary>
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
        Return If(System.Text.RegularExpressions.Regex.IsMatch(Convert.ToString(args(1), CultureInfo.InvariantCulture), Convert.ToString(args(0), CultureInfo.InvariantCulture),
                                                                System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline), 1L, 0L)
    End Function
End Class

<SqliteFunction(Name:="RAISERROR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class TSqlRaisError
    Inherits SqliteFunction
    ''' <summary>
    ''' RAISERROR (message, severity, state, argument, ...): above severity 10 the statement fails with the
    ''' message, each %s, %d or %i in it replaced by the next argument; else nothing.
    ''' </summary>
    Public Overrides Function Invoke(args() As Object) As Object
        If args.Length > 1 AndAlso Not IsNull(args(1)) AndAlso Convert.ToInt64(args(1), CultureInfo.InvariantCulture) > 10 Then
            Dim asParts As String() = Text.RegularExpressions.Regex.Split(Convert.ToString(args(0), CultureInfo.InvariantCulture), "(%[sdi])")
            Dim sb As New Text.StringBuilder
            Dim iArgument As Integer = 3
            For Each sPart In asParts
                If (sPart = "%s" OrElse sPart = "%d" OrElse sPart = "%i") AndAlso iArgument < args.Length Then
                    sb.Append(Convert.ToString(args(iArgument), CultureInfo.InvariantCulture))
                    iArgument += 1
                Else
                    sb.Append(sPart)
                End If
            Next
            Return New Exception(sb.ToString())
        End If
        Return DBNull.Value
    End Function
End Class

''' <summary>
''' TSQL_ASDATEOF(column, text): SQL Server compares a datetime column with text as dates, reading the text as a
''' date; so where the column's value is a date (ISO text, as the stand-in keeps dates), the text in the form of
''' one; else the text as it is.
''' </summary>
<SqliteFunction(Name:="TSQL_ASDATEOF", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlAsDateOf
    Inherits SqliteFunction
    Private Shared ReadOnly _rgxIsoDate As New Text.RegularExpressions.Regex("^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$")

    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(1)) OrElse Not TypeOf args(0) Is String OrElse Not _rgxIsoDate.IsMatch(CStr(args(0))) Then Return args(1)
        Try
            Return ToDate(args(1)).ToString(DateFormat, CultureInfo.InvariantCulture)
        Catch ex As FormatException
            Return args(1)
        End Try
    End Function
End Class

''' <summary>
''' TSQL_DATEOFCOLUMN('column' or '@variable', text): the default of ISNULL(column, text) as SQL Server types it, the
''' column's (variable's) type: where the database declares the column DATETIME (or the variable was declared one), the
''' text as the stand-in keeps a date ('1900-01-01' is '1900-01-01 00:00:00.000'); else the text as it is.
''' </summary>
<SqliteFunction(Name:="TSQL_DATEOFCOLUMN", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlDateOfColumn
    Inherits SqliteFunction
    Private ReadOnly _dbOwner As StandInDatabase = StandInDatabase.Opening

    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(1)) OrElse Not _dbOwner.IsDateTimeColumn(Convert.ToString(args(0))) Then Return args(1)
        Return ToDate(args(1)).ToString(DateFormat, CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>OBJECTPROPERTY(id, 'IsMSShipped'): 0, for no object of the database came with SQL Server.</summary>
<SqliteFunction(Name:="OBJECTPROPERTY", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlObjectProperty
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(0)) Then Return DBNull.Value
        If String.Equals(Convert.ToString(args(1)), "IsMSShipped", StringComparison.OrdinalIgnoreCase) Then Return 0L
        Return New NotSupportedException("The stand-in's OBJECTPROPERTY knows IsMSShipped only, not " & Convert.ToString(args(1)) & ".")
    End Function
End Class

''' <summary>
''' TSQL_CALL('F', args...): the database's scalar function dbo.F (TSqlRoutines), its body run on the same
''' SQLite connection with the arguments as its parameters; the value its RETURN gives, as its RETURNS type.
''' </summary>
<SqliteFunction(Name:="TSQL_CALL", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class TSqlCall
    Inherits SqliteFunction
    Private ReadOnly _dbOwner As StandInDatabase = StandInDatabase.Opening

    Public Overrides Function Invoke(args() As Object) As Object
        Try
            Dim aoArguments(args.Length - 2) As Object
            Array.Copy(args, 1, aoArguments, 0, aoArguments.Length)
            Return StandInCommand.CallFunction(_dbOwner, Convert.ToString(args(0)), aoArguments)
        Catch ex As Exception
            ' SQLite fails the statement with the message.
            Return ex
        End Try
    End Function
End Class

''' <summary>TSQL_SETVAR('@v', value): sets the batch's variable @v to value, row by row, and gives the value.</summary>
<SqliteFunction(Name:="TSQL_SETVAR", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlVarSet
    Inherits SqliteFunction
    Private ReadOnly _dbOwner As StandInDatabase = StandInDatabase.Opening

    Public Overrides Function Invoke(args() As Object) As Object
        _dbOwner.Variables(Convert.ToString(args(0))) = _dbOwner.AsDeclared(Convert.ToString(args(0)), If(args(1), DBNull.Value))
        Return args(1)
    End Function
End Class

''' <summary>
''' TSQL_DECIMALTEXT(value, 'column'): a decimal column's value as the text SQL Server's CONVERT / CAST to VARCHAR gives,
''' with the places the database declares for that column name (StandInDatabase.DecimalPlaces: 12.5 in DECIMAL(18,4) is
''' 12.5000); any other value as it is.
''' </summary>
<SqliteFunction(Name:="TSQL_DECIMALTEXT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlDecimalText
    Inherits SqliteFunction
    Private ReadOnly _dbOwner As StandInDatabase = StandInDatabase.Opening

    Public Overrides Function Invoke(args() As Object) As Object
        Dim oValue As Object = args(0)
        If Not (TypeOf oValue Is Double OrElse TypeOf oValue Is Long) Then Return oValue
        Dim iPlaces As Integer = _dbOwner.DecimalPlaces(Convert.ToString(args(1)))
        If iPlaces < 0 Then Return oValue
        Return Convert.ToDouble(oValue).ToString("F" & iPlaces, CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>TSQL_GETVAR('@v'): the value the batch's variable @v holds now.</summary>
<SqliteFunction(Name:="TSQL_GETVAR", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class TSqlVarGet
    Inherits SqliteFunction
    Private ReadOnly _dbOwner As StandInDatabase = StandInDatabase.Opening

    Public Overrides Function Invoke(args() As Object) As Object
        Dim oValue As Object = Nothing
        If _dbOwner.Variables IsNot Nothing AndAlso _dbOwner.Variables.TryGetValue(Convert.ToString(args(0)), oValue) Then Return oValue
        Return DBNull.Value
    End Function
End Class

''' <summary>
''' TSQL_TABLE('F', args...): the rows of the database's inline table function dbo.F for these arguments, as
''' a JSON array of objects (column: value), which json_each reads in the place of CROSS / OUTER APPLY.
''' </summary>
<SqliteFunction(Name:="TSQL_TABLE", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class TSqlTable
    Inherits SqliteFunction
    Private ReadOnly _dbOwner As StandInDatabase = StandInDatabase.Opening

    Public Overrides Function Invoke(args() As Object) As Object
        Try
            Dim aoArguments(args.Length - 2) As Object
            Array.Copy(args, 1, aoArguments, 0, aoArguments.Length)
            Return ToJson(StandInCommand.CallTableFunction(_dbOwner, Convert.ToString(args(0)), aoArguments))
        Catch ex As Exception
            Return ex
        End Try
    End Function

    Private Shared Function ToJson(tbl As DataTable) As String
        Dim sb As New Text.StringBuilder("[")
        For Each row As DataRow In tbl.Rows
            If sb.Length > 1 Then sb.Append(",")
            sb.Append("{")
            For k As Integer = 0 To tbl.Columns.Count - 1
                If k > 0 Then sb.Append(",")
                sb.Append(JsonText(tbl.Columns(k).ColumnName)).Append(":").Append(JsonValue(row(k)))
            Next
            sb.Append("}")
        Next
        Return sb.Append("]").ToString()
    End Function

    Private Shared Function JsonValue(oValue As Object) As String
        If IsNull(oValue) Then Return "null"
        Select Case Type.GetTypeCode(oValue.GetType())
            Case TypeCode.Boolean : Return If(CBool(oValue), "1", "0")
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Decimal
                Return Convert.ToString(oValue, CultureInfo.InvariantCulture)
            Case TypeCode.Double, TypeCode.Single : Return Convert.ToDouble(oValue).ToString("R", CultureInfo.InvariantCulture)
            Case TypeCode.DateTime : Return JsonText(CDate(oValue).ToString(DateFormat, CultureInfo.InvariantCulture))
            Case Else : Return JsonText(Convert.ToString(oValue, CultureInfo.InvariantCulture))
        End Select
    End Function

    Private Shared Function JsonText(sValue As String) As String
        Dim sb As New Text.StringBuilder("""")
        For Each c As Char In sValue
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case Else
                    If AscW(c) < 32 Then sb.Append("\u").Append(AscW(c).ToString("x4")) Else sb.Append(c)
            End Select
        Next
        Return sb.Append("""").ToString()
    End Function
End Class

''' <summary>
''' TSQL_ADD(a, b): T-SQL's a + b where the batch doesn't show the types: text joined to text; else a number
''' (text read as a number); a date (ISO text) and a number give the date that many days on; NULL gives NULL.
''' </summary>
<SqliteFunction(Name:="TSQL_ADD", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
        Dim bText0 As Boolean = TypeOf args(0) Is String
        Dim bText1 As Boolean = TypeOf args(1) Is String
        If bText0 AndAlso bText1 Then Return CStr(args(0)) & CStr(args(1))
        Dim dte As DateTime
        If bText0 AndAlso TryIsoDate(CStr(args(0)), dte) Then Return dte.AddDays(Convert.ToDouble(args(1), CultureInfo.InvariantCulture)).ToString(DateFormat, CultureInfo.InvariantCulture)
        If bText1 AndAlso TryIsoDate(CStr(args(1)), dte) Then Return dte.AddDays(Convert.ToDouble(args(0), CultureInfo.InvariantCulture)).ToString(DateFormat, CultureInfo.InvariantCulture)
        Try
            Dim o0 As Object = ToNumber(args(0))
            Dim o1 As Object = ToNumber(args(1))
            If TypeOf o0 Is Long AndAlso TypeOf o1 Is Long Then Return CLng(o0) + CLng(o1)
            Return Convert.ToDouble(o0, CultureInfo.InvariantCulture) + Convert.ToDouble(o1, CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return ex
        End Try
    End Function

    Private Shared Function TryIsoDate(sValue As String, ByRef dte As DateTime) As Boolean
        Return DateTime.TryParseExact(sValue, {DateFormat, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dte)
    End Function

    Private Shared Function ToNumber(oValue As Object) As Object
        If Not TypeOf oValue Is String Then Return oValue
        Dim lValue As Long
        If Long.TryParse(CStr(oValue).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, lValue) Then Return lValue
        Dim dblValue As Double
        If Double.TryParse(CStr(oValue).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, dblValue) Then Return dblValue
        Throw New InvalidCastException("Conversion failed when converting the value '" & CStr(oValue) & "' to a number.")
    End Function
End Class

''' <summary>YEAR(date), MONTH(date), DAY(date) and DATEPART(part, date): the date's part as a number.</summary>
Friend Module TSqlDateParts
    Public Function DatePart(sPart As String, oDate As Object) As Object
        If IsNull(oDate) Then Return DBNull.Value
        Dim dte As DateTime = ToDate(oDate)
        Select Case sPart.ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return CLng(dte.Year)
            Case "quarter", "qq", "q" : Return CLng((dte.Month - 1) \ 3 + 1)
            Case "month", "mm", "m" : Return CLng(dte.Month)
            Case "dayofyear", "dy", "y" : Return CLng(dte.DayOfYear)
            Case "day", "dd", "d" : Return CLng(dte.Day)
            ' Weeks start on Sunday (SQL Server's default DATEFIRST 7): 1 January is in week 1, Sunday is day 1.
            Case "week", "wk", "ww" : Return CLng((dte.DayOfYear - 1 + CInt(New DateTime(dte.Year, 1, 1).DayOfWeek)) \ 7 + 1)
            Case "weekday", "dw", "w" : Return CLng(dte.DayOfWeek) + 1
            Case "hour", "hh" : Return CLng(dte.Hour)
            Case "minute", "mi", "n" : Return CLng(dte.Minute)
            Case "second", "ss", "s" : Return CLng(dte.Second)
            Case "millisecond", "ms" : Return CLng(dte.Millisecond)
            Case Else : Throw New ArgumentException("DATEPART: unknown date part " & sPart)
        End Select
    End Function
End Module

<SqliteFunction(Name:="DATEPART", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlDatePart
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Try
            Return DatePart(Convert.ToString(args(0)), args(1))
        Catch ex As Exception
            Return ex
        End Try
    End Function
End Class

<SqliteFunction(Name:="YEAR", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class TSqlYear
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return DatePart("year", args(0))
    End Function
End Class

<SqliteFunction(Name:="MONTH", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class TSqlMonth
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return DatePart("month", args(0))
    End Function
End Class

<SqliteFunction(Name:="DAY", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class TSqlDay
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return DatePart("day", args(0))
    End Function
End Class

<SqliteFunction(Name:="STUFF", Arguments:=4, FuncType:=FunctionType.Scalar)>
Public Class TSqlStuff
    Inherits SqliteFunction
    ''' <summary>STUFF(text, start, length, insert): text with length characters from start replaced by insert.</summary>
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(0)) OrElse IsNull(args(1)) OrElse IsNull(args(2)) Then Return DBNull.Value
        Dim sValue As String = Convert.ToString(args(0), CultureInfo.InvariantCulture)
        Dim iStart As Integer = Convert.ToInt32(args(1), CultureInfo.InvariantCulture)
        Dim iLength As Integer = Convert.ToInt32(args(2), CultureInfo.InvariantCulture)
        If iStart < 1 OrElse iStart > sValue.Length OrElse iLength < 0 Then Return DBNull.Value
        iLength = Math.Min(iLength, sValue.Length - iStart + 1)
        Return sValue.Remove(iStart - 1, iLength).Insert(iStart - 1, If(IsNull(args(3)), "", Convert.ToString(args(3), CultureInfo.InvariantCulture)))
    End Function
End Class

<SqliteFunction(Name:="DATALENGTH", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class TSqlDataLength
    Inherits SqliteFunction
    ''' <summary>DATALENGTH(x): the bytes x takes: 2 a character (NVARCHAR), a binary's length, 8 for a number.</summary>
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNull(args(0)) Then Return DBNull.Value
        If TypeOf args(0) Is Byte() Then Return CLng(CType(args(0), Byte()).Length)
        If TypeOf args(0) Is String Then Return CLng(CStr(args(0)).Length * 2)
        Return 8L
    End Function
End Class

<SqliteFunction(Name:="SERVERPROPERTY", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class TSqlServerProperty
    Inherits SqliteFunction
    ''' <summary>SERVERPROPERTY('ServerName' or 'MachineName'): this machine's name; NULL for the rest, as for a property SQL Server doesn't know.</summary>
    Public Overrides Function Invoke(args() As Object) As Object
        Select Case Convert.ToString(args(0)).ToLowerInvariant()
            Case "servername", "machinename", "computernamephysicalnetbios" : Return Environment.MachineName
            Case Else : Return DBNull.Value
        End Select
    End Function
End Class

''' <summary>
''' TSQL_STRING_AGG(value, separator, directions, key, ...): T-SQL's STRING_AGG(value, separator) [WITHIN GROUP
''' (ORDER BY key [DESC], ...)], which the rewriting of the batch gives (directions: one A or D a key). The group's
''' values that are not NULL, as text joined by the separator in the keys' order (NULLs first, as SQL Server sorts
''' them); NULL where there are none.
''' </summary>
<SqliteFunction(Name:="TSQL_STRING_AGG", Arguments:=-1, FuncType:=FunctionType.Aggregate)>
Public Class TSqlStringAgg
    Inherits SqliteFunction

    Public Overrides Sub [Step](args() As Object, stepNumber As Integer, ByRef contextData As Object)
        If contextData Is Nothing Then contextData = New List(Of Object())
        If Not IsNull(args(0)) Then CType(contextData, List(Of Object())).Add(CType(args.Clone(), Object()))
    End Sub

    Public Overrides Function Final(contextData As Object) As Object
        Dim lstRows = TryCast(contextData, List(Of Object()))
        If lstRows Is Nothing OrElse lstRows.Count = 0 Then Return DBNull.Value
        Dim sDirections As String = Convert.ToString(lstRows(0)(2), CultureInfo.InvariantCulture)
        Dim lstOrdered = lstRows.Select(Function(aoRow, iRow) New With {aoRow, iRow}).ToList()
        lstOrdered.Sort(Function(a, b)
                            For k As Integer = 0 To sDirections.Length - 1
                                Dim iCompare As Integer = CompareKeys(a.aoRow(3 + k), b.aoRow(3 + k))
                                If iCompare <> 0 Then Return If(sDirections(k) = "D"c, -iCompare, iCompare)
                            Next
                            Return a.iRow.CompareTo(b.iRow)
                        End Function)
        Return String.Join(Convert.ToString(lstRows(0)(1), CultureInfo.InvariantCulture),
                           lstOrdered.Select(Function(x) Convert.ToString(x.aoRow(0), CultureInfo.InvariantCulture)))
    End Function

    Private Shared Function CompareKeys(o1 As Object, o2 As Object) As Integer
        If IsNull(o1) OrElse IsNull(o2) Then Return If(IsNull(o1), 0, 1) - If(IsNull(o2), 0, 1)
        If TypeOf o1 Is String OrElse TypeOf o2 Is String Then Return String.Compare(Convert.ToString(o1, CultureInfo.InvariantCulture), Convert.ToString(o2, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)
        Return Convert.ToDouble(o1, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(o2, CultureInfo.InvariantCulture))
    End Function
End Class
