Imports System.Globalization
Imports Microsoft.VisualBasic.Compatibility.VB6
<Serializable()> _
Public Class GBDate
#Region "Proprietes privées"
	Private mvarValue As Date
#End Region
#Region "Constantes"
	''' <summary>
	''' Stands for a null date: database nulls and failed parses are mapped to it.
	''' </summary>
	Const DATENULL As Date = #1/1/1900#
#End Region
#Region "Proprietes publiques"
	<NonSerialized()> Public Event ValueChanged As EventHandler
	''' <summary>
	''' Valeur Date de l'objet
	''' </summary>
	Public Property Value() As Date
		Get
			Return mvarValue
		End Get
		Set(ByVal Value As Date)
			mvarValue = Value
			RaiseEvent ValueChanged(Me, System.EventArgs.Empty)
		End Set
	End Property
#End Region

#Region "Constructeurs"
	''' <summary>
	''' Initialisation par défaut avec la date du jour
	''' </summary>
	Public Sub New()
		' The default is the current date and time, not the null date.
		Me.Value = Now
	End Sub

	''' <summary>
	''' Instancie avec une date
	''' </summary>
	''' <param name="Date_">Vaeur Date de l'objet</param>
	Public Sub New(ByVal Date_ As Date)
		Me.Value = Date_
	End Sub

#End Region
#Region "Methodes Publiques"

	''' <summary>
	''' Compares full date and time; d must not be Nothing.
	''' </summary>
	Public Function IsInfTo(ByVal d As GBDate) As Boolean
		IsInfTo = (Me.Value < d.Value)
	End Function

	Public Function IsSupTo(ByVal d As GBDate) As Boolean
		IsSupTo = (Me.Value > d.Value)
	End Function

	Public Function IsInfOrEgalTo(ByVal d As GBDate) As Boolean
		IsInfOrEgalTo = (Me.Value <= d.Value)
	End Function

	Public Function IsSupOrEgalTo(ByVal d As GBDate) As Boolean
		IsSupOrEgalTo = (Me.Value >= d.Value)
	End Function

	Public Function IsEgalTo(ByVal d As GBDate) As Boolean
		IsEgalTo = (Me.Value = d.Value)
	End Function

	''' <summary>
	''' Inférieur
	''' </summary>
	''' <param name="d">Comparaison</param>
	''' <returns>Vrai s'il est inférieur</returns>
	Public Function IsDayInfTo(ByVal d As GBDate) As Boolean
		' Only calendar days are compared; time of day is dropped on both sides.
		Return (Me.StartOfDay < StartOfDay(d.Value))
	End Function

	''' <summary>
	''' Supérieur
	''' </summary>
	Public Function IsDaySupTo(ByVal d As GBDate) As Boolean
		Return (Me.StartOfDay > StartOfDay(d.Value))
	End Function

	''' <summary>
	''' Le jour est identique
	''' </summary>
	Public Function IsDayEgalTo(ByVal d As GBDate) As Boolean
		Return (Me.StartOfDay = StartOfDay(d.Value))
	End Function

	''' <summary>
	''' Convertit en format ISO 8601 qui contient la date
	''' </summary>
	''' <returns>Date en format ISO 8601</returns>
	Public Function ConvertToISO8601Date() As String
		Return Value.ToString("yyyy-MM-dd")
	End Function

	''' <summary>
	''' Convertit en format ISO 8601 qui contient la date et l'heure
	''' </summary>
	''' <returns>Date et l'heure en format ISO 8601 avec le T comme séparateur</returns>
	''' <remarks>Le ISO 8601 avec le T est la norme pour les WebServices</remarks>
	Public Function ConvertToISO8601DateTime() As String
		Dim d As String
		Dim t As String
		d = ConvertToISO8601Date()
		' Escaped colons stop the culture's time separator from replacing them; the result has no
		' fractional seconds or offset.
		t = Value.ToString("HH\:mm\:ss")
		Return d + "T" + t
	End Function

	''' <summary>
	''' Convertit la date en format ISO 8601 qui contient la date et l'heure
	''' </summary>
	''' <returns>Vrai si dateTimeISO8601 est OK</returns>
	''' <remarks>Le ISO 8601 est la norme pour les WebServices</remarks>
	Public Function ConvertFromISO8601DateTime(ByVal Value As String) As Boolean
		Dim format As New GBString
		Dim year As String
		Dim month As String
		Dim day As String
		Dim hours As String
		Dim minutes As String
		Dim seconds As String
		Dim myDate As Date
		format.Value = Value
		'accepted formats
		' yyyymmddT24hmmsslzzzz
		' yyyymmddT24hmmss
		' yyyymmdd
		If format.Value = "" Then
			' Empty text is not an error: it sets the null date and succeeds.
			Me.SetDateTimeNull()
			Return True
		Else
			' Dashes and colons are removed first, so extended and compact forms share the same
			' fixed positions.
			format.Replace("-", "")
			format.Replace(":", "")
			' Fewer than eight characters cannot hold a full date, so it fails and leaves Value
			' unchanged.
			If Len(format.Value) < 8 Then Return False
			Try
				' After stripping: year 1-4, month 5-6, day 7-8, position 9 skipped, hours 10-11,
				' minutes 12-13, seconds 14-15; anything further is ignored and missing time parts
				' become 00.
				year = Mid(format.Value, 1, 4)
				month = Mid(format.Value, 5, 2)
				day = Mid(format.Value, 7, 2)
				If Len(format.Value) > 9 Then
					hours = Mid(format.Value, 10, 2)
				Else
					hours = "00"
				End If
				If Len(format.Value) > 11 Then
					minutes = Mid(format.Value, 12, 2)
				Else
					minutes = "00"
				End If
				If Len(format.Value) > 13 Then
					seconds = Mid(format.Value, 14, 2)
				Else
					seconds = "00"
				End If
				' DateSerial and TimeSerial roll over out-of-range parts instead of failing, e.g.
				' month 13 becomes January of the next year.
				myDate = DateSerial(year, month, day) & " " & TimeSerial(hours, minutes, seconds)
				Me.Value = myDate
				Return True
			Catch ex As Exception
				' Any conversion failure leaves the null date in Value and returns False.
				myDate = DATENULL
				Me.Value = myDate
				Return False
			End Try
		End If
	End Function


	Public Function DateFormatString() As String
		' Short date pattern of the current culture, so the output differs between machines.
		Return Value.ToString("d")
	End Function

	Public Function TimeFormatString() As String
		Return Value.ToString("T")
	End Function

	Public Function FormatString(ByVal theFormat As String) As String
		' theFormat takes VB6 Format codes, not .NET format strings.
		Return Support.Format(Value, theFormat)
	End Function

	''' <summary>
	''' Pour la date et l'heure selon la Culture Courante
	''' </summary>
	Public Function DateTimeFormatString() As String
		Return Value.ToString("G")
	End Function

	''' <summary>
	''' Affiche la date selon un format DB (Jour/Mois/Année)
	''' </summary>
	''' <remarks>ddmmyyyy</remarks>
	Public Function DateFormatStringDB() As String
		' No separators, so the result is always eight digits, day first.
		Return Value.ToString("ddMMyyyy")
	End Function

	''' <summary>
	''' Affiche la date selon un format DB Reverse (Année Mois Jour)
	''' </summary>
	''' <remarks>yyyymmdd</remarks>
	Public Function DateFormatStringRevDB() As String
		Return Value.ToString("yyyyMMdd")
	End Function

	''' <summary>
	''' Affiche la date selon un format DB Reverse (Année Mois Jour)
	''' </summary>
	''' <remarks>yyyymmdd</remarks>
	Public Shared Function FormatDateRevDB(d As Date) As String
		Return d.ToString("yyyyMMdd")
	End Function

	''' <summary>
	''' Lit une date au format DB Reverse (Année Mois Jour)
	''' </summary>
	''' <remarks>yyyymmdd</remarks>
	Public Shared Function ParseStringRevDB(s As String) As Date
		Dim dr As Date
		' Only exactly eight digits are accepted; Nothing as provider means the current culture,
		' and any other text gives the null date.
		If Date.TryParseExact(s, "yyyyMMdd", Nothing, System.Globalization.DateTimeStyles.None, dr) Then
			Return dr
		Else
			Return DATENULL
		End If
	End Function

	''' <summary>
	''' Affiche la date selon un format DB (Jour/Mois/Année Heures:Minutes:Secondes)
	''' </summary>
	''' <remarks>ddmmyyyyHHnnss</remarks>
	Public Function DateTimeFormatStringDB() As String
		Return Value.ToString("ddMMyyyyHHmmss")
	End Function

	Public Shared Function DateTimeVBtoSQL(ByVal dvalue As Date, ByVal BDType As GDeclaration.EDBDriverType) As String
		Select Case BDType
			Case GDeclaration.EDBDriverType.EDBDTAccess
				' Access reads month first between # signs; escaped slashes and colons stay
				' literal whatever the culture.
				Return "#" & dvalue.ToString("MM\/dd\/yyyy HH\:mm\:ss") & "#"
			Case GDeclaration.EDBDriverType.EDBDTSQLServer
				' ODBC timestamp escape, written year first so the day and month cannot be
				' swapped.
				Return "{ts '" & dvalue.ToString("yyyy-MM-dd HH\:mm\:ss") & "'}"
			Case Else
				' Other drivers get a quoted day-first string.
				Return "'" & dvalue.ToString("dd\/MM\/yyyy HH\:mm\:ss") & "'"
		End Select
	End Function

	''' <summary>
	''' Convertit la date en Literal SQL comprenant la date et l'heure
	''' </summary>
	''' <param name="BDType">Le type de Driver de la base de données</param>
	''' <returns>Le Literal en chaine de caractère</returns>
	Public Function DateTimeVBtoSQL(BDType As GDeclaration.EDBDriverType) As String
		Return DateTimeVBtoSQL(Value, BDType)
	End Function

	''' <summary>
	''' Convertit la date en Literal SQL comprenant la date et une heure très précise
	''' </summary>
	''' <param name="BDType">Le type de Driver de la base de données</param>
	''' <returns>Le Literal en chaine de caractère</returns>
	Public Function LongDateTimeVBtoSQL(ByVal BDType As GDeclaration.EDBDriverType) As String
		Select Case BDType
			Case GDeclaration.EDBDriverType.EDBDTAccess
				Return "#" & Value.ToString("MM\/dd\/yyyy HH\:mm\:ss") & "#"
			Case GDeclaration.EDBDriverType.EDBDTSQLServer
				' Only SQL Server keeps milliseconds; Access and the default form drop them.
				Return "{ts '" & Value.ToString("yyyy-MM-dd HH\:mm\:ss.fff") & "'}"
			Case Else
				Return "'" & Value.ToString("dd\/MM\/yyyy HH\:mm\:ss") & "'"
		End Select
	End Function

	Public Shared Function ConvertDateFromSQL(ByVal SQLValue As Object) As Date
		Dim odbvalue As Object
		odbvalue = GGBasic.GetDBValue(SQLValue)
		If (odbvalue Is Nothing) Then
			' A database null becomes the null date, so DateIsNull holds after reading it.
			ConvertDateFromSQL = DATENULL
		Else
			ConvertDateFromSQL = odbvalue
		End If
	End Function

	Public Sub SQLToVB(ByVal SQLValue As Object)
		Value = ConvertDateFromSQL(SQLValue)
	End Sub

	Public Shared Function ConvertTimeFromSQL(ByVal SQLValue As Object) As Date
		Dim odbvalue As Object
		odbvalue = GGBasic.GetDBValue(SQLValue)
		If (odbvalue Is Nothing) Then
			' Nothing here is DateTime's minimum value, not the null date, and reads as midnight.
			ConvertTimeFromSQL = Nothing
		Else
			' Keeps only the time of day, placed on DateTime's minimum date, so the stored date
			' part is dropped.
			ConvertTimeFromSQL = New Date(CDate(odbvalue).TimeOfDay.Ticks)
		End If
	End Function

	Public Sub TimeSQLToVB(ByVal SQLValue As Object)
		Value = ConvertTimeFromSQL(SQLValue)
	End Sub

	Public Shared Function TimeVBtoSQL(ByVal dvalue As Date, ByVal BDType As GDeclaration.EDBDriverType) As String
		Select Case BDType
			Case GDeclaration.EDBDriverType.EDBDTAccess
				Return "#" & dvalue.ToString("HH\:mm\:ss") & "#"
			Case GDeclaration.EDBDriverType.EDBDTSQLServer
				' convert returns a full datetime whose date part is the server's base date.
				Return "convert(datetime,('" & dvalue.ToString("HH\:mm\:ss") & "'))"
			Case Else
				Return "'" & dvalue.ToString("HH\:mm\:ss") & "'"
		End Select
	End Function

	''' <summary>
	''' Convertit l'heure en chaine de caractère SQL sans la date
	''' </summary>
	''' <param name="BDType">Le type de Driver de la base de données</param>
	''' <returns>Le Literal en chaine de caractère</returns>
	''' <remarks>Équivalent de CONVERT</remarks>
	Public Function TimeVBtoSQL(BDType As GDeclaration.EDBDriverType) As String
		Return TimeVBtoSQL(Value, BDType)
	End Function

	''' <summary>
	''' Convertit la date en chaine de caractère SQL sans l'heure
	''' </summary>
	''' <param name="dvalue">La date à convertir</param>
	''' <param name="BDType">Le type de Driver de la base de données</param>
	''' <returns>Le Literal en chaine de caractère</returns>
	Public Shared Function DateVBtoSQL(ByVal dvalue As Date, ByVal BDType As GDeclaration.EDBDriverType) As String
		Select Case BDType
			Case GDeclaration.EDBDriverType.EDBDTAccess
				Return "#" & dvalue.ToString("MM\/dd\/yyyy") & "#"
			Case GDeclaration.EDBDriverType.EDBDTSQLServer
				Return "{d '" & dvalue.ToString("yyyy-MM-dd") & "'}"
			Case Else
				Return "'" & dvalue.ToString("dd\/MM\/yyyy") & "'"
		End Select
	End Function

	''' <summary>
	''' Convertit la date en chaine de caractère SQL sans l'heure
	''' </summary>
	''' <param name="BDType">Le type de Driver de la base de données</param>
	''' <returns>Le Literal en chaine de caractère</returns>
	Public Function DateVBtoSQL(BDType As GDeclaration.EDBDriverType) As String
		Return DateVBtoSQL(Value, BDType)
	End Function

	''' <summary>
	''' Convertit une chaine de caractères en Date
	''' </summary>
	''' <param name="StrDate">Date à convertir</param>
	''' <returns>Retourne la convertion</returns>
	''' <remarks>Utilise la conversion Française (France) par défaut</remarks>
	Public Shared Function StringToDate(ByVal StrDate As String, Optional culture As String = "fr-FR") As Date
		Try
			' NoCurrentDateDefault gives time-only text DateTime's minimum date instead of today;
			' fr-FR reads day first, so 05/03 is the fifth of March.
			StringToDate = DateTime.Parse(StrDate, New CultureInfo(culture, False), DateTimeStyles.NoCurrentDateDefault)
		Catch ex As Exception
			' Any failure, including Nothing as input, gives the null date.
			StringToDate = DATENULL
		End Try
	End Function

	''' <summary>
	''' Test si la date == #01/01/1900#
	''' </summary>
	Public Function DateIsNull() As Boolean
		' An exact match: the null date with a non-midnight time is not null.
		Return Value = DATENULL
	End Function

	''' <summary>
	''' Teste si la DateTime est null
	''' </summary>
	Public Function DateTimeIsNull() As Boolean
		' Same test as DateIsNull; the time part must also be midnight.
		Return Value = DATENULL
	End Function

	Public Function TimeIsNull() As Boolean
		' True at midnight as well as for the null date, which also sits at midnight.
		Return Value.TimeOfDay = TimeSpan.Zero
	End Function

	''' <summary>
	''' Donne une valeur null à la DateTime
	''' </summary>
	Public Sub SetDateNull()
		Value = DATENULL
	End Sub

	''' <summary>
	''' Donne une valeur null à la DateTime
	''' </summary>
	Public Sub SetDateTimeNull()
		Value = DATENULL
	End Sub

	''' <summary>
	''' Donne la fin du mois de la Date
	''' </summary>
	Public Function EndOfMonth() As GBDate
		Dim a As GBDate
		' Works on a copy, so this instance and its handlers are never touched.
		Dim e As New GBDate()
		e.Value = Me.Value
		a = e.StartOfMonth()
		' First of the next month minus one day gives the last day, e.g. 28 or 29 for February;
		' the time is midnight.
		a.Value = a.Value.AddMonths(1)
		a.Value = a.Value.AddDays(-1)
		Return a
	End Function

	''' <summary>
	''' Donne le premier jour du mois de la Date
	''' </summary>
	''' <returns>L'objet GBDate Start of Month</returns>
	Public Function StartOfMonth() As GBDate
		Dim a As New GBDate
		' The time of day is dropped.
		a.Value = New Date(Me.Value.Year, Me.Value.month, 1)
		Return a
	End Function

	''' <summary>
	''' Retourne le jour numDayInWeek de la semaine de la date
	''' </summary>
	''' <param name="numDayInWeek">Numéro du jour dans la semaine</param>
	''' <param name="firstDayOfWeek">Premier jour de la semaine</param>
	Public Function DayInWeek(numDayInWeek As Short, Optional firstDayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Monday) As Date
		Dim c As Short
		' Weekday gives 1 for firstDayOfWeek, so numDayInWeek uses the same numbering: with Monday
		' first, a Wednesday gives 3 and asking for 1 moves back two days; the time of day is
		' kept.
		c = Weekday(Value, firstDayOfWeek)
		Dim num As Short
		num = numDayInWeek - c
		DayInWeek = DateAdd(DateInterval.Day, num, Value)
	End Function

	''' <summary>
	''' Renvoi si la date est aujourd'hui
	''' </summary>
	Public Function IsToday() As Boolean
		' Today is the local date; the time of day is ignored.
		Return Value.Date = Today
	End Function

	''' <summary>
	''' Renvoi si la date interne est Demain
	''' </summary>
	''' <returns>Vrai si Demain</returns>
	Public Function IsTomorrow() As Boolean
		Return Value.Date = Today.AddDays(1)
	End Function

	''' <summary>
	''' Renvoi si la date interne est Hier
	''' </summary>
	''' <returns>Vrai ou faux hier</returns>
	Public Function IsYesterday() As Boolean
		Return Value.Date = Today.AddDays(-1)
	End Function

	''' <summary>
	''' Renvoi le Début de la Journée
	''' </summary>
	''' <param name="value">Date à traiter</param>
	Public Shared Function StartOfDay(ByVal value As Date) As Date
		' The result has midnight time and Unspecified kind.
		Return New Date(value.Year, value.Month, value.Day)
	End Function

	''' <summary>
	''' Renvoi le Début de la Journée
	''' </summary>
	Public Function StartOfDay() As Date
		Return StartOfDay(Me.Value)
	End Function

	''' <summary>
	''' Renvoi la Dernière seconde de la journée
	''' </summary>
	''' <param name="value">Date à traiter</param>
	Public Shared Function EndOfDay(ByVal value As Date) As DateTime
		' The last whole second, 23:59:59, so a timestamp with milliseconds after it falls
		' outside.
		EndOfDay = StartOfDay(value)
		EndOfDay = EndOfDay.AddDays(1)
		EndOfDay = EndOfDay.AddSeconds(-1)
	End Function

	''' <summary>
	''' Renvoi la Dernière seconde de la journée
	''' </summary>
	Public Function EndOfDay() As DateTime
		Return EndOfDay(Me.Value)
	End Function

	''' <summary>
	''' Fonction qui calcule avec le premier chiffre de la date
	''' </summary>
	Public Shared Function GDateDiff(ByVal interval As DateInterval, ByVal date1 As Date, ByVal date2 As Date) As Long
		' Truncating both dates first makes the count depend only on the leading units, e.g. 10:59
		' to 11:01 is one hour instead of zero; other intervals pass through unchanged.
		Select Case interval
			Case DateInterval.Day
				date1 = StartOfDay(date1)
				date2 = StartOfDay(date2)
			Case DateInterval.Hour
				date1 = StartOfDay(date1).AddHours(date1.Hour)
				date2 = StartOfDay(date2).AddHours(date2.Hour)
			Case DateInterval.Minute
				date1 = StartOfDay(date1).AddHours(date1.Hour).AddMinutes(date1.Minute)
				date2 = StartOfDay(date2).AddHours(date2.Hour).AddMinutes(date2.Minute)
			Case DateInterval.Year
				date1 = New Date(date1.Year, 1, 1)
				date2 = New Date(date2.Year, 1, 1)
			Case DateInterval.Month
				date1 = New Date(date1.Year, date1.Month, 1)
				date2 = New Date(date2.Year, date2.Month, 1)
		End Select
		Return DateDiff(interval, date1, date2)
	End Function

	Public Shared Function StringFormatOfDate() As String
		' useUserOverride True picks up the user's own short date format on this machine.
		Dim cult As New CultureInfo(CultureInfo.CurrentCulture.Name, True)
		Return cult.DateTimeFormat.ShortDatePattern
	End Function

	''' <summary>
	''' Ajout d'une heure à une date
	''' </summary>
	''' <param name="datevalue"></param>
	''' <param name="timevalue"></param>
	Public Shared Function AddTime(ByVal datevalue As Date, ByVal timevalue As Date) As Date
		' Adds only hours, minutes and seconds of timevalue; its date and milliseconds are ignored
		' and datevalue's own time is kept, e.g. 08:00 plus 01:30 gives 09:30.
		Return datevalue.AddHours(timevalue.Hour).AddMinutes(timevalue.Minute).AddSeconds(timevalue.Second)
	End Function

#End Region

End Class
