' Base types for exposing a DataTable's rows as objects. DataTableCollection provides ICollection
' members over the rows and leaves GetEnumerator to subclasses. TableEnumerator steps through row
' indexes and hands each row to a subclass's ObjectFromRow. The shared GetDB helpers read one
' column of a row and return a fixed fallback (zero, an empty string, False or today's date) when
' the cell is DBNull or will not convert.
Imports System.Math

Public MustInherit Class DataTableCollection
	Implements System.Collections.ICollection

	Protected table As DataTable

	Public Sub New(ByVal tbl As DataTable)
		Me.table = tbl
	End Sub

	''' <summary>
	''' Copies the raw DataRow objects, not the objects a subclass's enumerator builds from them.
	''' </summary>
	Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
		Me.table.Rows.CopyTo(array, index)
	End Sub

	Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
		Get
			If Me.table Is Nothing Then Return 0
			Return Me.table.Rows.Count
		End Get
	End Property

	Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
		Get
			Return Me.table.Rows.IsSynchronized
		End Get
	End Property

	Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
		Get
			Return Me.table.Rows.SyncRoot
		End Get
	End Property

	''' <summary>
	''' The cell is read as a double and rounded to whole ticks, so 10000000 gives one second. A
	''' missing column throws before the Try, so only conversion failures become a zero span.
	''' </summary>
	Public Shared Function GetDBTimeSpan(ByVal dr As DataRow, ByVal f As String) As TimeSpan
		If dr(f).GetType() Is System.DBNull.Value.GetType() Then
			Return New TimeSpan(0)
		Else
			Try
				Dim ticks As Long = CLng(CDbl(dr(f)))
				Return New TimeSpan(ticks)
			Catch ex As Exception
				Return New TimeSpan(0)
			End Try
		End If
	End Function
	Public Shared Function GetDBDecimal(ByVal dr As DataRow, ByVal f As String) As Double
		If dr(f).GetType() Is System.DBNull.Value.GetType() Then
			Return 0.0
		Else
			Try
				Return CDbl(dr(f))
			Catch ex As Exception
				Return 0.0
			End Try
		End If
	End Function

	Public Shared Function GetDBDouble(ByVal dr As DataRow, ByVal f As String) As Double
		If dr(f).GetType() Is System.DBNull.Value.GetType() Then
			Return 0.0
		Else
			Try
				Return CDbl(dr(f))
			Catch ex As Exception
				Return 0.0
			End Try
		End If
	End Function

	Public Shared Function GetDBInteger(ByVal dr As DataRow, ByVal f As String) As Integer
		If dr(f).GetType Is System.DBNull.Value.GetType Then
			Return 0
		Else
			Try
				Return CInt(dr(f))
			Catch ex As Exception
				Return 0
			End Try
		End If
	End Function

	Public Shared Function GetDBString(ByVal dr As DataRow, ByVal f As String) As String
		If dr(f).GetType Is System.DBNull.Value.GetType Then
			Return ""
		Else
			Try
				Return CStr(dr(f))
			Catch ex As Exception
				Return ""
			End Try
		End If
	End Function

	''' <summary>
	''' Missing or unconvertible dates become today's date at midnight and cannot be told apart from
	''' a real date of today.
	''' </summary>
	Public Shared Function GetDBDate(ByVal dr As DataRow, ByVal f As String) As Date
		If dr(f).GetType Is System.DBNull.Value.GetType Then
			Return Today
		Else
			Try
				Return CDate(dr(f))
			Catch ex As Exception
				Return Today
			End Try
		End If
	End Function

	''' <summary>
	''' Any non-zero integer is True; a Boolean cell converts to -1 or 0 first.
	''' </summary>
	Public Shared Function GetDBBit(ByVal dr As DataRow, ByVal f As String) As Boolean
		If dr(f).GetType Is System.DBNull.Value.GetType Then
			Return False
		Else
			Try
				If CInt(dr(f)) = 0 Then Return False Else Return True
			Catch ex As Exception
				Return False
			End Try
		End If
	End Function


	Public MustOverride Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator



End Class

Public MustInherit Class TableEnumerator
	Implements System.Collections.IEnumerator

	''' <summary>
	''' Reading this before the first MoveNext, or after MoveNext has returned False, indexes
	''' outside the rows and throws.
	''' </summary>
	ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
		Get
			Return ObjectFromRow(Me.table.Rows(Me.cur))
		End Get
	End Property

	Private table As DataTable
	Private count As Integer = 0
	Private cur As Integer = -1


	Protected MustOverride Function ObjectFromRow(ByVal dr As DataRow) As Object


	Public Sub New(ByVal tbl As DataTable)
		Me.table = tbl

		If Me.table Is Nothing Then
			count = 0
		Else
			' The row count is fixed here, so rows added to the table later are not enumerated.
			count = Me.table.Rows.Count
		End If
		cur = -1
	End Sub

	Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
		cur += 1
		Return cur < count
	End Function

	Public Sub Reset() Implements System.Collections.IEnumerator.Reset
		cur = -1
	End Sub

End Class
