''' <summary>
''' Codes shared with the host program.
''' </summary>
Public Class ConstTypes

	''' <summary>
	''' The AssetClass values of the trades table.
	''' </summary>
	Public Enum Assets As Integer
		Futures = 1
		Equities = 2
		Currencies = 3
	End Enum

End Class
