Imports System.IO
Imports System.Threading.Tasks
Imports pmDataSetProviders
Imports pmStruct.pmData
Imports rentevik.DataStructures
Imports rentevik.Interfaces

''' <summary>What a host asks of pcBacktestEnv besides the run: Cancel, the final position list,
''' automated-test results, charting files and a history range by count.</summary>
Public Class HostOptionsTests

 ' The closes of BacktestTests: two trades on TST (+100, -150), flat at the end.
 Private ReadOnly mCloses As Double() = {10, 10, 10, 10, 12, 13, 14, 13, 11, 9, 9, 9, 12, 13, 10.5, 8}
 ' Falls, then rises to the end: with Length 3 one buy, still open on the last bar.
 Private ReadOnly mRising As Double() = {10, 10, 10, 10, 9, 8, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16}

 ''' <summary>Reports progress and, once the engine has reported cancelAtBar bars, cancels from another thread.</summary>
 Private Class CancellingReporter
  Implements IProgressReporter
  ''' <summary>
  ''' The environment to cancel. It may stay Nothing when CancelAtBar is negative, since Cancel is
  ''' then never reached.
  ''' </summary>
  Public Env As pcBacktestEnv
  ''' <summary>
  ''' 0 cancels in StartReporting, before any bar. A negative value never cancels, because Bars
  ''' counts up from 0.
  ''' </summary>
  Public CancelAtBar As Integer
  ''' <summary>
  ''' The count of bar updates: those with a Nothing operation after the executing status has been
  ''' seen.
  ''' </summary>
  Public Bars As Integer
  ''' <summary>
  ''' Bars reported after the cancel. It should stay 0 if the engine stops before the next bar.
  ''' </summary>
  Public BarsAfterCancel As Integer
  ''' <summary>
  ''' Set by the executing status, so earlier progress updates are not counted as bars.
  ''' </summary>
  Private mRunning As Boolean
  Private mCancelled As Boolean
  Public Sub StartReporting() Implements IProgressReporter.StartReporting
   If CancelAtBar = 0 Then Cancel()
  End Sub
  Public Sub EndReporting() Implements IProgressReporter.EndReporting
  End Sub
  Public Sub Update(thePercentage As Integer, theOperation As String) Implements IProgressReporter.Update
   ' In a single-line If the colon keeps Return inside the Then, so the status update itself is
   ' not counted.
   If theOperation = pmResources.Properties.Resources.PORTFOLIO_BT_STATUS_EXECUTING_1 Then mRunning = True : Return
   ' Updates that carry an operation text are status messages, not bars.
   If Not mRunning OrElse theOperation IsNot Nothing Then Return
   If mCancelled Then BarsAfterCancel += 1
   Bars += 1
   ' The cancel is made from inside the engine's own progress call, at the exact bar count.
   If Bars = CancelAtBar Then Cancel()
  End Sub
  Private Sub Cancel()
   mCancelled = True
   ' Env.Cancel runs on a thread-pool thread while the engine's thread waits here, so the cancel
   ' arrives from another thread but is finished before the engine goes on.
   Task.Run(Sub() Env.Cancel()).Wait()
  End Sub
 End Class

 Private Shared Function ExecutionCount() As Long
  ' The number of rows in executions, used to check that a cancelled run leaves none behind.
  Return CLng(dspDatabase.Scalar("SELECT COUNT(*) FROM executions"))
 End Function

 <Fact>
 Public Sub CancelDuringTheRunStopsAtTheNextBarAndDeletesTheExecution()
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddPortfolio(1, {1}, 3)
  Dim loEnv As pcBacktestEnv = TestData.NewEnv(1, #1/1/2024#, #1/22/2024#)
  Dim loReporter As New CancellingReporter With {.Env = loEnv, .CancelAtBar = 5}

  ' A cancelled run ends in OperationCanceledException rather than returning.
  Assert.Throws(Of OperationCanceledException)(Sub() loEnv.Run(loReporter, Nothing, Nothing))
  Assert.Equal(5, loReporter.Bars)
  ' No bar is reported after the cancel.
  Assert.Equal(0, loReporter.BarsAfterCancel)
  ' The cancelled run's execution row is deleted, and no analysis is kept either.
  Assert.Equal(0L, ExecutionCount())
  Assert.Equal(0L, dspDatabase.Scalar("SELECT COUNT(*) FROM analyses"))
  ' The cancel was for that run: the next one on the same environment runs through.
  loEnv.Run(Nothing, Nothing, Nothing)
  ' The later run on the same environment stores its one execution.
  Assert.Equal(1L, ExecutionCount())
 End Sub

 <Fact>
 Public Sub CancelBeforeTheEngineRunsDeletesTheExecution()
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddPortfolio(1, {1}, 3)
  Dim loEnv As pcBacktestEnv = TestData.NewEnv(1, #1/1/2024#, #1/22/2024#)
  Dim loReporter As New CancellingReporter With {.Env = loEnv, .CancelAtBar = 0}

  Assert.Throws(Of OperationCanceledException)(Sub() loEnv.Run(loReporter, Nothing, Nothing))
  ' The cancel from StartReporting comes before any bar.
  Assert.Equal(0, loReporter.Bars)
  Assert.Equal(0L, ExecutionCount())
  loEnv.Run(Nothing, Nothing, Nothing)
  Assert.Equal(1L, ExecutionCount())
 End Sub

 <Fact>
 Public Sub CancelWhileThePortfolioIsPreparedStopsAtTheFirstBar()
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddPortfolio(1, {1}, 3)
  Dim loEnv As pcBacktestEnv = TestData.NewEnv(1, #1/1/2024#, #1/22/2024#)
  ' The main reporter never cancels and only counts bars, so it needs no Env.
  Dim loMain As New CancellingReporter With {.CancelAtBar = -1}
  ' The secondary reporter is started after the portfolio is built, just before the backtest.
  Dim loSecondary As New CancellingReporter With {.Env = loEnv, .CancelAtBar = 0}

  ' The secondary reporter cancels from its StartReporting.
  Assert.Throws(Of OperationCanceledException)(Sub() loEnv.Run(loMain, loSecondary, Nothing))
  ' The run stops before the main reporter sees any bar.
  Assert.Equal(0, loMain.Bars)
  Assert.Equal(0L, ExecutionCount())
 End Sub

 ' One business day back from Monday 2024-06-03 is Friday 5/31.
 <Fact>
 Public Sub HistoryRangeByDaysCountsBusinessDaysBack()
  TestData.NewDatabase()
  ' A portfolio with no instruments, since only the date range is checked.
  TestData.AddPortfolio(1, {}, 3)
  Dim loEnv As pcBacktestEnv = TestData.NewEnv(1, #1/1/2024#, #1/22/2024#)
  loEnv.SetupHistoryRange(#6/3/2024#, 0, 1)
  Assert.Equal(#5/31/2024#, loEnv.BacktestingRange.StartDate)
 End Sub

 <Fact>
 Public Sub FinalPositionListHoldsEveryTradingSymbol()
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddStock(2, "UPP", #1/1/2024#, mRising)
  TestData.AddPortfolio(1, {1, 2}, 3)
  ' SaveFinalPositionList is set on the environment before the run.
  TestData.RunBacktest(1, #1/1/2024#, #1/22/2024#, Sub(e) e.SaveFinalPositionList = True)

  Dim lsFile As String = Path.Combine(dspDirectoryMapper.Instance().TSWarehouseDataDir, "pmRebalance.txt")
  ' The lines are sorted because their order is not fixed. Each line is "symbol,quantity": TST
  ' ends flat, and UPP still holds its open 100.
  Assert.Equal({"TST,0", "UPP,100"}, File.ReadAllLines(lsFile).OrderBy(Function(s) s).ToArray())
 End Sub

 <Fact>
 Public Sub AutoTestWritesABaselineUnderTheExecutionID()
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddPortfolio(1, {1}, 3)
  Dim loEnv As pcBacktestEnv = TestData.RunBacktest(1, #1/1/2024#, #1/22/2024#, Sub(e) e.SaveAutoTest = True)

  Dim lnID As Integer = loEnv.ExecutionID
  ' The automated test sets the execution description to "pmAuto" followed by the ID.
  Assert.Equal("pmAuto" & lnID, CStr(dspDatabase.Scalar("SELECT description FROM executions WHERE execution_id = @p0", lnID)))
  Dim lsDir As String = Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "AutoTest")
  Dim loDoc As XDocument = XDocument.Load(Path.Combine(lsDir, "Automation_" & lnID & "_Baseline.xml"))
  Assert.Equal("true", loDoc.Root.@Baseline)
  Dim loPortfolio As XElement = loDoc.Root.<TradeResults>.<TradeResult>.First(Function(x) x.@Symbol = "Portfolio")
  ' Two trades, +100 and -150, give the -50 checked next.
  Assert.Equal("2", loPortfolio.@NumTrades)
  ' The attribute is parsed with the invariant culture and compared to 6 decimal places.
  Assert.Equal(-50.0, Double.Parse(loPortfolio.@NetProfit, Globalization.CultureInfo.InvariantCulture), 6)
  ' A baseline run writes only the _Baseline file.
  Assert.False(File.Exists(Path.Combine(lsDir, "Automation_" & lnID & ".xml")))
 End Sub

 <Fact>
 Public Sub KeepAutoTestResultsWritesANonBaselineSet()
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddPortfolio(1, {1}, 3)
  Dim loEnv As pcBacktestEnv = TestData.RunBacktest(1, #1/1/2024#, #1/22/2024#, Sub(e) e.KeepAutoTestResults = True)

  Dim lnID As Integer = loEnv.ExecutionID
  Dim lsDir As String = Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "AutoTest")
  Dim loDoc As XDocument = XDocument.Load(Path.Combine(lsDir, "Automation_" & lnID & ".xml"))
  ' Kept results are marked as not a baseline.
  Assert.Equal("false", loDoc.Root.@Baseline)
  Assert.Equal("2", loDoc.Root.<TradeResults>.<TradeResult>.First(Function(x) x.@Symbol = "Portfolio").@NumTrades)
  Assert.False(File.Exists(Path.Combine(lsDir, "Automation_" & lnID & "_Baseline.xml")))
  ' Unlike SaveAutoTest, KeepAutoTestResults leaves the execution description empty.
  Assert.Equal(String.Empty, CStr(dspDatabase.Scalar("SELECT description FROM executions WHERE execution_id = @p0", lnID)))
 End Sub

 <Fact>
 Public Sub ChartingWritesTheChartFilesOfTheChosenInstruments()
  TestData.NewDatabase()
  TestData.AddStock(1, "TST", #1/1/2024#, mCloses)
  TestData.AddStock(2, "UPP", #1/1/2024#, mRising)
  TestData.AddPortfolio(1, {1, 2}, 3)
  ' Only instrument 1 (TST) is charted.
  Dim loEnv As pcBacktestEnv = TestData.RunBacktest(1, #1/1/2024#, #1/22/2024#, Sub(e) e.ChartingInstrList = New List(Of Integer) From {1})

  Dim lnExec As Integer = loEnv.ExecutionID
  Dim lnAnalysis As Integer = Assert.Single(loEnv.ResultIDs)
  ' Chart files go under Charts\Exec_<execution>\Analysis_<analysis> in the results directory.
  Dim lsExecDir As String = Path.Combine(dspDirectoryMapper.Instance().DatabaseResultsPDataDir, "Charts", "Exec_" & lnExec)
  Dim lsDir As String = Path.Combine(lsExecDir, "Analysis_" & lnAnalysis)

  Dim loExec As XDocument = XDocument.Load(Path.Combine(lsExecDir, "execution.xml"))
  Assert.Equal(lnExec.ToString(), loExec.Root.<PortfolioExecution>.<ExecutionID>.Value)
  Assert.Equal(lnAnalysis.ToString(), loExec.Root.<PortfolioAnalysis>.<AnalysisID>.Value)

  ' The file name begins "analys_", spelled as the test has it.
  Dim loCharts As XDocument = XDocument.Load(Path.Combine(lsDir, "analys_" & lnAnalysis & ".xml"))
  Dim loChart As XElement = Assert.Single(loCharts.Root.<PortfolioExecutionCharts>)
  Assert.Equal("TST", loChart.<Symbol>.Value)
  Dim loPrice As XElement = Assert.Single(loCharts.Root.<ChartPriceFiles>)
  ' The price file and the chart are linked by the same ChartID.
  Assert.Equal(loChart.<ChartID>.Value, loPrice.<ChartID>.Value)

  ' The trade file of instrument 1 is written and is not empty; instrument 2 gets none.
  Assert.True(New FileInfo(Path.Combine(lsDir, "_T_1_1.tlf")).Length > 0)
  Assert.False(File.Exists(Path.Combine(lsDir, "_T_2_1.tlf")))
  ' PriceFileName is relative to the Charts folder, one level above the execution's folder.
  Assert.True(File.Exists(Path.Combine(lsExecDir, "..", loPrice.<PriceFileName>.Value)))
 End Sub

End Class
