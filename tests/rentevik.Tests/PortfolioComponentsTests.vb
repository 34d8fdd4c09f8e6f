Imports pmDataSetProviders

''' <summary>Money management, ranking, portfolio stops, constraints and currencies reach a run's stored result.</summary>
Public Class PortfolioComponentsTests

 ' The bars of BacktestTests: with Length 3 a long trade +100 (100 shares) and one -150 on each stock.
 Private ReadOnly mCloses As Double() = {10, 10, 10, 10, 12, 13, 14, 13, 11, 9, 9, 9, 12, 13, 10.5, 8}

 Private Function Run(portfolioId As Integer) As Integer
  Return Assert.Single(TestData.RunBacktest(portfolioId, #1/1/2024#, #1/22/2024#).ResultIDs)
 End Function

 Private Sub AddConstraint(portfolioId As Integer, type As pmStruct.pmData.enumConstraintType, limit As String)
  Dim lnId As Integer = dspDatabase.Insert("INSERT INTO constraints (portfolio_id, constraint_type) VALUES (@p0, @p1)", portfolioId, CInt(type))
  dspDatabase.Execute("INSERT INTO constraint_parameters (constraint_id, name, param_type, value) VALUES (@p0, 'Limit', @p1, @p2)",
                      lnId, CInt(pmStruct.pmData.enumParamType.NUMERIC), limit)
 End Sub

 <Fact>
 Public Sub MaximumPositionsRefusesTheSecondEntry()
  TestData.NewDatabase()
  TestData.AddStock(1, "AAA", #1/1/2024#, mCloses)
  TestData.AddStock(2, "BBB", #1/1/2024#, mCloses)
  TestData.AddPortfolio(1, {1, 2}, 3)
  TestData.AddPortfolio(2, {1, 2}, 3)
  AddConstraint(2, pmStruct.pmData.enumConstraintType.MaxPositions, "1")
  Dim lnFree As Integer = Run(1)
  Dim lnLimited As Integer = Run(2)
  Assert.Equal(4L, TestData.Stored(lnFree, "number_of_trades"))
  Assert.Equal(-100.0, CDbl(TestData.Stored(lnFree, "net_profit")), 6)
  Assert.Equal(2L, TestData.Stored(lnLimited, "number_of_trades"))
  Assert.Equal(-50.0, CDbl(TestData.Stored(lnLimited, "net_profit")), 6)
  ' The refusal and its reason are kept with the result (constraint trace log).
  Dim lsLog As String = CStr(dspDatabase.Scalar("SELECT content FROM analysis_tables WHERE analysis_id = @p0 AND table_name = 'TraceLog_meLogPE'", lnLimited))
  Assert.Contains("BBB = Order rejected: 0 open positions + 1 pending entries + this order = 2, above the portfolio maximum of 1", lsLog)
 End Sub

 ' BBB trails AAA by one bar, so its entries come while AAA's position is open: 1300 held + 1200 ordered
 ' is 2.5% of the 100000 capital, past a 1.5% gross limit; AAA's own entries (1.2%) pass.
 <Fact>
 Public Sub GrossPositionRatioRefusesTheEntryPastTheLimit()
  TestData.NewDatabase()
  TestData.AddStock(1, "AAA", #1/1/2024#, mCloses)
  TestData.AddStock(2, "BBB", #1/1/2024#, {10.0}.Concat(mCloses.Take(15)).ToArray())
  TestData.AddPortfolio(1, {1}, 3)
  TestData.AddPortfolio(2, {1, 2}, 3)
  TestData.AddPortfolio(3, {1, 2}, 3)
  AddConstraint(3, pmStruct.pmData.enumConstraintType.ConstrainGrossPosnTotal, "0.015")
  Dim lnAlone As Integer = Run(1)
  Dim lnFree As Integer = Run(2)
  Dim lnLimited As Integer = Run(3)
  Assert.True(CLng(TestData.Stored(lnFree, "number_of_trades")) > 2L)
  Assert.Equal(2L, TestData.Stored(lnLimited, "number_of_trades"))
  Assert.Equal(CDbl(TestData.Stored(lnAlone, "net_profit")), CDbl(TestData.Stored(lnLimited, "net_profit")), 6)
  Dim lsLog As String = CStr(dspDatabase.Scalar("SELECT content FROM analysis_tables WHERE analysis_id = @p0 AND table_name = 'TraceLog_meLogPE'", lnLimited))
  Assert.Contains("BBB = ratio 0.025 exceeds limit 0.015", lsLog)
 End Sub


 ''' <summary>A currency pair (bid and ".A" ask instruments, category Currency) with daily bars (volume type 1, as
 ''' pcBacktestEnv looks them up): rate from 12/29/2023, newRate from 1/10/2024 (bid = ask); and the
 ''' exchange_rates row converting from to to through it.</summary>
 Private Sub AddExchangeRate(id As Integer, fromCurrency As String, toCurrency As String, rate As Double, newRate As Double)
  Dim lsPair As String = fromCurrency & toCurrency
  For Each lcLeg In {Tuple.Create(id, lsPair), Tuple.Create(id + 1, lsPair & ".A")}
   dspDatabase.Execute("INSERT INTO instruments (instrument_id, symbol, category, asset_class, base_currency) VALUES (@p0, @p1, @p2, 3, @p3)",
                       lcLeg.Item1, lcLeg.Item2, CInt(pmStruct.pmData.enumInstrumentCategory.Currency), toCurrency)
   dspDatabase.Execute("INSERT INTO price_variables (price_id, instrument_id, symbol, compression, compression_name, volume_type) VALUES (@p0, @p0, @p1, @p2, 'Daily', 1)",
                       lcLeg.Item1, lcLeg.Item2, CInt(pmStruct.pmData.enumCompression.EOD))
   dspDatabase.Execute("INSERT INTO price_bars (price_id, bar_date, open, high, low, close) VALUES (@p0, @p1, @p2, @p2, @p2, @p2), (@p0, @p3, @p4, @p4, @p4, @p4)",
                       lcLeg.Item1, #12/29/2023#, rate, #1/10/2024#, newRate)
  Next
  dspDatabase.Execute("INSERT INTO exchange_rates (exchange_rate_id, from_currency, to_currency, symbol1, source1) VALUES (@p0, @p1, @p2, @p3, 0)", id, fromCurrency, toCurrency, lsPair)
 End Sub

 ' A EUR stock (converted in units: each price at its date's rate) in a USD portfolio, EUR->USD 1.25 until
 ' 1/10, then 1.5. The bars' trades: bought 1/8 at 12, sold 1/11 at 13: 100 x (13 x 1.5 - 12 x 1.25) = 450;
 ' bought 1/18 at 12, sold 1/22 at 10.5: 100 x (10.5 - 12) x 1.5 = -225.
 <Fact>
 Public Sub ForeignInstrumentIsValuedAtTheStoredExchangeRates()
  TestData.NewDatabase()
  TestData.AddStock(1, "EEE", #1/1/2024#, mCloses, "EUR")
  AddExchangeRate(50, "EUR", "USD", 1.25, 1.5)
  dspDatabase.Execute("UPDATE instruments SET conversion_rate_id = 50, investment_type = @p0 WHERE instrument_id = 1", CInt(pmStruct.pmData.ConversionTypeCode.Units))
  TestData.AddPortfolio(1, {1}, 3)
  Dim lnResult As Integer = Run(1)
  Assert.Equal(2L, TestData.Stored(lnResult, "number_of_trades"))
  Assert.Equal(450.0, CDbl(TestData.Stored(lnResult, "gross_profit")), 6)
  Assert.Equal(225.0, CDbl(TestData.Stored(lnResult, "net_profit")), 6)
 End Sub


 ''' <summary>A components row naming a class of this test assembly (its file's full path).</summary>
 Private Sub AddComponent(id As Integer, type As Integer, plugin As Type)
  dspDatabase.Execute("INSERT INTO components (component_id, name, type, dll_name, dll_class) VALUES (@p0, @p1, @p2, @p3, @p4)",
                      id, plugin.Name, type, plugin.Assembly.Location, plugin.FullName)
 End Sub

 Private Sub AddGroupComponentParameter(groupId As Integer, componentId As Integer, name As String, value As String)
  dspDatabase.Execute("INSERT INTO group_component_parameters (group_id, component_id, name, param_type, value) VALUES (@p0, @p1, @p2, 1, @p3)",
                      groupId, componentId, name, value)
 End Sub

 ' 2.4% of the 100000 equity buys 200 shares at the signal close 12 (first entry) and floor(2404.8 / 12) = 200
 ' at the second: twice the fixed 100 shares' -50. At 0.01% no whole share is paid for: every entry is refused.
 <Fact>
 Public Sub MoneyManagementSizesOrRefusesTheOrders()
  TestData.NewDatabase()
  TestData.AddStock(1, "AAA", #1/1/2024#, mCloses)
  AddComponent(10, 2, GetType(PercentOfEquityMM))
  For Each lcCase In {Tuple.Create(1, "2.4"), Tuple.Create(2, "0.01")}
   TestData.AddPortfolio(lcCase.Item1, {1}, 3)
   TestData.SetGroupSetting(lcCase.Item1, "MoneyManagementComponentID", "10")
   AddGroupComponentParameter(lcCase.Item1, 10, "Percent", lcCase.Item2)
  Next
  Dim lnSized As Integer = Run(1)
  Dim lnRefused As Integer = Run(2)
  Assert.Equal(2L, TestData.Stored(lnSized, "number_of_trades"))
  Assert.Equal(-100.0, CDbl(TestData.Stored(lnSized, "net_profit")), 6)
  Assert.Equal(0L, TestData.Stored(lnRefused, "number_of_trades"))
  Assert.Equal(0.0, CDbl(TestData.Stored(lnRefused, "net_profit")), 6)
 End Sub


 ' A long trade bought at 12 on 1/8 that the crossover sells at 9 on 1/10 (-300), then one bought at 12 on
 ' 1/18 and sold at 10.5 on 1/22 (-150).
 Private ReadOnly mFalling As Double() = {10, 10, 10, 10, 12, 11, 9, 8, 7, 6, 6, 6, 12, 13, 10.5, 8}

 ' A stop with a 99950 floor (component from this assembly) closes the first position at the open of 1/9
 ' (11: -100) and blocks the second entry.
 <Fact>
 Public Sub PortfolioStopClosesThePositionAndBlocksTrading()
  TestData.NewDatabase()
  TestData.AddStock(1, "AAA", #1/1/2024#, mFalling)
  AddComponent(11, 3, GetType(EquityFloorStop))
  TestData.AddPortfolio(1, {1}, 3)
  TestData.AddPortfolio(2, {1}, 3)
  Dim lnStop As Integer = dspDatabase.Insert("INSERT INTO portfolio_stops (portfolio_id, component_id) VALUES (2, 11)")
  dspDatabase.Execute("INSERT INTO portfolio_stop_parameters (stop_id, name, param_type, value) VALUES (@p0, 'Floor', 1, '99950')", lnStop)
  Dim lnFree As Integer = Run(1)
  Dim lnStopped As Integer = Run(2)
  Assert.Equal(2L, TestData.Stored(lnFree, "number_of_trades"))
  Assert.Equal(-450.0, CDbl(TestData.Stored(lnFree, "net_profit")), 6)
  Assert.Equal(1L, TestData.Stored(lnStopped, "number_of_trades"))
  Assert.Equal(-100.0, CDbl(TestData.Stored(lnStopped, "net_profit")), 6)
  ' At the end of 1/8, valued at the next open (11), the position leaves 99900: the stop closes it at that open
  ' and cancels the 1/17 entry.
  Dim lsLog As String = CStr(dspDatabase.Scalar("SELECT content FROM analysis_tables WHERE analysis_id = @p0 AND table_name = 'TraceLog_meLogPS'", lnStopped))
  Assert.Contains("Equity floor Triggered - equity 99900 on 2024-01-08", lsLog)
  Assert.Contains("AAA Entry Order Cancelled", lsLog)
 End Sub


 ' BBB closes at twice AAA's closes, so ranked by the last close it is first (percentile 100) and AAA
 ' second (50). Alone, AAA gives -50 and BBB -100.
 <Fact>
 Public Sub RankingLetsOnlyTheAllowedInstrumentsTrade()
  TestData.NewDatabase()
  TestData.AddStock(1, "AAA", #1/1/2024#, mCloses)
  TestData.AddStock(2, "BBB", #1/1/2024#, mCloses.Select(Function(c) c * 2).ToArray())
  AddComponent(12, 4, GetType(LastCloseRanking))
  ' Filter by position (method 0): the first only; by percentile (method 1): 50 and above.
  For Each lcCase In {Tuple.Create(1, "0", "1"), Tuple.Create(2, "1", "50"), Tuple.Create(3, "1", "60")}
   TestData.AddPortfolio(lcCase.Item1, {1, 2}, 3)
   For Each lcSetting In {Tuple.Create("RankingComponentID", "12"), Tuple.Create("RankingCompression", CInt(pmStruct.pmData.conBarUnit.Daily).ToString()),
                          Tuple.Create("RankingCalcCompression", CInt(pmStruct.pmData.enumCompression.EOD).ToString()), Tuple.Create("RankingBarsRequired", "1"),
                          Tuple.Create("RankingFilterMethod", lcCase.Item2), Tuple.Create("RankingFilterLimit", lcCase.Item3)}
    TestData.SetGroupSetting(lcCase.Item1, lcSetting.Item1, lcSetting.Item2)
   Next
  Next
  TestData.AddPortfolio(4, {1, 2}, 3)
  Dim lnFirst As Integer = Run(1)
  Dim lnHalf As Integer = Run(2)
  Dim lnTop As Integer = Run(3)
  Dim lnFree As Integer = Run(4)
  Assert.Equal(4L, TestData.Stored(lnFree, "number_of_trades"))
  Assert.Equal(-150.0, CDbl(TestData.Stored(lnFree, "net_profit")), 6)
  For Each lnOnlyBBB As Integer In {lnFirst, lnTop}
   Assert.Equal(2L, TestData.Stored(lnOnlyBBB, "number_of_trades"))
   Assert.Equal(-100.0, CDbl(TestData.Stored(lnOnlyBBB, "net_profit")), 6)
  Next
  Assert.Equal(4L, TestData.Stored(lnHalf, "number_of_trades"))
  Assert.Equal(-150.0, CDbl(TestData.Stored(lnHalf, "net_profit")), 6)
  ' The allowed symbols of each ranking, best first, are kept with the result.
  Dim lsRanked As Func(Of Integer, String) = Function(id) CStr(dspDatabase.Scalar("SELECT content FROM analysis_tables WHERE analysis_id = @p0 AND table_name = 'TraceLog_meLogRank'", id))
  Assert.Contains("<LogString>BBB</LogString>", lsRanked(lnFirst))
  Assert.DoesNotContain("AAA", lsRanked(lnFirst))
  Assert.Contains("<LogString>BBB,AAA</LogString>", lsRanked(lnHalf))
 End Sub


 ' A currency instrument with roll rates (price source 1), sessions ending at 17:00: each bar charges the
 ' days since the previous bar (a Monday the Friday to Sunday) at the long rate of 0.01 per unit. The first
 ' trade is held over 1/8-1/10 (3 days), the second over 1/18-1/21 (4 days): 7 x 0.01 x 100 = 7 off the -50.
 <Fact>
 Public Sub ForexPositionsPayTheStoredRollRates()
  TestData.NewDatabase()
  TestData.AddStock(1, "FXA", #1/1/2024#, mCloses)
  dspDatabase.Execute("UPDATE instruments SET category = @p0, asset_class = 3, price_source_id = @p1, session_start = 1700, session_end = 1700 WHERE instrument_id = 1",
                      CInt(pmStruct.pmData.enumInstrumentCategory.Currency), CInt(pmStruct.pmData.enumPriceSource.RollRate))
  For i As Integer = 0 To 37
   dspDatabase.Execute("INSERT INTO roll_rates (instrument_id, rate_date, long_rate, short_rate) VALUES (1, @p0, 0.01, 0.02)", #12/25/2023#.AddDays(i))
  Next
  TestData.AddPortfolio(1, {1}, 3)
  Dim lnResult As Integer = Run(1)
  Assert.Equal(2L, TestData.Stored(lnResult, "number_of_trades"))
  Assert.Equal(-57.0, CDbl(TestData.Stored(lnResult, "net_profit")), 6)
 End Sub

End Class
