Imports pmDataSetProviders
Imports pmStruct.pmData
Imports rentevik.DataStructures

Public Class WalkForwardTests

 ' Closes of one stock on 30 weekdays from Mon 2024-01-01 (each open is the previous close); Length ranges 1..3 step 2,
 ' backtest and trade periods 14 days, objective NetProfit. Length 1 never crosses (0).
 ' Bars 0-9 block signals; the first trade period starts on bar 10 (01-15). Its backtest (bars 0-9) with Length 3 buys at
 ' bar 5's open (12) and sells at bar 6's open (9): -300, so Length 1 is chosen. The second trade period starts on bar 20
 ' (01-29); its backtest (bars 10-19) with Length 3 buys at bar 14's open (10) and holds to 16: +600, so Length 3.
 ' The run trades Length 1 on bars 10-19 (no trade; Length 3 would buy at 10 there) and Length 3 on bars 20-29: buy at
 ' bar 25's open (14), sell at bar 28's open (15): one trade, +100.
 Private ReadOnly mCloses As Double() = {10, 10, 10, 10, 12, 9, 8, 8, 8, 8,
                                        8, 8, 8, 10, 11, 12, 13, 14, 15, 16,
                                        15, 13, 12, 12, 14, 16, 17, 15, 13, 13}

 <Fact>
 Public Sub WalkForwardStoresThePeriodsAndTradesTheChosenValues()
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddPortfolio(1, {1}, 1, minLength:=1, maxLength:=3, stepLength:=2)
  Dim loEnv As pcBacktestEnv = TestData.RunBacktest(1, #1/1/2024#, #2/9/2024#,
   Sub(env)
    env.AnalysisType = AnalysisType.WalkForward
    env.WalkForwardParams = New pcWalkForwardParams With {.BacktestPeriod = 14, .TradePeriod = 14, .Objective = "NetProfit"}
   End Sub)

  Dim loPeriods As System.Data.DataTable = dspDatabase.Query("SELECT period, start_date, end_date, parameters FROM execution_wf_periods WHERE execution_id = @p0 ORDER BY period", loEnv.ExecutionID)
  Assert.Equal(2, loPeriods.Rows.Count)
  Assert.Equal({1L, #1/15/2024#, #1/28/2024#, "Group(Length=1) "}, {loPeriods.Rows(0)(0), dspDatabase.ToDate(loPeriods.Rows(0)(1)), dspDatabase.ToDate(loPeriods.Rows(0)(2)), loPeriods.Rows(0)(3)})
  Assert.Equal({2L, #1/29/2024#, #2/11/2024#, "Group(Length=3) "}, {loPeriods.Rows(1)(0), dspDatabase.ToDate(loPeriods.Rows(1)(1)), dspDatabase.ToDate(loPeriods.Rows(1)(2)), loPeriods.Rows(1)(3)})

  Dim lnResult As Integer = Assert.Single(loEnv.ResultIDs)
  Assert.Equal(1L, TestData.Stored(lnResult, "number_of_trades"))
  Assert.Equal(100.0, CDbl(TestData.Stored(lnResult, "net_profit")), 6)
 End Sub

End Class
