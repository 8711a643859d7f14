' Turns report values (doubles, integers, dates, strings, time spans, percentages and prices) into
' display strings using two cultures held by the instance: UserCulture for ordinary numbers, dates
' and times, and CurrencyCulture for currency amounts and prices. Overloads that take a default
' text return it when the value is NaN, or Nothing for dates and strings, instead of formatting.
' GetFormattedPrice turns a display-type code into a numeric format string and passes it to
' GetCurrencyPriceFromCultureString. That method places the caller's currency symbol and the sign
' according to the currency culture's patterns. The constructor sets both cultures, and their
' properties can replace them later.
Imports System.Globalization
Imports pmResources

Public NotInheritable Class ReportFormatter
	''' <summary>
	''' Supplies decimal digits, the number format and the positive and negative placement patterns
	''' for currency and price output.
	''' </summary>
	Private mCurrencyCulture As CultureInfo
	''' <summary>
	''' Governs every general number, date, time and percentage conversion in this class.
	''' </summary>
	Private mUserCulture As CultureInfo
	Private mUSCulture As CultureInfo

	Public Overloads Function Format(ByVal value As Double, Optional ByVal theDefaultValue As String = "") As String
		If Double.IsNaN(value) Then
			Format = theDefaultValue
		Else
			Format = value.ToString(UserCulture)
		End If
	End Function


	''' <summary>
	''' The "N" specifier adds group separators and fixes the decimals; with 2 places and a culture
	''' using comma grouping and a period decimal, 1234.5 becomes "1,234.50".
	''' </summary>
	Public Overloads Function Format(ByVal value As Double, ByVal theNumberOfDecimalPlaces As Integer, Optional ByVal theDefaultValue As String = "") As String
		If Double.IsNaN(value) Then
			Format = theDefaultValue
		Else
			Dim aFormattingString As String = String.Format("N{0}", theNumberOfDecimalPlaces)
			Format = value.ToString(aFormattingString, UserCulture)
		End If
	End Function


	Public Overloads Function Format(ByVal value As Integer) As String
		Format = value.ToString("N0", UserCulture)
	End Function


	Public Overloads Function Format(ByVal value As Date, Optional ByVal theDefaultValue As String = "") As String
		' A Date compared with Nothing is compared with Date.MinValue, so 1 January of year 1 is
		' treated as missing and gets the default text.
		If value = Nothing Then
			Format = theDefaultValue
		Else
			' "d" is the user culture's short date pattern, with no time part.
			Format = value.ToString("d", UserCulture)
		End If
	End Function

	Public Overloads Function FormatTime(ByVal value As Date, Optional ByVal theDefaultValue As String = "") As String
		If value = Nothing Then
			Return theDefaultValue
		Else
			' "g" adds the short time to the short date, unlike the date-only Format overload.
			Return value.ToString("g", UserCulture)
		End If
	End Function

	Public Overloads Function Format(ByVal value As String, Optional ByVal theDefaultValue As String = "") As String
		' In Visual Basic, comparing a string with Nothing is also true for an empty string, so
		' both null and "" return the default.
		If value = Nothing Then
			Format = theDefaultValue
		Else
			Format = value
		End If
	End Function

	''' <summary>
	''' Uses the invariant culture, so the decimal point is always a period whatever UserCulture is.
	''' </summary>
	Public Function FormatInvariant(ByVal value As Double, Optional ByVal theDefaultValue As String = "") As String
		If Double.IsNaN(value) Then
			FormatInvariant = theDefaultValue
		Else
			FormatInvariant = value.ToString(CultureInfo.InvariantCulture)
		End If
	End Function


	Public Function FormatCurrency(ByVal value As Double, Optional ByVal theDefaultValue As String = "") As String
		' The default is set first and replaced only for a real number, so NaN keeps it.
		FormatCurrency = theDefaultValue
		If Not Double.IsNaN(value) Then
			FormatCurrency = value.ToString("C", CurrencyCulture)
		End If
	End Function


	Public Function FormatPercentage(ByVal value As Double, Optional ByVal theDefaultValue As String = "") As String
		If Double.IsNaN(value) Then
			FormatPercentage = theDefaultValue
		Else
			' "P" multiplies by 100, so 0.125 is shown as 12.5 percent, using the culture's
			' percent digits and pattern.
			Return value.ToString("P", Me.UserCulture)
		End If
	End Function


	''' <summary>
	''' The thresholds are strict. Above 60 total minutes the text shows total hours (days times 24
	''' plus the hour part) and minutes, so 1 day 2 h 5 min gives 26 and 5. Above 1 minute it shows
	''' minutes and seconds, so 90 s gives 1 and 30. Otherwise it shows only seconds.
	''' </summary>
	Public Overloads Function Format(ByVal value As TimeSpan) As String
		If value.TotalMinutes > 60 Then
			Return String.Format(UserCulture, Properties.Resources.STR_TIMESPAN_FORMAT_HOURS, _
				value.Hours + (value.Days * 24), _
				value.Minutes)
		ElseIf value.TotalMinutes > 1 Then
			Return String.Format(UserCulture, Properties.Resources.STR_TIMESPAN_FORMAT_MINUTES, _
				value.Minutes, _
				value.Seconds)
		Else
			Return String.Format(UserCulture, Properties.Resources.STR_TIMESPAN_FORMAT_SECONDS, _
				value.Seconds)
		End If
	End Function

	' --------------------  convert prices to strings -------------------------------------------------------------
	Public Function TestFormattedPrice(ByRef d As Double) As List(Of String)
		Dim s As New List(Of String)

		Return s
	End Function


	''' <summary>
	''' Codes 1 to 6 map to 0 to 5 decimals and code 23 to 6. The fraction codes 7 to 22 only pick
	''' 5, 6 or 7 decimals and still output a decimal number. Any other code uses CurrencyCulture's
	''' CurrencyDecimalDigits, so a culture with 2 digits gives "N2".
	''' </summary>
	Public Function GetFormattedPrice(ByRef instCurr As String, ByRef displayType As Integer, ByRef prc As Double) As String
		Dim sFormat As String = "N"

		Select Case displayType
			Case 1 : sFormat = "N0"
			Case 2 : sFormat = "N1"
			Case 3 : sFormat = "N2"
			Case 4 : sFormat = "N3"
			Case 5 : sFormat = "N4"
			Case 6 : sFormat = "N5"
			Case 23 : sFormat = "N6"
			Case 7 : sFormat = "N5" ' 1/2
			Case 8 : sFormat = "N5" ' 1/4
			Case 9 : sFormat = "N5" ' 1/8
			Case 10 : sFormat = "N5" ' 1/16
			Case 11 : sFormat = "N5" ' 1/32
			Case 12 : sFormat = "N5" ' 1/64
			Case 13 : sFormat = "N6" ' 16ths & 100ths
			Case 14 : sFormat = "N7" ' 32nds (hex)
			Case 15 : sFormat = "N7" ' 64ths (hex)
			Case 16 : sFormat = "N7" ' 128ths (hex)
			Case 17 : sFormat = "N7" ' 256ths (hex)
			Case 18 : sFormat = "N7" ' 320ths (hex)
			Case 19 : sFormat = "N7" ' 321 - 1/32nd PLUS
			Case 20 : sFormat = "N7" ' 641 - 1/64th PLUS
			Case 21 : sFormat = "N7" ' 1281 - 1/128th PLUS
			Case 22 : sFormat = "N7" ' 2561 - 1/256th PLUS
			Case Else : sFormat = "N" + CurrencyCulture.NumberFormat.CurrencyDecimalDigits.ToString

		End Select
		Return GetCurrencyPriceFromCultureString(instCurr, sFormat, prc)
	End Function

	' ----------------------------------------------------------------------------------------------------
	' will return a string as currency with accounting for positive and negative prices based on culture
	Private Function GetCurrencyPriceFromCultureString(ByRef sCurrencySymbol As String, ByRef sFormat As String, ByVal dValue As Double) As String
		' The absolute value is formatted and the symbol and sign are added by hand, so the
		' caller's symbol replaces the culture's own. For example, 12.5 with "N2", symbol "$" and
		' negative pattern 1 gives "-$12.50". Pattern numbers outside the handled range fall back
		' to symbol-first for positives and parentheses for negatives.
		Dim sPriceString As String
		sPriceString = Math.Abs(dValue).ToString(sFormat, Me.CurrencyCulture)

		' Zero takes the positive branch, so it never gets a sign or parentheses.
		If dValue >= 0 Then
			Select Case Me.CurrencyCulture.NumberFormat.CurrencyPositivePattern
				' $n, n$, $ n, n $
				Case 0 : Return sCurrencySymbol & sPriceString
				Case 1 : Return sPriceString & sCurrencySymbol
				Case 2 : Return sCurrencySymbol & " " & sPriceString
				Case 3 : Return sPriceString & " " & sCurrencySymbol
				Case Else : Return sCurrencySymbol & sPriceString
			End Select
		Else
			Select Case Me.CurrencyCulture.NumberFormat.CurrencyNegativePattern
				'({$n}), ({n$}),{($n)},{(n$)},{$-n},{n-$},{n$-},{$n-},{-n$},{-$n},{n-$}
				'{$ -n},{$ n-},{n $-},{-n $},{-$ n},{n- $},{($ n)},{(n $)}
				Case 0 : Return "(" & sCurrencySymbol & sPriceString & ")"
				Case 1 : Return Me.CurrencyCulture.NumberFormat.NegativeSign & sCurrencySymbol & sPriceString
				Case 2 : Return sCurrencySymbol & Me.CurrencyCulture.NumberFormat.NegativeSign & sPriceString
				Case 3 : Return sCurrencySymbol & sPriceString & Me.CurrencyCulture.NumberFormat.NegativeSign
				Case 4 : Return "(" & sPriceString & sCurrencySymbol & ")"
				Case 5 : Return Me.CurrencyCulture.NumberFormat.NegativeSign & sPriceString & sCurrencySymbol
				Case 6 : Return sPriceString & Me.CurrencyCulture.NumberFormat.NegativeSign & sCurrencySymbol
				Case 7 : Return sPriceString & sCurrencySymbol & Me.CurrencyCulture.NumberFormat.NegativeSign
				Case 8 : Return Me.CurrencyCulture.NumberFormat.NegativeSign & sPriceString & " " & sCurrencySymbol
				Case 9 : Return Me.CurrencyCulture.NumberFormat.NegativeSign & sCurrencySymbol & " " & sPriceString
				Case 10 : Return sPriceString & " " & sCurrencySymbol & Me.CurrencyCulture.NumberFormat.NegativeSign
				Case 11 : Return sCurrencySymbol & " " & sPriceString & Me.CurrencyCulture.NumberFormat.NegativeSign
				Case 12 : Return sCurrencySymbol & " " & Me.CurrencyCulture.NumberFormat.NegativeSign & sPriceString
				Case 13 : Return sPriceString & Me.CurrencyCulture.NumberFormat.NegativeSign & " " & sCurrencySymbol
				Case 14 : Return "(" & sCurrencySymbol & " " & sPriceString & ")"
				Case 15 : Return "(" & sPriceString & " " & sCurrencySymbol & ")"
				Case Else : Return "(" & sCurrencySymbol & sPriceString & ")"

			End Select
		End If
	End Function

	''' <summary>
	''' Splits the absolute price into a whole part and a fraction, adds fracRound to the fraction
	''' and carries into the whole part when it reaches 1. It then floors the fraction times denom
	''' to get the numerator. With reduction, 101.375 over 32 gives 12/32, then 6/16, then "101
	''' 3/8". Because denom is ByRef, the reduction also halves the caller's variable.
	''' </summary>
	Private Function FormatSimpleFractionalPrice(ByRef prc As Double, ByRef fracRound As Double, ByRef denom As Integer, Optional ByVal reduceToSimplest As Boolean = False) As String
		Dim out As String = ""
		Dim negative As Boolean = (prc < 0)
		Dim sign As String = ""

		Dim px As Double = Math.Abs(prc)
		Dim whole As Double = Math.Floor(px)
		' whole is already floored, so the conversion to Integer is exact, but a price beyond
		' Integer.MaxValue raises OverflowException.
		Dim wholeVal As Integer = whole
		If negative Then sign = "-"
		Dim frac As Double = px - whole
		frac += fracRound
		If frac >= 1 Then
			frac -= 1
			wholeVal += 1
		End If
		Dim fracVal As Integer = Math.Floor(frac * denom)
		If reduceToSimplest Then
			' The zero test stops the loop, since zero is even and would otherwise be shifted
			' forever.
			While (fracVal And 1) = 0 AndAlso Not fracVal = 0
				fracVal >>= 1
				denom = denom >> 1
			End While
		End If
		If fracVal = 0 Then
			out = String.Format("{0}{1}", sign, wholeVal)
		Else
			out = String.Format("{0}{1} {2}/{3}", sign, wholeVal, fracVal, denom)
		End If
		Return out
	End Function

	''' <summary>
	''' The fraction times denom gives a two-digit numerator, and the tenths of what remains give
	''' the trailing digit. With denom 32, 99.515625 gives 16.5 and so "99'16.5". A zero numerator
	''' prints only the whole part and drops the trailing digit.
	''' </summary>
	Private Function FormatCompoundFractionalPrice(ByRef prc As Double, ByRef fracRound As Double, ByRef denom As Integer, ByRef secondDenom As Integer) As String
		Dim out As String = ""
		Dim negative As Boolean = (prc < 0)
		Dim sign As String = ""

		Dim px As Double = Math.Abs(prc)
		Dim whole As Double = Math.Floor(px)
		Dim wholeVal As Integer = whole
		If negative Then sign = "-"
		Dim frac As Double = (px - whole) * denom
		Dim fracVal As Integer = Math.Floor(frac)
		Dim secondFracVal As Integer = Math.Floor((frac - fracVal) * 10)
		If fracVal = 0 Then
			out = String.Format("{0}{1}", sign, wholeVal)
		Else
			out = String.Format("{0}{1}'{2}.{3}", sign, wholeVal, fracVal.ToString("00"), secondFracVal)
		End If
		Return out
	End Function

	Public Property CurrencyCulture() As CultureInfo
		Get
			Return mCurrencyCulture
		End Get
		Set(ByVal value As CultureInfo)
			mCurrencyCulture = value
		End Set
	End Property

	Public Property UserCulture() As CultureInfo
		Get
			Return mUserCulture
		End Get
		Set(ByVal value As CultureInfo)
			mUserCulture = value
		End Set
	End Property

	''' <summary>
	''' Takes the symbol from the RegionInfo for CurrencyCulture's LCID, not from its NumberFormat,
	''' so edits to that NumberFormat do not show here. A neutral culture makes the RegionInfo
	''' constructor throw ArgumentException.
	''' </summary>
	Public ReadOnly Property CurrencySymbol() As String
		Get
			Dim regionInfo As System.Globalization.RegionInfo
			regionInfo = New Globalization.RegionInfo(Me.CurrencyCulture.LCID)
			Return regionInfo.CurrencySymbol
		End Get
	End Property

	''' <summary>
	''' All three cultures are stored as given and are not checked for Nothing.
	''' </summary>
	Public Sub New(ByVal theCurrencyCulture As CultureInfo, ByVal theUserCulture As CultureInfo, ByVal theUSCulture As CultureInfo)
		Me.mCurrencyCulture = theCurrencyCulture
		Me.mUserCulture = theUserCulture
		Me.mUSCulture = theUSCulture
	End Sub

End Class
