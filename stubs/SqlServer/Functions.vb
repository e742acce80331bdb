' Part of the SQL Server stand-in: the T-SQL functions that the program's SQL calls and SQLite lacks.
Imports Mono.Data.Sqlite

Public Module SqlFunctions
    Public Sub Register()
        For Each tFunction In {GetType(LenFunction), GetType(CharIndexFunction), GetType(GetDateFunction), GetType(DateAddFunction), GetType(DateDiffFunction)}
            SqliteFunction.RegisterFunction(tFunction)
        Next
    End Sub

    ''' <summary>
    ''' LEN(text): the length without trailing spaces.
    ''' </summary>
    <SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class LenFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(aobjArgs As Object()) As Object
            If aobjArgs(0) Is Nothing OrElse TypeOf aobjArgs(0) Is DBNull Then Return Nothing
            Return CLng(Values.ToText(aobjArgs(0)).TrimEnd(" "c).Length)
        End Function
    End Class

    ''' <summary>
    ''' CHARINDEX(find, text[, start]): the 1-based position of find in text from start, or 0.
    ''' </summary>
    <SqliteFunction(Name:="CHARINDEX", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class CharIndexFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(aobjArgs As Object()) As Object
            If aobjArgs.Any(Function(o) o Is Nothing OrElse TypeOf o Is DBNull) Then Return Nothing
            Dim strText As String = Values.ToText(aobjArgs(1))
            Dim intStart As Integer = If(aobjArgs.Length > 2, Math.Max(1, CInt(Convert.ToInt64(aobjArgs(2)))), 1)
            If intStart > strText.Length Then Return 0L
            ' An empty search string gives the start position here, while SQL Server's CHARINDEX
            ' returns 0 for it.
            Return CLng(strText.IndexOf(Values.ToText(aobjArgs(0)), intStart - 1, StringComparison.OrdinalIgnoreCase) + 1)
        End Function
    End Class

    <SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class GetDateFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(aobjArgs As Object()) As Object
            ' Returns text in DATE_FORMAT rather than the datetime value that SQL Server's GETDATE
            ' gives.
            Return Values.ToText(Date.Now)
        End Function
    End Class

    ''' <summary>
    ''' DATEADD('part', number, date); a number as the date counts days from 1900-01-01.
    ''' </summary>
    <SqliteFunction(Name:="DATEADD", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class DateAddFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(aobjArgs As Object()) As Object
            If aobjArgs(1) Is Nothing OrElse TypeOf aobjArgs(1) Is DBNull OrElse aobjArgs(2) Is Nothing OrElse TypeOf aobjArgs(2) Is DBNull Then Return Nothing
            Dim dtValue As Date = Values.ToDate(aobjArgs(2))
            Dim intNumber As Integer = CInt(Convert.ToInt64(aobjArgs(1)))
            ' Only these six parts are accepted; other parts that SQL Server takes, such as week,
            ' quarter or millisecond, throw here.
            Select Case CStr(aobjArgs(0)).ToLowerInvariant()
                Case "year", "yy", "yyyy" : Return Values.ToText(dtValue.AddYears(intNumber))
                Case "month", "mm", "m" : Return Values.ToText(dtValue.AddMonths(intNumber))
                Case "day", "dd", "d" : Return Values.ToText(dtValue.AddDays(intNumber))
                Case "hour", "hh" : Return Values.ToText(dtValue.AddHours(intNumber))
                Case "minute", "mi", "n" : Return Values.ToText(dtValue.AddMinutes(intNumber))
                Case "second", "ss", "s" : Return Values.ToText(dtValue.AddSeconds(intNumber))
            End Select
            Throw New NotSupportedException("DATEADD part " & CStr(aobjArgs(0)))
        End Function
    End Class

    ''' <summary>
    ''' DATEDIFF('part', start, end): the number of part boundaries crossed.
    ''' </summary>
    <SqliteFunction(Name:="DATEDIFF", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class DateDiffFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(aobjArgs As Object()) As Object
            If aobjArgs(1) Is Nothing OrElse TypeOf aobjArgs(1) Is DBNull OrElse aobjArgs(2) Is Nothing OrElse TypeOf aobjArgs(2) Is DBNull Then Return Nothing
            Dim dtStart As Date = Values.ToDate(aobjArgs(1))
            Dim dtEnd As Date = Values.ToDate(aobjArgs(2))
            ' Only year, month and day are counted; other parts that SQL Server takes, such as
            ' hour or minute, throw here.
            Select Case CStr(aobjArgs(0)).ToLowerInvariant()
                Case "year", "yy", "yyyy" : Return CLng(dtEnd.Year - dtStart.Year)
                Case "month", "mm", "m" : Return CLng((dtEnd.Year - dtStart.Year) * 12 + dtEnd.Month - dtStart.Month)
                Case "day", "dd", "d" : Return CLng((dtEnd.Date - dtStart.Date).TotalDays)
            End Select
            Throw New NotSupportedException("DATEDIFF part " & CStr(aobjArgs(0)))
        End Function
    End Class
End Module
