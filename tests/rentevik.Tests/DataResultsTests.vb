Imports System.IO
Imports pmDataSetProviders
Imports pmStruct.pmData
Imports Xunit

Public Class DataResultsTests

 Public Sub New()
  ' Each test instance gets its own database file, because the tests expect counts and names that
  ' earlier tests must not have touched.
  dspDatabase.FilePath = Path.Combine(Path.GetTempPath(), "dsp-results-" & Guid.NewGuid().ToString("N") & ".db")
 End Sub

 <Fact>
 Public Sub PreAddedAnalysisDisappearsUnlessSaved()
  Dim loSaved As New dspAnalysis
  loSaved.AddNew(5, "Run.1", 100000, False, "USD", "$", "en-US", "", "")
  Dim loUnsaved As New dspAnalysis
  ' Both analyses belong to execution 5, but only the first one is saved with SaveDetails.
  loUnsaved.AddNew(5, "Run.2", 100000, False, "USD", "$", "en-US", "", "")
  Assert.True(loSaved.SaveDetails())

  Dim loCleaner As New dspAnalysis
  ' A fresh object clears execution 5. It is expected to delete the added but unsaved analysis and
  ' keep the saved one.
  loCleaner.ClearPreAddedAnalyses(5)

  Assert.Equal(1L, dspDatabase.Scalar("SELECT COUNT(*) FROM analyses WHERE execution_id = 5"))
  ' Assert.Equal compares boxed values here, so DetailId is widened to Long to match the 64-bit
  ' value that Scalar is expected to return.
  Assert.Equal(CLng(loSaved.DetailId), dspDatabase.Scalar("SELECT analysis_id FROM analyses WHERE execution_id = 5"))
 End Sub

 <Fact>
 Public Sub DuplicateExecutionNameIsRefused()
  Dim loFirst As New dspExecution
  loFirst.DetailName = "Portfolio - 1"
  loFirst.Description = "Alpha"
  loFirst.SaveDetails(False, False)

  Dim loSecond As New dspExecution
  ' The duplicate check is against the saved Description "Alpha", not the DetailName: "Alpha"
  ' throws ArgumentException and "Beta" passes.
  Assert.Throws(Of ArgumentException)(Sub() loSecond.CheckNameForDupe("Alpha"))
  loSecond.CheckNameForDupe("Beta")
 End Sub

 <Fact>
 Public Sub ParameterIterationsMultiply()
  ' Group 10 holds strategy 20, whose Length ranges from 1 to 5 in steps of 1 (five values) and
  ' whose Stop is fixed at 100 in the database.
  dspDatabase.RunScript("INSERT INTO portfolios (portfolio_id, name, currency) VALUES (1, 'P', 'USD');" &
                        "INSERT INTO strategy_groups (group_id, portfolio_id, name, compression, compression_id) VALUES (10, 1, 'G', 'Daily', 4);" &
                        "INSERT INTO strategies (strategy_id, group_id, name, strategy_type) VALUES (20, 10, 'S', 'EasyLanguage');" &
                        "INSERT INTO strategy_parameters (strategy_id, name, param_type, value, ranged, min_value, max_value, step) VALUES (20, 'Length', 1, '10', 1, 1, 5, 1);" &
                        "INSERT INTO strategy_parameters (strategy_id, name, param_type, value) VALUES (20, 'Stop', 1, '100');")
  Dim loPortfolio As New dspPortfolio
  loPortfolio.LoadDetails(1)
  Dim loExecution As New dspExecution(loPortfolio)
  loExecution.DetailName = "P - run"
  loExecution.SaveDetails(False, False)
  ' The caller ranges Stop over 10, 20, 30: 5 x 3 parameter sets.
  Dim lcStop As New PortfolioParameterRecord
  lcStop.SystemGroupId = 10
  lcStop.StrategyInstanceId = 20
  lcStop.Parm.Name = "Stop"
  lcStop.Parm.Value = 10
  lcStop.Parm.Ranged = True
  lcStop.Parm.Min = 10
  lcStop.Parm.Max = 30
  lcStop.Parm.ParmStep = 10

  ' The override record reaches the stored Stop through group ID 10 and strategy ID 20, which must
  ' match the rows inserted above.
  loExecution.PrepareExecution({lcStop}, Nothing, Nothing, Nothing, New dspPortfolio.PortfolioInstrumentCollection, Nothing, Nothing)

  Assert.Equal(15, loExecution.GetPortfolioExecutionRecord().ParameterIterations)
 End Sub

 <Fact>
 Public Sub TradeStreamsReadBackInOrder()
  Dim loAnalysis As New dspAnalysis
  ' A random execution ID keeps this test's trade files, stored under a folder derived from that
  ' ID, apart from other runs. The folder is deleted at the end.
  loAnalysis.ExecutionId = New Random().Next(100000, 999999)
  loAnalysis.DetailId = 1
  For Each laBatch As Integer() In {New Integer() {1, 2}, New Integer() {3}}
   ' Each batch opens its own writer. The reads below see trades 1 to 3, so the second writer
   ' keeps the first batch.
   Using loWriter As dspTradesWriter = loAnalysis.CreateTradesWriter(False)
    For Each lnNumber As Integer In laBatch
     Dim lcTrade As New TradeRecord
     lcTrade.TradeNumber = lnNumber
     lcTrade.Symbol = "S" & lnNumber
     lcTrade.TradeDate = New Date(2024, 1, lnNumber)
     loWriter.SaveTrade(lcTrade, True)
    Next
   End Using
  Next

  Using loReader As dspTradesReader = loAnalysis.CreateTradesReader()
   Assert.Equal(1, loReader.LoadTrade().TradeNumber)
   ' After trade 1, the argument -1 is expected to give the next trade, as a call with no argument
   ' does.
   Assert.Equal("S2", loReader.LoadTrade(-1).Symbol)
   Assert.Equal(New Date(2024, 1, 3), loReader.LoadTrade().TradeDate)
   Assert.Throws(Of EndOfStreamException)(Function() loReader.LoadTrade())
   ' After the end, argument 1 jumps back to the second trade (number 2), so the argument counts
   ' from zero.
   Assert.Equal(2, loReader.LoadTrade(1).TradeNumber)
  End Using
  Directory.Delete(dspBase.ResultsExternalFilesPath(loAnalysis.ExecutionId), True)
 End Sub

End Class
