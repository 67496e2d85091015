''' <summary>
''' Checks GBDate against one fixed moment held in d: comparisons by time and by day, ISO 8601 in
''' and out, SQL literals for each driver, parsing into the null date, month and week helpers,
''' GDateDiff and VB6-style format codes. Every case reads d without changing it, so the tests do
''' not depend on their order.
''' </summary>
Public Class GBDateTests
    Inherits GBasicTest

    ''' <summary>
    ''' A fixed afternoon time with nonzero seconds, so that every field shows up in the formats and
    ''' literals below.
    ''' </summary>
    Private ReadOnly d As New GBDate(#3/5/2024 14:07:09#)

    <Fact>
    Public Sub ComparesDateTimesAndDays()
        Dim later As New GBDate(#3/5/2024 18:00:00#)
        Assert.True(d.IsInfTo(later))
        Assert.False(d.IsSupOrEgalTo(later))
        ' The day comparisons ignore the time. A later hour on the same day is equal by day, while
        ' IsInfTo still sees it as later.
        Assert.True(d.IsDayEgalTo(later))
        Assert.False(d.IsDayInfTo(later))
        Assert.True(d.IsDaySupTo(New GBDate(#3/4/2024 23:59:59#)))
    End Sub

    <Fact>
    Public Sub Iso8601InAndOut()
        Assert.Equal("2024-03-05T14:07:09", d.ConvertToISO8601DateTime())
        Dim r As New GBDate()
        Assert.True(r.ConvertFromISO8601DateTime("2024-12-31T23:58:57"))
        Assert.Equal(#12/31/2024 23:58:57#, r.Value)
        ' Besides the form with T and time, a compact eight-digit date is accepted. A bare
        ' four-digit year is refused and leaves Value unchanged.
        Assert.True(r.ConvertFromISO8601DateTime("20240102"))
        Assert.Equal(#1/2/2024#, r.Value)
        Assert.False(r.ConvertFromISO8601DateTime("2024"))
        Assert.Equal(#1/2/2024#, r.Value)
        ' An empty string counts as success and sets the null date, which DateIsNull detects.
        Assert.True(r.ConvertFromISO8601DateTime(""))
        Assert.True(r.DateIsNull())
    End Sub

    <Fact>
    Public Sub SqlLiteralsPerDriver()
        ' Each driver has its own literal. Access uses #month/day/year#, SQL Server uses the ODBC
        ' {ts} escape in year-month-day order, and no driver type gives a quoted day/month/year
        ' string.
        Assert.Equal("#03/05/2024 14:07:09#", d.DateTimeVBtoSQL(EDBDriverType.EDBDTAccess))
        Assert.Equal("{ts '2024-03-05 14:07:09'}", d.DateTimeVBtoSQL(EDBDriverType.EDBDTSQLServer))
        Assert.Equal("'05/03/2024 14:07:09'", d.DateTimeVBtoSQL(EDBDriverType.EDBDTNoType))
        Assert.Equal("{d '2024-03-05'}", d.DateVBtoSQL(EDBDriverType.EDBDTSQLServer))
        Assert.Equal("convert(datetime,('14:07:09'))", d.TimeVBtoSQL(EDBDriverType.EDBDTSQLServer))
        ' The long form adds milliseconds, here .000 since d has none.
        Assert.Equal("{ts '2024-03-05 14:07:09.000'}", d.LongDateTimeVBtoSQL(EDBDriverType.EDBDTSQLServer))
    End Sub

    <Fact>
    Public Sub ParsesAndMapsNullsToTheNullDate()
        Assert.Equal(#3/5/2024#, GBDate.StringToDate("05/03/2024"))
        ' Text that does not parse yields the null date instead of raising. ParseStringRevDB needs
        ' exactly eight digits, so seven also give the null date.
        Assert.Equal(#1/1/1900#, GBDate.StringToDate("not a date"))
        Assert.Equal(#3/5/2024#, GBDate.ParseStringRevDB("20240305"))
        Assert.Equal(#1/1/1900#, GBDate.ParseStringRevDB("2024035"))
        Dim r As New GBDate()
        r.SQLToVB(DBNull.Value)
        Assert.True(r.DateIsNull())
        ' TimeSQLToVB keeps only the time of day and sets the date part to the date of
        ' Date.MinValue.
        r.TimeSQLToVB(#3/5/2024 08:30:00#)
        Assert.Equal(New TimeSpan(8, 30, 0), r.Value.TimeOfDay)
        Assert.Equal(Date.MinValue.Date, r.Value.Date)
    End Sub

    <Fact>
    Public Sub MonthDayAndWeekHelpers()
        ' EndOfMonth from a day in a leap-year February lands on day 29, with the time dropped.
        Assert.Equal(#2/29/2024#, New GBDate(#2/10/2024 10:00:00#).EndOfMonth().Value)
        Assert.Equal(#3/1/2024#, d.StartOfMonth().Value)
        ' DayInWeek(1) goes back to the Monday of d's week, one day earlier since d falls on a
        ' Tuesday, and keeps the time.
        Assert.Equal(#3/4/2024 14:07:09#, d.DayInWeek(1))
        Assert.Equal(#3/5/2024 23:59:59#, d.EndOfDay())
        Assert.Equal(#3/5/2024 09:30:00#, GBDate.AddTime(#3/5/2024 08:00:00#, #1:30:00 AM#))
    End Sub

    <Fact>
    Public Sub GDateDiffCountsLeadingUnits()
        ' GDateDiff counts boundaries crossed, not elapsed time. Two minutes across the hour give
        ' 1 hour, one day across the year end gives 1 year, and two hours across midnight give 1
        ' day.
        Assert.Equal(1L, GBDate.GDateDiff(DateInterval.Hour, #1/1/2024 10:59:00#, #1/1/2024 11:01:00#))
        Assert.Equal(1L, GBDate.GDateDiff(DateInterval.Year, #12/31/2023#, #1/1/2024#))
        Assert.Equal(1L, GBDate.GDateDiff(DateInterval.Day, #1/1/2024 23:00:00#, #1/2/2024 01:00:00#))
    End Sub

    <Fact>
    Public Sub FormatStringTakesVB6Codes()
        Assert.Equal("2024-03-05 14:07:09", d.FormatString("yyyy-mm-dd hh:mm:ss"))
        ' In VB6 codes, m next to d is the month and nn is minutes, and a backslash makes the dot
        ' literal. h with AM/PM gives 2 for hour 14.
        Assert.Equal("5.3.24 2:07 PM", d.FormatString("d\.m\.yy h:nn AM/PM"))
        ' Quoted text is copied unchanged, q is the quarter and y the day of the year: 31 + 29 + 5
        ' = 65.
        Assert.Equal("Q1 day 65", d.FormatString("""Q""q ""day"" y"))
    End Sub
End Class
