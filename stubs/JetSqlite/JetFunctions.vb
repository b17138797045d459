' Stand-in for the Microsoft Jet 4.0 engine's built-in VBA functions that the program's SQL calls
' (Now, DateValue, DateSerial, Year, Month, DateDiff('d',..), IIf, IsNull, InStr,
' Format(x,'currency')), written as SQLite scalar functions. Dates are text in JetSql.DateFormat.

Friend Module JetValues

    Public Function IsNullValue(value As Object) As Boolean
        Return value Is Nothing OrElse TypeOf value Is DBNull
    End Function

    Public Function ToDate(value As Object) As DateTime
        If TypeOf value Is DateTime Then Return CType(value, DateTime)
        If TypeOf value Is String Then Return JetSql.ParseDate(CStr(value))
        Return DateTime.FromOADate(Convert.ToDouble(value, CultureInfo.InvariantCulture))
    End Function

    Public Function IsTrue(value As Object) As Boolean
        If IsNullValue(value) Then Return False
        If TypeOf value Is String Then
            Dim d As Double
            Return Double.TryParse(CStr(value), NumberStyles.Any, CultureInfo.InvariantCulture, d) AndAlso d <> 0
        End If
        Return Convert.ToDouble(value, CultureInfo.InvariantCulture) <> 0
    End Function

End Module

<SqliteFunction(Name:="Now", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class JetNow
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return JetSql.FormatDate(DateTime.Now)
    End Function
End Class

<SqliteFunction(Name:="DateValue", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetDateValue
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNullValue(args(0)) Then Return DBNull.Value
        Return JetSql.FormatDate(ToDate(args(0)).Date)
    End Function
End Class

<SqliteFunction(Name:="DateSerial", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class JetDateSerial
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNullValue(args(0)) OrElse IsNullValue(args(1)) OrElse IsNullValue(args(2)) Then Return DBNull.Value
        ' Like Jet, months and days outside their range roll over: DateSerial(2024, 13, 1) is 1/1/2025.
        Dim d As New DateTime(Convert.ToInt32(args(0)), 1, 1)
        ' The year is used as given, so DateSerial(24, 1, 1) gives year 24, whereas Jet maps a
        ' two-digit year into 1930–2029.
        Return JetSql.FormatDate(d.AddMonths(Convert.ToInt32(args(1)) - 1).AddDays(Convert.ToInt32(args(2)) - 1))
    End Function
End Class

<SqliteFunction(Name:="Year", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetYear
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNullValue(args(0)) Then Return DBNull.Value
        Return ToDate(args(0)).Year
    End Function
End Class

<SqliteFunction(Name:="Month", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetMonth
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNullValue(args(0)) Then Return DBNull.Value
        Return ToDate(args(0)).Month
    End Function
End Class

<SqliteFunction(Name:="DateDiff", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class JetDateDiff
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNullValue(args(1)) OrElse IsNullValue(args(2)) Then Return DBNull.Value
        ' Only the day interval is handled here. Any other interval Jet accepts, such as 'm' or
        ' 'yyyy', throws NotSupportedException.
        If Not String.Equals(CStr(args(0)), "d", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("DateDiff interval '" & CStr(args(0)) & "'")
        End If
        ' Whole days between the two dates, times of day ignored, as Jet counts them.
        Return CLng((ToDate(args(2)).Date - ToDate(args(1)).Date).TotalDays)
    End Function
End Class

<SqliteFunction(Name:="IIf", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class JetIIf
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsTrue(args(0)) Then Return args(1)
        Return args(2)
    End Function
End Class

<SqliteFunction(Name:="JetIsNull", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetIsNull
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return If(IsNullValue(args(0)), -1, 0)
    End Function
End Class

<SqliteFunction(Name:="InStr", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class JetInStr
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return Find(1L, args(0), args(1))
    End Function

    ''' <summary>1-based position of search in text from start, 0 when absent; case is ignored.</summary>
    Friend Shared Function Find(start As Long, text As Object, search As Object) As Object
        If IsNullValue(text) OrElse IsNullValue(search) Then Return DBNull.Value
        Dim s As String = Convert.ToString(text, CultureInfo.InvariantCulture)
        If start > s.Length Then Return 0
        Return CLng(s.IndexOf(Convert.ToString(search, CultureInfo.InvariantCulture), CInt(start - 1), StringComparison.OrdinalIgnoreCase) + 1)
    End Function
End Class

<SqliteFunction(Name:="InStr", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class JetInStrFrom
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNullValue(args(0)) Then Return DBNull.Value
        Return JetInStr.Find(Convert.ToInt64(args(0)), args(1), args(2))
    End Function
End Class

<SqliteFunction(Name:="Format", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class JetFormat
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsNullValue(args(0)) Then Return DBNull.Value
        ' Only the named format 'currency' is handled here. Other formats Jet's Format accepts,
        ' such as 'Short Date' or '0.00', throw NotSupportedException.
        If Not String.Equals(CStr(args(1)), "currency", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("Format '" & CStr(args(1)) & "'")
        End If
        ' Jet uses the regional currency format; with no region set (invariant) US dollars.
        Dim culture As CultureInfo = CultureInfo.CurrentCulture
        If culture.Equals(CultureInfo.InvariantCulture) Then culture = CultureInfo.GetCultureInfo("en-US")
        Return Convert.ToDecimal(args(0), CultureInfo.InvariantCulture).ToString("C", culture)
    End Function
End Class
