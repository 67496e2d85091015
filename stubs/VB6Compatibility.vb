' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility.VB6), which is not
' to be had here. It holds only what GBasic calls: Format (as VB6.Format or Support.Format) and
' FixedLengthString. Format works for the uses GBasic makes of it: ">" and "<" change the case of
' a text, numbers take .NET custom numeric patterns such as "0.00" (the VB6 ones GBasic uses read
' the same), and dates take the VB6 date codes, in the current culture.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If Expression Is Nothing OrElse IsDBNull(Expression) Then Return ""
            If Style = ">" Then Return UCase(CStr(Expression))
            If Style = "<" Then Return LCase(CStr(Expression))
            If Style = "" Then Return CStr(Expression)
            If TypeOf Expression Is Date Then Return FormatDate(CDate(Expression), Style)
            If IsNumeric(Expression) Then Return CDbl(Expression).ToString(Style, CultureInfo.CurrentCulture)
            Return CStr(Expression)
        End Function

        ''' <summary>
        ''' VB6 date codes: d to dddddd, w, ww, m to mmmm, q, y, yy, yyyy, h, hh, n, nn, s, ss, ttttt,
        ''' c, AM/PM, am/pm, A/P, a/p, AMPM; "/" and ":" are the culture's separators, "\x" and
        ''' quoted text are literal. "m" and "mm" right after an hour code are minutes.
        ''' </summary>
        Private Function FormatDate(ByVal value As Date, ByVal style As String) As String
            Dim dtf As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim twelveHours As Boolean = Regex.IsMatch(style, "AM/PM|A/P|AMPM", RegexOptions.IgnoreCase)
            Dim sb As New StringBuilder
            Dim afterHour As Boolean = False
            Dim i As Integer = 0
            Do While i < style.Length
                Dim ch As Char = style(i)
                Dim n As Integer = 1
                Do While i + n < style.Length AndAlso Char.ToLower(style(i + n)) = Char.ToLower(ch) AndAlso Char.IsLetter(ch)
                    n += 1
                Loop
                Dim designator As Match = Regex.Match(style.Substring(i), "^(AM/PM|A/P|AMPM)", RegexOptions.IgnoreCase)
                If designator.Success Then
                    Dim text As String = If(value.Hour < 12, "AM", "PM")
                    If designator.Value.Length = 3 Then text = text.Substring(0, 1)
                    If Char.IsLower(designator.Value(0)) Then text = text.ToLower()
                    sb.Append(text)
                    i += designator.Length
                    Continue Do
                End If
                Select Case Char.ToLower(ch)
                    Case "\"c
                        If i + 1 < style.Length Then sb.Append(style(i + 1))
                        i += 2
                        Continue Do
                    Case """"c
                        Dim closing As Integer = style.IndexOf(""""c, i + 1)
                        If closing < 0 Then closing = style.Length
                        sb.Append(style.Substring(i + 1, closing - i - 1))
                        i = closing + 1
                        Continue Do
                    Case "/"c
                        sb.Append(dtf.DateSeparator)
                        n = 1
                    Case ":"c
                        sb.Append(dtf.TimeSeparator)
                        n = 1
                    Case "d"c
                        n = Math.Min(n, 6)
                        sb.Append(Choose(n, Digits(value.Day, n), Digits(value.Day, n), dtf.GetAbbreviatedDayName(value.DayOfWeek),
                                         dtf.GetDayName(value.DayOfWeek), value.ToString(dtf.ShortDatePattern), value.ToString(dtf.LongDatePattern)))
                        afterHour = False
                    Case "w"c
                        n = Math.Min(n, 2)
                        sb.Append(If(n = 1, Weekday(value), DatePart(DateInterval.WeekOfYear, value)))
                        afterHour = False
                    Case "m"c
                        If afterHour And n <= 2 Then
                            sb.Append(Digits(value.Minute, n))
                        Else
                            n = Math.Min(n, 4)
                            sb.Append(Choose(n, Digits(value.Month, n), Digits(value.Month, n), dtf.GetAbbreviatedMonthName(value.Month), dtf.GetMonthName(value.Month)))
                        End If
                        afterHour = False
                    Case "n"c, "s"c
                        n = Math.Min(n, 2)
                        sb.Append(Digits(If(Char.ToLower(ch) = "n"c, value.Minute, value.Second), n))
                        afterHour = False
                    Case "q"c
                        n = 1
                        sb.Append((value.Month - 1) \ 3 + 1)
                    Case "y"c
                        If n >= 4 Then
                            n = 4
                            sb.Append(value.Year.ToString("0000"))
                        ElseIf n >= 2 Then
                            n = 2
                            sb.Append(Digits(value.Year Mod 100, 2))
                        Else
                            sb.Append(value.DayOfYear)
                        End If
                        afterHour = False
                    Case "h"c
                        n = Math.Min(n, 2)
                        Dim hour As Integer = value.Hour
                        If twelveHours Then hour = If(hour Mod 12 = 0, 12, hour Mod 12)
                        sb.Append(Digits(hour, n))
                        afterHour = True
                    Case "t"c
                        If n >= 5 Then
                            n = 5
                            sb.Append(value.ToString(dtf.LongTimePattern))
                        Else
                            sb.Append(style, i, n)
                        End If
                    Case "c"c
                        n = 1
                        sb.Append(value.ToString(dtf.ShortDatePattern))
                        If value.TimeOfDay <> TimeSpan.Zero Then sb.Append(" " & value.ToString(dtf.LongTimePattern))
                    Case Else
                        sb.Append(style, i, n)
                End Select
                i += n
            Loop
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' One code letter gives the number as it is, two give at least two digits.
        ''' </summary>
        Private Function Digits(ByVal value As Integer, ByVal n As Integer) As String
            Return value.ToString(If(n = 1, "0", "00"))
        End Function
    End Module

    ''' <summary>
    ''' A string that always holds Length characters: shorter values are padded with spaces, longer
    ''' ones are cut.
    ''' </summary>
    Public Class FixedLengthString
        Private ReadOnly _length As Integer
        Private _value As String

        Public Sub New(ByVal length As Integer)
            _length = length
            Value = ""
        End Sub

        Public Property Value As String
            Get
                Return _value
            End Get
            Set(ByVal value As String)
                _value = Left(value & Space(_length), _length)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return _value
        End Function
    End Class

End Namespace
