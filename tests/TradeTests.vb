''' <summary>
''' Checks trade figures against the fixed TestData trade and position tables, both through a
''' ReportGenerator and through a ReportTrades built straight from the tables. Generator wraps the
''' given tables with a two-point equity curve, the runup and drawdown data and fixed settings, so
''' each test sees the same account apart from the trades. The expected numbers are traced from
''' those tables: five trades, three of them ES, with an ES open position profit of 250. Null tables
''' and trade types written as display labels are covered as well.
''' </summary>
Public Class TradeTests

	Private Shared Function Generator(ByVal trades As DataTable, ByVal positions As DataTable) As ReportGenerator
		Dim dates() As Date = {#1/1/2024#, #1/31/2024#}
		Dim equities() As Double = {100000, 100500}
		Return New ReportGenerator(TestData.Formatter(), TestData.EquityCurve(dates, equities), TestData.Instruments(),
			TestData.RunupsDrawdowns(), TestData.RunupsDrawdowns(), TestData.Settings("100000", "0", "Monthly"), trades, positions)
	End Function

	<Fact>
	Public Sub TotalsAndInstrumentResultsComeFromTheTradesHandedToTheGenerator()
		Dim gen As ReportGenerator = Generator(TestData.Trades(), TestData.Positions())

		Dim tot = gen.TotalResults
		Assert.Equal(500.0, tot.NetProfit)
		Assert.Equal(5, tot.NumTrades)
		Assert.Equal(0.6, tot.PctProfitable, 12)
		' Three of the five trades win, and the profit factor is gross profit 800 over gross loss
		' 300, which nets to the 500 above.
		Assert.Equal(800.0 / 300.0, tot.ProfitFactor, 12)
		' Commission of 40 splits into 30 on futures and 10 on equities.
		Assert.Equal(40.0, tot.Commission)
		Assert.Equal(30.0, tot.CommissionOnFutures)
		Assert.Equal(10.0, tot.CommissionOnEquities)
		Assert.Equal(250.0, tot.OpenPosProfit)
		' Total return adds open position profit to net profit: 500 + 250 = 750.
		Assert.Equal(750.0, tot.TotalReturn)

		' ReportInstruments takes the generator, and its results for ES count only ES trades, 3 of
		' the 5.
		Dim es = New ReportInstruments(TestData.Instruments(), gen).Cast(Of ReportInstruments.Instrument)().First()
		Assert.Equal("ES", es.Symbol)
		Assert.Equal(700.0, es.Results.NetProfit)
		Assert.Equal(3, es.Results.NumTrades)
		Assert.Equal(250.0, es.Results.OpenPosProfit)
		' Efficiencies 0.6, 0.4 and 0.8 of ES alone, not 0.2 for all five trades; entry and exit
		' are 0.1 and 0.2 above them.
		Assert.Equal(Math.Sqrt(0.08 / 3), es.Results.StdDevTotalEfficiency, 12)
		Assert.Equal(Math.Sqrt(0.08 / 3), es.Results.StdDevEntryEfficiency, 12)
		Assert.Equal(Math.Sqrt(0.08 / 3), es.Results.StdDevExitEfficiency, 12)
	End Sub

	<Fact>
	Public Sub TradeStatisticsFromTheTradesAndPositionsTables()
		Dim trades As New ReportTrades(TestData.Trades(), TestData.Positions())

		Assert.Equal(2, trades.CalcMaxConsecutiveWinners())
		Assert.Equal(2, trades.CalcMaxConsecutiveLosers())
		' The best winning trade is 5% and the worst loser -2%, keeping its sign.
		Assert.Equal(0.05, trades.CalcMaxWinPct())
		Assert.Equal(-0.02, trades.CalcMaxLossPct())
		Assert.Equal(-100.0, trades.CalcSelectNetProfit(50, 0))
		Assert.Equal(7.0, trades.CalcTotalUnitsTraded())
		Assert.Equal(3.0, trades.CalcAverageTradeBars())
		' The ES wins took 3 and 4 bars, its loss 1.
		Assert.Equal(3.5, trades.CalcAverageTradeBars(1, ReportTrades.TradeTypeWinLose.Win))
		' A single row can be wrapped as a Trade, and the fourth row's quantity comes back signed.
		Assert.Equal(-2.0, New ReportTrades.Trade(TestData.Trades().Rows(3)).Quantity)

		Dim runups = trades.CalcTradeRunups()
		Assert.Equal(700.0, runups.Max)
		Assert.Equal(#1/1/2024 11:00:00 PM#, runups.MaxDate)
		Assert.Equal(266.0, runups.Avg, 12)
		Dim drawdowns = trades.CalcTradeDrawdowns()
		' Drawdowns are negative amounts, so the largest one is -300.
		Assert.Equal(-300.0, drawdowns.Max)
		Assert.Equal(#1/8/2024 10:00:00 PM#, drawdowns.MaxDate)

		' Over all five trades, entry efficiency averages 0.1 above total efficiency.
		Assert.Equal(0.5, trades.CalcAverageTotalEfficiency(), 12)
		Assert.Equal(0.6, trades.CalcAverageEntryEfficiency(), 12)
		Assert.Equal(0.2, trades.CalcStdDevExitEfficiency(), 12)
		Assert.Equal(New TimeSpan(3, 40, 0), trades.CalcAverageTradeTime(-1, ReportTrades.TradeTypeWinLose.Win))
		Assert.Equal(New TimeSpan(2, 30, 0), trades.CalcAverageTradeTime(-1, ReportTrades.TradeTypeWinLose.Lose))
	End Sub

	<Fact>
	Public Sub WithoutTradesTablesEveryTradeFigureIsZero()
		' Passing Nothing for both tables must not throw, and every trade total falls to zero.
		Dim tot = Generator(Nothing, Nothing).TotalResults

		Assert.Equal(0.0, tot.NetProfit)
		Assert.Equal(0, tot.NumTrades)
		Assert.Equal(0.0, tot.OpenPosProfit)
	End Sub

	<Fact>
	Public Sub DisplayLabelsOfTheTradeTypesReadAsTheirTypes()
		Dim tbl As DataTable = TestData.Trades()
		' Rows 1 and 3 get display labels in the type column, and all five trades must still be
		' counted.
		tbl.Rows(1)(ReportTrades.TRD_TYPE) = pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_EXIT
		tbl.Rows(3)(ReportTrades.TRD_TYPE) = pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_SHORT_EXIT

		Assert.Equal(5, New ReportTrades(tbl, Nothing).CalcNumTrades())
	End Sub

End Class
