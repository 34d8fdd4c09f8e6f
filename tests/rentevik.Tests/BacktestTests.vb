Imports pmDataSetProviders

Public Class BacktestTests

 ' Closes of one stock on 16 weekdays from 2024-01-01; each open is the previous close. With Length 3 the
 ' close crosses above its average on bar 4 (buy at bar 5's open, 12) and below on bar 7 (sell at bar 8's
 ' open, 13: +100 for 100 shares), above again on bar 12 (buy at 12) and below on bar 14 (sell at 10.5: -150).
 Private ReadOnly mCloses As Double() = {10, 10, 10, 10, 12, 13, 14, 13, 11, 9, 9, 9, 12, 13, 10.5, 8}

 <Fact>
 Public Sub PlainBacktestStoresTheTradesTheBarsGive()
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddPortfolio(1, {1}, 3)
  Dim loEnv As pcBacktestEnv = TestData.RunBacktest(1, #1/1/2024#, #1/22/2024#)

  Assert.True(loEnv.ExecutionID > 0)
  Dim lnResult As Integer = Assert.Single(loEnv.ResultIDs)
  Assert.Equal(2L, TestData.Stored(lnResult, "number_of_trades"))
  Assert.Equal(1L, TestData.Stored(lnResult, "num_winning_trades"))
  Assert.Equal(-50.0, CDbl(TestData.Stored(lnResult, "net_profit")), 6)
  Assert.Equal(1L, dspDatabase.Scalar("SELECT COUNT(*) FROM executions WHERE execution_id = @p0", loEnv.ExecutionID))
 End Sub

 <Fact>
 Public Sub GroupWithoutInstrumentsFailsWithTheSymbolsMissingError()
  TestData.NewDatabase()
  TestData.AddPortfolio(1, {}, 3)
  Dim loError As pcException = Assert.Throws(Of pcException)(Sub() TestData.RunBacktest(1, #1/1/2024#, #1/22/2024#))
  Assert.Equal("Strategy group Group has no symbols.", loError.Message)
 End Sub

 ' Price 1 is security 10001 and price 10001 security 100010001: the cached price file of the longer ID
 ' is not taken for the shorter one, whose equity, valued at its own closes, falls at most 250 as when it runs alone.
 <Fact>
 Public Sub CachedPricesOfAnotherSecurityAreNotReused()
  TestData.NewDatabase()
  TestData.AddStock(10001, "TWO", #1/1/2024#, mCloses.Select(Function(c) c * 2).ToArray())
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddPortfolio(2, {10001}, 3)
  TestData.AddPortfolio(1, {1}, 3)
  TestData.RunBacktest(2, #1/1/2024#, #1/22/2024#)
  Dim lnResult As Integer = Assert.Single(TestData.RunBacktest(1, #1/1/2024#, #1/22/2024#).ResultIDs)
  Assert.Equal(-250.0, CDbl(TestData.Stored(lnResult, "max_equity_drawdown")), 6)
 End Sub

 ' Flat closes give no trades and a flat equity curve, whose t-score cannot be computed: it is not significant.
 <Fact>
 Public Sub RunWithoutTradesIsNotSignificant()
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, Enumerable.Repeat(10.0, 16).ToArray())
  TestData.AddPortfolio(1, {1}, 3)
  Dim lnResult As Integer = Assert.Single(TestData.RunBacktest(1, #1/1/2024#, #1/22/2024#).ResultIDs)
  Dim lsTable As String = CStr(dspDatabase.Scalar("SELECT content FROM analysis_tables WHERE analysis_id = @p0 AND table_name = 'TradeResults'", lnResult))
  Assert.Contains("<Significance>false</Significance>", lsTable)
 End Sub

End Class
