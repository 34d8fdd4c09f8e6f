Imports pmDataSetProviders
Imports pmStruct.pmData

Public Class OptimizationTests

 ' Closes of one stock on 14 weekdays from 2024-01-01; each open is the previous close. Length is ranged 2 to 4
 ' step 2, so two parameter sets. With Length 2 the close crosses above its average on bar 5 (buy at bar 6's
 ' open, 12), below on bar 7 (sell at 13: +100), above on bar 8 (buy at 15) and below on bar 10 (sell at 13:
 ' -200): 2 trades, net -100. With Length 4 bar 7's dip stays above the average (12.25) and bar 8 is no new
 ' cross, so the one trade bought at 12 is sold after bar 10 (13 < 14.25) at 13: 1 trade, net +100.
 Private ReadOnly mCloses As Double() = {10, 10, 10, 10, 10, 12, 14, 13, 15, 16, 13, 11, 11, 11}

 Private Function RunOptimization(fullReports As Boolean) As pcBacktestEnv
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddPortfolio(1, {1}, 3, minLength:=2, maxLength:=4, stepLength:=2)
  Return TestData.RunBacktest(1, #1/1/2024#, #1/18/2024#, Sub(env)
                                                            env.AnalysisType = AnalysisType.Optimization
                                                            env.SaveFullReports = fullReports
                                                          End Sub)
 End Function

 Private Sub AssertResultPerLength(env As pcBacktestEnv)
  Assert.Equal(2, env.ResultIDs.Count)
  Assert.Equal(2L, TestData.Stored(env.ResultIDs(0), "number_of_trades"))
  Assert.Equal(1L, TestData.Stored(env.ResultIDs(0), "num_winning_trades"))
  Assert.Equal(-100.0, CDbl(TestData.Stored(env.ResultIDs(0), "net_profit")), 6)
  Assert.Equal(1L, TestData.Stored(env.ResultIDs(1), "number_of_trades"))
  Assert.Equal(100.0, CDbl(TestData.Stored(env.ResultIDs(1), "net_profit")), 6)
 End Sub

 Private Function TableCount(analysisId As Integer) As Long
  Return CLng(dspDatabase.Scalar("SELECT COUNT(*) FROM analysis_tables WHERE analysis_id = @p0", analysisId))
 End Function

 <Fact>
 Public Sub OptimizationStoresOneSummaryPerLength()
  Dim loEnv As pcBacktestEnv = RunOptimization(False)
  AssertResultPerLength(loEnv)
  ' Summary only: the analysis records with their values, no report tables.
  Assert.Equal(0L, TableCount(loEnv.ResultIDs(0)) + TableCount(loEnv.ResultIDs(1)))
  Assert.Equal("Length=2", CStr(dspDatabase.Scalar("SELECT value FROM analysis_info WHERE analysis_id = @p0 AND name = 'Parameters'", loEnv.ResultIDs(0))))
  Assert.Equal("Length=4", CStr(dspDatabase.Scalar("SELECT value FROM analysis_info WHERE analysis_id = @p0 AND name = 'Parameters'", loEnv.ResultIDs(1))))
 End Sub

 <Fact>
 Public Sub OptimizationWithFullReportsKeepsEveryAnalysis()
  Dim loEnv As pcBacktestEnv = RunOptimization(True)
  AssertResultPerLength(loEnv)
  Assert.True(TableCount(loEnv.ResultIDs(0)) > 0)
  Assert.True(TableCount(loEnv.ResultIDs(1)) > 0)
 End Sub

End Class
