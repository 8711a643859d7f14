Namespace Data

	''' <summary>
	''' The length of a reporting period: Daily, Weekly, Monthly or Annual. A Structure, so values
	''' compare with = and &lt;&gt; and serve in Select Case.
	''' </summary>
	Public Structure PeriodType

		Private Shared ReadOnly mNames() As String = {"Daily", "Weekly", "Monthly", "Annual"}

		Public Shared ReadOnly Daily As New PeriodType(0)
		Public Shared ReadOnly Weekly As New PeriodType(1)
		Public Shared ReadOnly Monthly As New PeriodType(2)
		Public Shared ReadOnly Annual As New PeriodType(3)

		Private mIndex As Integer

		Private Sub New(ByVal index As Integer)
			mIndex = index
		End Sub

		''' <summary>
		''' Reads one of the four English names in any case; anything else, "" and Nothing
		''' included, gives Monthly.
		''' </summary>
		Public Shared Function FromString(ByVal name As String) As PeriodType
			For i As Integer = 0 To mNames.Length - 1
				If String.Equals(mNames(i), name, StringComparison.OrdinalIgnoreCase) Then Return New PeriodType(i)
			Next
			Return Monthly
		End Function

		''' <summary>
		''' The English name, as FromString reads it.
		''' </summary>
		Public Overrides Function ToString() As String
			Return mNames(mIndex)
		End Function

		''' <summary>
		''' The display name from the resources.
		''' </summary>
		Public Function ToLocalizedString() As String
			Select Case mIndex
				Case 0 : Return pmResources.Properties.Resources.STR_PERIOD_DAILY
				Case 1 : Return pmResources.Properties.Resources.STR_PERIOD_WEEKLY
				Case 2 : Return pmResources.Properties.Resources.STR_PERIOD_MONTHLY
				Case Else : Return pmResources.Properties.Resources.STR_PERIOD_ANNUAL
			End Select
		End Function

		Public Shared Operator =(ByVal a As PeriodType, ByVal b As PeriodType) As Boolean
			Return a.mIndex = b.mIndex
		End Operator

		Public Shared Operator <>(ByVal a As PeriodType, ByVal b As PeriodType) As Boolean
			Return a.mIndex <> b.mIndex
		End Operator

	End Structure

End Namespace
