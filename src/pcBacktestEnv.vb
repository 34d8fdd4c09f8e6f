' Drives one backtest, optimization or walk-forward run from a saved portfolio definition. The
' caller fills the properties and history range, then calls Run. Run first registers every price
' variable, exchange-rate record and roll-rate request the portfolio's instruments need, then
' writes an execution record. It builds a pcPortfolio from that stored record, loading
' constraints, stops, instruments, strategy groups, exchange rates and roll rates in that order,
' and runs it. Cancel can act between these stages through a shared pending flag. On failure or
' cancellation the execution record is deleted; in every case the portfolio is cleaned up and
' released when Run ends.
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports rentevik.Interfaces
Imports rentevik.DataStructures
Imports pmDataSetProviders
Imports pmDataSetProviders.dspExceptions
Imports pmStruct.pmData

''' <summary>
''' This class encapsulates all the components needed to execute an instance of backtesting.
''' The adapter pattern is used to ensure that the UI will only need to manage a backtestenv.
''' object for the purposes of performing Backtest(s).
''' An adapter, a bridge class to perform the backtest using the underlying pcPortfolio object 
''' </summary>
Public Class pcBacktestEnv
 Implements IDisposable

#Region "Variable Declarations"

 Private mStatus As String
 ''' <summary>
 ''' Stored as Integer even though the InitialCapital property is Double, so fractional capital is
 ''' rounded on assignment.
 ''' </summary>
 Private mInitialCapital As Integer = 100000
 Private mDescription As String = String.Empty
 ''' <summary>
 ''' Filled by GetPricesRequiredForExecution with one record per distinct currency pair and bar
 ''' type, then passed to PrepareExecution.
 ''' </summary>
 Private mExchangeRates As List(Of CurrencyExchangeRecord)
 ''' <summary>
 ''' Roll-rate requests for currency instruments priced from the roll-rate source; rebuilt on each
 ''' Run and passed to PrepareExecution.
 ''' </summary>
 Private mRollRates As List(Of RollRateRequest)
 ''' <summary>
 ''' Owned by this object and created in the constructor; it is the only member released by Dispose.
 ''' </summary>
 Private mExecutionDSP As dspExecution
 Private mPortfolioDSP As dspPortfolio
 Private WithEvents mPortfolioExec As pcPortfolio = Nothing
 Private mChartingInstruments As IEnumerable(Of Integer)
 Private mAnalysisType As AnalysisType
 Private mGeneticAlgParams As pcGeneticOptParams
 Private mWalkForwardParams As pcWalkForwardParams
 Private mEnablePStopTrace As Boolean
 Private mSaveFinalPositionList As Boolean
 Private mSaveFullReports As Boolean
 Private mSaveAutoTest As Boolean
 Private mKeepAutoTestResults As Boolean 'Used for testing, this means that no results from the backtest will be saved other than the raw results
 Private mAutomationID As Integer
 Private mExcludedInstrumentDescriptions As String = String.Empty
 Private mExcludedInstrumentList As List(Of SystemGroupPriceRequest)
 Private mStrategyParameters As PortfolioParameterRecord()
 Private mMMParameters As PortfolioParameterRecord()
 Private mRankingParameters As PortfolioParameterRecord()
 Private mPortfolioParameters As PortfolioParameterRecord()
 Private mSymbols As List(Of SymbolInfoRec)
 ''' <summary>
 ''' Replaced on each Run by GetPricesRequiredForExecution, which lists each (group, instrument)
 ''' pair once; PrepareExecution reads it, so the price setup must run first.
 ''' </summary>
 Private mPortfolioInstruments As dspPortfolio.PortfolioInstrumentCollection = New dspPortfolio.PortfolioInstrumentCollection
 Private mChartingInstrList As List(Of Integer)  'Holds ID's for instruments that will be charted
 Private mBacktestingRange As pcBacktestHistoryRange
 ''' <summary>
 ''' Empty until Run completes PerformBacktest, which replaces the list with the IDs it returns.
 ''' </summary>
 Private mResultIdColl As List(Of Integer) = New List(Of Integer)
 ''' <summary>
 ''' Set by Cancel and checked twice by Run before execution starts; Run resets it on both cancel
 ''' checks and in its Finally.
 ''' </summary>
 Private mCancelPending As Boolean = False
 ''' <summary>
 ''' Stays Nothing until SaveAutomatedResults passes it to the portfolio to retrieve
 ''' automated-testing trade results.
 ''' </summary>
 Private mAutoTradeResults As List(Of TradeResultRecord) = Nothing
 Private mAutoPeriodResult As New PeriodResult

#Region "IDisposable Support"
 Private disposedValue As Boolean ' To detect redundant calls

 ' IDisposable
 Protected Overridable Sub Dispose(disposing As Boolean)
  If Not Me.disposedValue Then
   If disposing Then
    Me.mExecutionDSP.Dispose()
   End If
  End If
  Me.disposedValue = True
 End Sub

 ' This code added by Visual Basic to correctly implement the disposable pattern.
 Public Sub Dispose() Implements IDisposable.Dispose
  ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
  Dispose(True)
  ' Tells the runtime that no finalization is still needed for this object once it has been
  ' disposed explicitly.
  GC.SuppressFinalize(Me)
 End Sub
#End Region

#End Region

#Region "Properties"

 ReadOnly Property Status() As String
  Get
   Return mStatus
  End Get
 End Property

 ''' <summary>
 ''' The ID's of the instruments that will have reports generated
 ''' </summary>
 ''' <remarks></remarks>
 Public Property ChartingInstrList() As List(Of Integer)
  Get
   Return Me.mChartingInstrList
  End Get
  Set(ByVal value As List(Of Integer))
   mChartingInstrList = value
  End Set
 End Property

 Public Property BacktestingRange() As pcBacktestHistoryRange
  Get
   Return mBacktestingRange
  End Get
  Set(value As pcBacktestHistoryRange)
   mBacktestingRange = value
  End Set
 End Property

 Public Property SaveFinalPositionList() As Boolean
  Get
   Return mSaveFinalPositionList
  End Get
  Set(ByVal value As Boolean)
   mSaveFinalPositionList = value
  End Set
 End Property

 Public Property SaveFullReports() As Boolean
  Get
   Return mSaveFullReports
  End Get
  Set(value As Boolean)
   mSaveFullReports = value
  End Set
 End Property

#Region "Analysis Properties"
 ReadOnly Property PortfolioExec() As pcPortfolio
  Get
   Return mPortfolioExec
  End Get
 End Property

 Property SaveAutoTest() As Boolean
  Get
   Return mSaveAutoTest
  End Get
  Set(ByVal value As Boolean)
   mSaveAutoTest = value
  End Set
 End Property

 Property KeepAutoTestResults() As Boolean
  Get
   Return mKeepAutoTestResults
  End Get
  Set(ByVal value As Boolean)
   mKeepAutoTestResults = value
  End Set
 End Property

 ''' <summary>
 ''' In case we want to keep saved Automated testing results, this is the ID usef for grouping them
 ''' </summary>
 ''' <value></value>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Property AutomationID() As Integer
  Get
   Return mAutomationID
  End Get
  Set(ByVal value As Integer)
   mAutomationID = value
  End Set
 End Property

#End Region

#Region "Portfolio Level Properties"

 Property Description() As String
  Get
   Return mDescription
  End Get
  Set(ByVal value As String)
   ' The duplicate check runs before the assignment, so if it raises, mDescription keeps its
   ' previous value.
   mExecutionDSP.CheckNameForDupe(value)
   mDescription = value
  End Set
 End Property

 Property InitialCapital() As Double
  Get
   Return mInitialCapital
  End Get
  Set(ByVal value As Double)
   ' CInt rounds to the nearest integer, taking the even one on a tie: 1000.5 becomes 1000 and
   ' 1001.5 becomes 1002.
   mInitialCapital = CInt(value)
  End Set
 End Property

 Property AnalysisType() As AnalysisType
  Get
   Return mAnalysisType
  End Get
  Set(ByVal value As AnalysisType)
   mAnalysisType = value
  End Set
 End Property

 Public Property GeneticAlgParams() As pcGeneticOptParams
  Get
   Return mGeneticAlgParams
  End Get
  Set(ByVal value As pcGeneticOptParams)
   mGeneticAlgParams = value
  End Set
 End Property

 Public Property WalkForwardParams() As pcWalkForwardParams
  Get
   Return mWalkForwardParams
  End Get
  Set(ByVal value As pcWalkForwardParams)
   mWalkForwardParams = value
  End Set
 End Property

 Public Property BacktestSymbols() As List(Of SymbolInfoRec)
  Get
   Return mSymbols
  End Get
  Set(ByVal value As List(Of SymbolInfoRec))
   mSymbols = value
  End Set
 End Property

 ''' <summary>
 ''' Instruments (separated by commas) to be excluded from backtest
 ''' </summary>
 ''' <value></value>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Property ExcludedInstrumentDescriptions() As String
  Get
   Return mExcludedInstrumentDescriptions
  End Get
  Set(ByVal value As String)
   mExcludedInstrumentDescriptions = value
  End Set
 End Property

 ''' <summary>
 ''' A list of instruments that will be excluded from Backtest
 ''' </summary>
 ''' <value></value>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Property ExcludedInstrumentList() As List(Of SystemGroupPriceRequest)
  Get
   Return mExcludedInstrumentList
  End Get
  Set(ByVal value As List(Of SystemGroupPriceRequest))
   mExcludedInstrumentList = value
  End Set
 End Property

 ''' <summary>
 ''' Strategy Parameters for easy optimization setup
 ''' </summary>
 ''' <value></value>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Property StrategyParameters() As PortfolioParameterRecord()
  Get
   Return mStrategyParameters
  End Get
  Set(ByVal value As PortfolioParameterRecord())
   mStrategyParameters = value
  End Set
 End Property

 ''' <summary>
 ''' MM Parameters for easy optimization setup
 ''' </summary>
 ''' <value></value>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Property MMParameters() As PortfolioParameterRecord()
  Get
   Return mMMParameters
  End Get
  Set(ByVal value As PortfolioParameterRecord())
   mMMParameters = value
  End Set
 End Property

 ''' <summary>
 ''' Ranking Parameters for easy optimization setup
 ''' </summary>
 ''' <value></value>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Property RankingParameters() As PortfolioParameterRecord()
  Get
   Return mRankingParameters
  End Get
  Set(ByVal value As PortfolioParameterRecord())
   mRankingParameters = value
  End Set
 End Property

 ''' <summary>
 ''' Portfolio Level Parameters for easy optimization setup
 ''' </summary>
 ''' <value></value>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Property PortfolioParameters() As PortfolioParameterRecord()
  Get
   Return mPortfolioParameters
  End Get
  Set(ByVal value As PortfolioParameterRecord())
   mPortfolioParameters = value
  End Set
 End Property

 ReadOnly Property ResultIDs() As List(Of Integer)
  Get
   Return mResultIdColl
  End Get
 End Property

 ReadOnly Property ExecutionID() As Integer
  Get
   ' Returns -1 when there is no execution provider. Otherwise it returns the provider's current
   ' detail ID, which Run sets by saving the execution record.
   If IsNothing(mExecutionDSP) = True Then
    Return -1
   Else
    Return mExecutionDSP.DetailId
   End If
  End Get
 End Property

#End Region

#Region "Backtest Automation Property Definitions"

 Public ReadOnly Property AutoTradeResults() As List(Of TradeResultRecord)
  Get
   Return mAutoTradeResults
  End Get
 End Property

 Public ReadOnly Property AutoPeriodResults() As PeriodResult
  Get
   Return mAutoPeriodResult
  End Get
 End Property

#End Region

#End Region

#Region "PublicMethods"

 ''' <summary>
 ''' The execution provider is bound to the given portfolio provider at construction, and plain
 ''' Normal analysis is the default until AnalysisType is set.
 ''' </summary>
 Public Sub New(ByVal thePorfolio As dspPortfolio)
  mPortfolioDSP = thePorfolio
  mExecutionDSP = New dspExecution(mPortfolioDSP)
  mAnalysisType = AnalysisType.Normal
 End Sub

 ''' <summary>
 ''' Cancel Backtest. Unfortunately, we can cancel only during late loading pricevars stage.
 ''' </summary>
 ''' <remarks></remarks>
 Public Sub Cancel()
  ' The flag alone stops Run at its two pre-execution checkpoints. Once a pcPortfolio exists, the
  ' running portfolio is also told to cancel.
  mCancelPending = True
  If Not IsNothing(mPortfolioExec) Then
   mPortfolioExec.UserCancelled = True
   mPortfolioExec.CancelExecution()
  End If
 End Sub

 ''' <summary>
 ''' Prepares the execution record and runs the backtest, optimization or walk forward analysis.
 ''' </summary>
 Public Sub Run(ByVal theProgressReporter As IProgressReporter, ByVal theProgressReporterSecondary As IProgressReporter, ByVal theProgressReporterWalkForward As IProgressReporter)
  pmError.PexErrorLog.Write(" ***** BACKTEST START *****")
  Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo(tsiCustomization.Instance().UILocaleID)
  Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo(tsiCustomization.Instance().UILocaleID)

  If Not IsNothing(theProgressReporter) Then
   theProgressReporter.StartReporting()
  End If

  ' Must come before PrepareExecution, because it rebuilds mPortfolioInstruments, mExchangeRates
  ' and mRollRates, which PrepareExecution consumes.
  GetPricesRequiredForExecution()

  mExecutionDSP.InitializeCurrentRecord()
  ' The execution name is the portfolio name, a dash and the current date-time in general format,
  ' for example "Growth - " followed by the date and time.
  Dim lsExecName As String = mPortfolioDSP.DetailName & " - " & Now.ToString("G")
  mExecutionDSP.Portfolio = mPortfolioDSP.DetailId
  mExecutionDSP.DetailName = lsExecName
  mExecutionDSP.Description = mDescription
  mExecutionDSP.ExecutionType = mAnalysisType.ToString()

  Dim loConfig As dspConfig = New dspConfig
  ' The configuration value is stored as text and parsed with the culture set at the start of Run,
  ' so the stored decimal separator must match that culture.
  mExecutionDSP.RiskFreeRate = Convert.ToDouble(loConfig.GetInfoValue("SharpeRiskFreeInterest"))
  mExecutionDSP.InitialCapital = mInitialCapital
  pmError.PexErrorLog.WriteBTLog("Using Risk-Free interest rate " & Convert.ToString(mExecutionDSP.RiskFreeRate), Nothing)
  loConfig = Nothing

  mExecutionDSP.CommissionDesc = "No Commissions"
  mExecutionDSP.SlippageDesc = "No Slippage"
  mExecutionDSP.ExcludedInstrumentsDesc = mExcludedInstrumentDescriptions
  mExecutionDSP.StartDate = mBacktestingRange.StartDate
  mExecutionDSP.EndDate = mBacktestingRange.EndDate
  mExecutionDSP.DateRangeType = mBacktestingRange.DateRangeType
  mExecutionDSP.NumberOfPeriods = mBacktestingRange.NumberOfPeriods
  mExecutionDSP.IntradayTrading = mPortfolioDSP.IntradayTrading
  ' Full results are saved for every analysis type except Optimization, where saving follows
  ' SaveFullReports; the portfolio later reads this back as SaveOptimizationSummaryOnly.
  mExecutionDSP.ResultsSaved = True
  If mAnalysisType = AnalysisType.Optimization Then
   mExecutionDSP.ResultsSaved = mSaveFullReports
  End If

  pmError.PexErrorLog.Write("Saving the initial record")
  ' The record must be saved before its DetailId is used, since clearing old results and the
  ' automation ID both depend on that ID.
  mExecutionDSP.SaveDetails(False, False)
  CType(mExecutionDSP, dspBase).ClearPreviousResultsDB(mExecutionDSP.DetailId)

  If mSaveAutoTest Then
   ' For an automated baseline the execution ID becomes the automation ID, and the description is
   ' rewritten to "pmAuto" plus the ID, for example "pmAuto42".
   mAutomationID = mExecutionDSP.DetailId
   mExecutionDSP.Description = "pmAuto" & mAutomationID.ToString()
   mExecutionDSP.UpdateExecDescription()
  End If

  ' The returned result ID is used only in the genetic-algorithm log entry below.
  Dim lnResultID As Integer = mExecutionDSP.PrepareExecution(mStrategyParameters, mMMParameters, mRankingParameters, mPortfolioParameters, _
                                                             mPortfolioInstruments, mExchangeRates, mRollRates)

  ' This check and the one after the portfolio is built throw before the Try below. The record is
  ' deleted here; the EndReporting calls do not run on this path.
  If mCancelPending Then
   mExecutionDSP.DeleteDetailItem(False, -1)
   mCancelPending = False
   Throw New OperationCanceledException
  End If

  ' Most portfolio settings below come from the execution record read back after PrepareExecution,
  ' not from this object's fields. For example, InitialCapital comes from
  ' loExecRecord.InitCapital.
  mPortfolioExec = New pcPortfolio(mPortfolioDSP, False, False, False, False, String.Empty, False, Nothing, Nothing)

  Dim loExecRecord As PortfolioExecutionRecord = mExecutionDSP.GetPortfolioExecutionRecord()
  mPortfolioExec.Name = loExecRecord.Name
  mPortfolioExec.ExecutionDescription = mExecutionDSP.Description
  mPortfolioExec.BacktestingRange = mBacktestingRange
  mPortfolioExec.PortfolioID = mExecutionDSP.Portfolio
  mPortfolioExec.ExecutionID = mExecutionDSP.DetailId
  mPortfolioExec.BaseCurrency = loExecRecord.BaseCurrency
  mPortfolioExec.CurrencySymbol = loExecRecord.CurrencySymbol
  mPortfolioExec.CurrencyFormat = loExecRecord.CurrencyFormat
  mPortfolioExec.CurrencyCulture = dspBase.GetCurrencyCultureInfo(loExecRecord.CurrencyFormat)
  mPortfolioExec.InitialCapital = loExecRecord.InitCapital
  mPortfolioExec.SharpePeriod = pmStruct.Data.PeriodType.FromString(loExecRecord.SharpePeriod)
  mPortfolioExec.RiskFreeRateAnnual = loExecRecord.RiskFreeRate
  mPortfolioExec.PortfolioIterations = loExecRecord.ParameterIterations
  mPortfolioExec.IntradayTrading = loExecRecord.IntradayTrading
  mPortfolioExec.ExcludedInstrumentsDesc = mExecutionDSP.ExcludedInstrumentsDesc
  mPortfolioExec.SaveOptimizationSummaryOnly = Not loExecRecord.ResultsSaved
  mPortfolioExec.Constraints = LoadPortfolioConstraints(mPortfolioExec)
  mPortfolioExec.PortfolioStops = LoadPortfolioStops()
  ' Optimization parameter sets are loaded only when the record asks for more than one iteration;
  ' a single run leaves them unset.
  If loExecRecord.ParameterIterations > 1 Then
   mPortfolioExec.InitialOptimizationParameters = mExecutionDSP.GetPortfolioOptimizationParameters()
  End If

  ' Instruments must be loaded before strategy groups, because LoadStrategyGroups looks up each
  ' group price's instrument in this list by ID.
  Dim loInstruments As List(Of pcInstrument) = GetPortfolioInstruments()
  mPortfolioExec.Instruments = loInstruments
  mPortfolioExec.StrategyGroups = LoadStrategyGroups(mPortfolioExec, loInstruments)
  mPortfolioExec.ExchangeRates = LoadExchangeRates(loExecRecord.BaseCurrency)
  mPortfolioExec.RollRates = LoadRollRates()
  mPortfolioExec.CurrentTradingMode = enumTradingMode.Backtest
  If Not IsNothing(mChartingInstrList) Then
   mPortfolioExec.ChartingInstruments = mChartingInstrList.ToArray()
  End If

  If mCancelPending Then
   mExecutionDSP.DeleteDetailItem(False, -1)
   mCancelPending = False
   Throw New OperationCanceledException
  End If

  Try
   mPortfolioExec.ProgressReporterOperationDetail = theProgressReporterSecondary

   ' The genetic branch hands control to SetGAControl and does not call InitializeExecution,
   ' unlike the walk-forward and normal branches.
   If mAnalysisType = AnalysisType.Genetic Then
    pmError.PexErrorLog.WriteArgs("Initializing Genetic Algorithm, ResultID = ", lnResultID)
    pmError.PexErrorLog.WriteArgs("  InitPopSize = ", mGeneticAlgParams.InitSize, ", numOpt = ", mGeneticAlgParams.OptSize, ", maxRounds = ", mGeneticAlgParams.MaxRuns)
    mPortfolioExec.CurrentTradingMode = enumTradingMode.GeneticOptimization
    mPortfolioExec.SetGAControl(mGeneticAlgParams)
   ElseIf mAnalysisType = AnalysisType.WalkForward Then
    mPortfolioExec.CurrentTradingMode = enumTradingMode.WalkForward
    mPortfolioExec.WFBacktestPeriod = mWalkForwardParams.BacktestPeriod
    mPortfolioExec.WFTradePeriod = mWalkForwardParams.TradePeriod
    mPortfolioExec.WFObjective = mWalkForwardParams.Objective
    mPortfolioExec.InitializeExecution()
   Else
    mPortfolioExec.InitializeExecution()
   End If

   ' Either automation flag makes the portfolio collect per-trade and period results, which
   ' SaveAutomatedResults later retrieves.
   If mSaveAutoTest Or mKeepAutoTestResults Then
    mPortfolioExec.RequestResultsForAutomtedTesting()
   End If

   If mPortfolioExec.ProgressReporterOperationDetail IsNot Nothing Then
    mPortfolioExec.ProgressReporterOperationDetail.StartReporting()
   End If

   mResultIdColl = mPortfolioExec.PerformBacktest(theProgressReporter)

   ' A failure writing the position file is logged and swallowed, so the backtest results still
   ' count and the automated saves below still run.
   If mSaveFinalPositionList Then
    Try
     SavePositionTradeList(mPortfolioExec, "pmRebalance.txt")
    Catch ex As Exception
     pmError.PexErrorLog.WriteArgs("Failed to Save Tradelist. Details: ", ex.Message)
    End Try
   End If

   ' Both saves can run in one call: with SaveAutoTest the results are stored as a new baseline,
   ' and with KeepAutoTestResults as a comparison run under AutomationID.
   If SaveAutoTest Then
    SaveAutomatedResults(mPortfolioExec, mExecutionDSP, True, AutomationID)
   End If

   If KeepAutoTestResults Then
    SaveAutomatedResults(mPortfolioExec, mExecutionDSP, False, AutomationID)
   End If

  Catch ex As OperationCanceledException
   pmError.PexErrorLog.Write("Backtest: Backtest cancelled/aborted because of an internal error")
   If mExecutionDSP IsNot Nothing Then
    mExecutionDSP.DeleteDetailItem(False, -1)
   End If
   If mPortfolioExec IsNot Nothing AndAlso Not mPortfolioExec.SaveStoppedExecution Then
    mPortfolioExec.deleteChartingFiles()
   End If
   Throw
  Catch ex As Exception
   pmError.PexErrorLog.WriteArgs("Backtest: Backtest failed, ", ex.Message)
   pmError.PexErrorLog.Write(ex)
   If mExecutionDSP IsNot Nothing Then
    mExecutionDSP.DeleteDetailItem(False, -1)
   End If
   If mPortfolioExec IsNot Nothing AndAlso Not mPortfolioExec.SaveStoppedExecution Then
    mPortfolioExec.deleteChartingFiles()
   End If
   Throw
  Finally
   ' Runs on every path through the Try, including success. It ends all three reporters, drops the
   ' portfolio reference so Cancel no longer reaches it, and clears any pending cancel.
   If Not IsNothing(mPortfolioExec) Then
    mPortfolioExec.Cleanup()
   End If
   If Not IsNothing(theProgressReporter) Then
    theProgressReporter.EndReporting()
   End If
   If Not IsNothing(theProgressReporterSecondary) Then
    theProgressReporterSecondary.EndReporting()
   End If
   If Not IsNothing(theProgressReporterWalkForward) Then
    theProgressReporterWalkForward.EndReporting()
   End If
   mPortfolioExec = Nothing
   mCancelPending = False
   ' A full collection followed by waiting for finalizers releases the memory held by the dropped
   ' portfolio before Run returns.
   GC.Collect()
   GC.WaitForPendingFinalizers()
  End Try
 End Sub

 ''' <summary>
 ''' Each constraint record is turned into a pcConstraint by the factory. Types the factory does not
 ''' know are skipped, and so are portfolio-stop constraints, which LoadPortfolioStops loads
 ''' separately.
 ''' </summary>
 Private Function LoadPortfolioConstraints(ByVal thePortfolio As pcPortfolio) As List(Of pcConstraint)
  Dim loPortfolioConstraintsCollection As New List(Of pcConstraint)
  Dim loPortConstr As pcConstraint
  Dim lcParm As ConstraintParameterRecord
  Dim loExecConstraint As PortfolioConstraint
  Dim loExecConstraints As PortfolioConstraint()

  loExecConstraints = mExecutionDSP.GetExecPortfolioConstraints

  For Each loExecConstraint In loExecConstraints
   loPortConstr = pcConstraintsFactory.Create(loExecConstraint.ConstraintType, thePortfolio)
   If loPortConstr IsNot Nothing Then
    If loPortConstr.Type <> enumConstraintType.PortfolioStop Then  'This constraint is added later 
     ' Only the first parameter of each constraint record is carried over.
     lcParm = loExecConstraint.GetConstraintParameters()(0)
     loPortConstr.AddParameter(lcParm.Name, lcParm.Type, lcParm.Value, "")
     loPortfolioConstraintsCollection.Add(loPortConstr)
    End If
   End If
  Next

  ' Returns Nothing rather than an empty list when no constraint qualifies;
  ' GetPortfolioParameterList checks for that.
  If loPortfolioConstraintsCollection.Count > 0 Then
   Return loPortfolioConstraintsCollection
  Else
   Return Nothing
  End If
 End Function

 ''' <summary>
 ''' Wraps each stored portfolio-stop record in a pcPortfolioStop. Returns Nothing when there are
 ''' none, whether the provider gave Nothing or an empty array.
 ''' </summary>
 Private Function LoadPortfolioStops() As List(Of pcPortfolioStop)
  Dim loPortfolioStopsCollection As New List(Of pcPortfolioStop)
  Dim loPortfolioStops As PortfolioStopStrategy()

  loPortfolioStops = mExecutionDSP.GetPortfolioStops
  If loPortfolioStops IsNot Nothing AndAlso loPortfolioStops.Length > 0 Then
   For li As Integer = 0 To loPortfolioStops.Length - 1
    loPortfolioStopsCollection.Add(New pcPortfolioStop(loPortfolioStops(li)))
   Next
  End If

  If loPortfolioStopsCollection.Count > 0 Then
   Return loPortfolioStopsCollection
  Else
   Return Nothing
  End If
 End Function

 Private Function GetPortfolioInstruments() As List(Of pcInstrument)
  Dim loInstruments As InstrumentRecord()
  Dim loReturnedInstruments As New List(Of pcInstrument)

  ' A Nothing result means the instrument information could not be read, and it stops the run with
  ' a pcException. An empty array instead gives a Nothing return.
  loInstruments = mExecutionDSP.GetPortfolioInstruments()

  If loInstruments Is Nothing Then
   Throw New pcException(pmResources.Properties.Resources.ERROR_RETRIEVING_INSTRUMENT_INFO)
  End If

  For Each loInstrumentRecord As InstrumentRecord In loInstruments
   loReturnedInstruments.Add(New pcInstrument(loInstrumentRecord))
  Next

  If IsNothing(loReturnedInstruments) = False AndAlso loReturnedInstruments.Count > 0 Then
   Return loReturnedInstruments
  Else
   Return Nothing
  End If

 End Function

 ''' <summary>
 ''' A ComponentID of 0 means the group has no ranking, so every field is blanked. Otherwise the
 ''' component's name and DLL come from the strategy provider, and the compression, bar, filter and
 ''' parameter settings come from the group record.
 ''' </summary>
 Private Function LoadRankingStrategy(theExecSystemGroup As ExecSystemGroup) As RankingStrategy
  Dim loRankingStrategy As RankingStrategy
  Dim lcRankingComponentInfo As ComponentInfo

  loRankingStrategy = New RankingStrategy

  With loRankingStrategy
   .ComponentID = theExecSystemGroup.RankingComponentID
   If .ComponentID = 0 Then
    .ComponentName = ""
    .ComponentDescr = ""
    .DLLName = ""
    .DLLClass = ""
    .Compression = 0
    .MinuteBars = 0
    .CalcCompression = 0
    .CalcMinuteBars = 0
    .FilterMethod = 0
    .FilterLimit = 0
    .Parms = Nothing
    .BarsRequired = 0
   Else
    lcRankingComponentInfo = New dspStrategy().ComponentByID(.ComponentID)

    ' The lookup returns a ComponentID of 0 when the ID is unknown, which is treated as an invalid
    ' ranking component.
    If lcRankingComponentInfo.ComponentID = 0 Then
     Throw New System.Exception(pmResources.Properties.Resources.ERROR_INVALID_RANKING_COMPONENT)
    Else
     .ComponentName = lcRankingComponentInfo.Name
     .ComponentDescr = lcRankingComponentInfo.Description
     .DLLName = lcRankingComponentInfo.DLLName
     .DLLClass = lcRankingComponentInfo.DLLClass
     .Compression = theExecSystemGroup.RankingCompression
     .MinuteBars = theExecSystemGroup.RankingMinuteBars
     .CalcCompression = theExecSystemGroup.RankingCalcCompression
     .CalcMinuteBars = theExecSystemGroup.RankingCalcMinuteBars
     .FilterMethod = theExecSystemGroup.RankingFilterMethod
     .FilterLimit = theExecSystemGroup.RankingFilterLimit
     .Parms = theExecSystemGroup.RankingParms
     .BarsRequired = theExecSystemGroup.RankingBarsRequired
    End If
   End If
  End With

  Return loRankingStrategy

 End Function

 ''' <summary>
 ''' Creates pcGroup objects based on the Strategy Groups included in the portfolio
 ''' </summary>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Private Function LoadStrategyGroups(ByVal thePortfolioObj As pcPortfolio, ByVal theInstruments As List(Of pcInstrument)) As List(Of pcGroup)
  Dim loSysGroup As pcGroup
  Dim loMMParameterList As List(Of pcParameter)
  Dim loExecSysGroup As ExecSystemGroup = New ExecSystemGroup
  Dim loSysGroupPriceIDS As SystemGroupPriceIDS() = Nothing
  Dim loSystemGroupInstrumentIDs As Integer()
  Dim loSystemGroupStrategies As SystemGroupStrategy() = Nothing
  Dim loSysGroupIDS As Integer()
  Dim loStrategyGroups As List(Of pcGroup)
  Dim loComponentSession As Dictionary(Of Integer, String) 'Holds the component sessions from the execution

  loSysGroupIDS = mExecutionDSP.GetExecSystemGroupIDS
  loStrategyGroups = New List(Of pcGroup)

  For lnIdx As Integer = 0 To loSysGroupIDS.Length - 1
   Dim lnID As Integer = loSysGroupIDS(lnIdx)
   'For each system group, load the group settings, strategies and instruments.
   loExecSysGroup = mExecutionDSP.GetExecSysGrp(lnID)

   ' A record with SystemGroupID 0 means the group could not be read, and it aborts the whole
   ' load.
   If loExecSysGroup.SystemGroupID = 0 Then
    Throw New pcException(pmResources.Properties.Resources.ERROR_RETRIEVING_STRATEGY_GROUP_INFO)
   End If

   Dim loRankingStrategy As RankingStrategy

   'Load ranking strategy information
   loRankingStrategy = LoadRankingStrategy(loExecSysGroup)

   With loExecSysGroup
    loMMParameterList = ParmToPCParm(.MoneyManagementParms)
    ' The group is created with minimum dates; the actual price window is applied to each price by
    ' AddSysGroupPrice using the backtesting range.
    loSysGroup = New pcGroup(thePortfolioObj, _
    lnIdx, lnID, .SGName, .DataCompression, .BarInterval, .BarsRequired, .VolumeType, _
    loRankingStrategy, .MoneyManagementComponentID, loMMParameterList, _
    .RefSeries, .AssetClass, Date.MinValue, Date.MinValue)

    loSysGroupPriceIDS = mExecutionDSP.GetSysGrpPrices(lnID)

    'Load the instrument prices of the strategy group
    If IsNothing(loSysGroupPriceIDS) = False Then
     For liInstr As Integer = 0 To loSysGroupPriceIDS.Length - 1
      Dim lnInstrumentID As Integer = loSysGroupPriceIDS(liInstr).InstrumentID
      ' First throws if an instrument ID is missing from theInstruments, so every group price must
      ' refer to an instrument returned by GetPortfolioInstruments.
      loSysGroup.AddSysGroupPrice(loSysGroupPriceIDS(liInstr).PriceID, _
              theInstruments.First(Function(x) x.InstrumentID = lnInstrumentID), _
              mBacktestingRange.StartDate, _
              mBacktestingRange.EndDate, True)
     Next
     ' Ranking prices are set up only after all of the group's prices have been added.
     If loSysGroup.RankingEnabled Then
      loSysGroup.InitializeGroupRankingPrices()
     End If

     ' Adjust the trading instrument IDs
     loComponentSession = Nothing
     loSystemGroupInstrumentIDs = mExecutionDSP.GetStratGrpTradingInsts(lnID, loComponentSession)
     loSysGroup.TradingInstruments = loSystemGroupInstrumentIDs
     loSysGroup.Sessions = loComponentSession

     'Load the strategy group strategies
     loSystemGroupStrategies = mExecutionDSP.GetSysGrpStrategies(lnID)
     If IsNothing(loSystemGroupStrategies) = False Then
      For li As Integer = 0 To loSystemGroupStrategies.Length - 1
       loSysGroup.AddStrategy(loSystemGroupStrategies(li))
      Next li
     End If
     loStrategyGroups.Add(loSysGroup)
    Else
     Throw New pcException(String.Format(pmResources.Properties.Resources.ERROR_SYMBOLS_MISSING, .SGName))
    End If
   End With 'SysGrp record
  Next lnIdx

  Return loStrategyGroups
 End Function

 ''' <summary>
 ''' Builds a pcExchange for the base currency covering the backtest window, whose start is adjusted
 ''' for US holidays, and registers each of the execution's conversion rates by ID and daily flag.
 ''' </summary>
 Private Function LoadExchangeRates(ByVal theBaseCurrency As String) As pcExchange
  Dim lcDefDataStartDate As Date
  Dim lcRatesStart As Date
  Dim lcRatesEnd As Date
  Dim lcExchangeRate As CurrencyExchangeRecord
  ' This local has the same name as the field, so the list built in GetPricesRequiredForExecution
  ' is not read or changed here.
  Dim mExchangeRates As CurrencyExchangeRecord()
  Dim lcCurrencyDSP As dspCurrency
  Dim lcObj As Object

  'Retrieve the exchange rate for the base currency for the date range
  lcDefDataStartDate = mBacktestingRange.GetStartDateAdjustedForUSHolidays
  lcRatesStart = lcDefDataStartDate
  lcRatesEnd = mBacktestingRange.EndDate

  ' lcObj is typed Object, so the AddConversionRate call below is resolved at run time.
  lcObj = New pcExchange(theBaseCurrency, lcRatesStart, lcRatesEnd)
  mExchangeRates = mExecutionDSP.GetPortfolioConversionRates

  ' With no conversion rates the pcExchange is returned empty and nothing is prepared.
  If IsNothing(mExchangeRates) = False Then

   'If the rate is not available, the dspExecution.PrepareExchangeRates() will throw an exception that 
   'needs to be handled by the UI layer.
   mExecutionDSP.PrepareExchangeRates(mExchangeRates, lcRatesStart, lcRatesEnd)

   lcCurrencyDSP = New dspCurrency
   For Each lcExchangeRate In mExchangeRates
    lcObj.AddConversionRate(lcExchangeRate.ExchangeRateID, lcExchangeRate.IsDailyRate)
   Next

  End If

  Return lcObj

 End Function

 'Create a portfolio rollrate object to pass to the execution
 Private Function LoadRollRates() As pcExchangeRoll

  Dim lcDefDataStartDate As Date
  Dim lcRatesStart As Date
  Dim lcRatesEnd As Date
  Dim loRollRateArray As RollRateRequest()
  Dim lcRollRate As RollRateRequest
  Dim lcRollRateFactors As RollRateFactors
  Dim lcPriceManagerDSP As dspPriceManager

  ' Uses the same holiday-adjusted start and backtest end as LoadExchangeRates, so exchange and
  ' roll rates cover the same window.
  lcDefDataStartDate = mBacktestingRange.GetStartDateAdjustedForUSHolidays
  lcRatesStart = lcDefDataStartDate
  lcRatesEnd = mBacktestingRange.EndDate

  'Create the portfolio rate object
  Dim lcObj As New pcExchangeRoll

  loRollRateArray = mExecutionDSP.GetPortfolioRollRates

  If IsNothing(loRollRateArray) = False Then

   lcPriceManagerDSP = New dspPriceManager(String.Empty)

   For Each lcRollRate In loRollRateArray
    lcRollRateFactors = New RollRateFactors(lcRollRate.rrID)

    'Fabricate the roll rates for the backtesting period if they are missing
    If lcRollRateFactors.RollDataExistsForDateRange(lcRollRate.rrID, lcRatesStart, lcRatesEnd) = False Then
     lcPriceManagerDSP.executeRollRateRequest(lcRollRate, lcRatesStart, lcRatesEnd)
    End If

    Dim lcRolls() As RollRateRecord
    lcRolls = lcRollRateFactors.GetRollRatesForDateRange(lcRatesStart, lcRatesEnd)
    ' A request with no roll records in the window is left out of the roll object rather than
    ' added empty.
    If IsNothing(lcRolls) = False Then
     lcObj.AddRollRate(lcRollRate.rrID, lcRolls)
    End If
   Next
  End If

  Return lcObj
 End Function

 ''' <summary>
 ''' Copies each parameter record into a pcParameter, with the last constructor flag always False.
 ''' Returns Nothing for a Nothing or empty list, which pcGroup then receives as its
 ''' money-management parameters.
 ''' </summary>
 Private Shared Function ParmToPCParm(ByRef parms As List(Of ParameterRecord)) As List(Of pcParameter)
  Dim loPCParms As List(Of pcParameter)

  If parms Is Nothing OrElse parms.Count = 0 Then
   loPCParms = Nothing
  Else
   loPCParms = New List(Of pcParameter)
   For Each lcParmDSP As ParameterRecord In parms
    loPCParms.Add(New pcParameter(lcParmDSP.Name, lcParmDSP.Description, lcParmDSP.Type, lcParmDSP.Value, lcParmDSP.Ranged, False))
   Next
  End If

  Return loPCParms
 End Function

 ''' <summary>
 ''' Insert missing minutes and daily price variables into the execution database 
 ''' </summary>
 ''' <remarks></remarks>
 Private Sub GetPricesRequiredForExecution()
  ' Upon execution of a portfolio, identify the missing prices that are not available
  ' and insert the missing price records.

  Dim lnStratGrpId As Integer = -1
  ' Most of these variables keep their values from one symbol or group to the next and are
  ' overwritten before use in each pass.
  Dim lnInstrumentId As Integer = 0
  Dim lcSymbol As String = ""
  ' Despite its name, this holds the portfolio currency that each instrument's base currency is
  ' compared against.
  Dim lnSymbol As String = mPortfolioDSP.Currency
  Dim lcBaseCurrency As String = ""
  Dim CurrentCategory As Integer = 0
  Dim lnInstrumentCategory As Integer = 0
  Dim lnPriceSourceID As Integer = 0
  Dim lnPriceId As Integer = 0
  Dim lcCompressionName As String = ""
  Dim lnCompressID As Integer = 0
  Dim lnBarInterval2 As Integer = 0
  Dim lnVolumeType As Integer = 0
  Dim loInstrDSP As dspInstrument = New dspInstrument
  Dim loPriceDSP As dspPrice = New dspPrice(True, 400, 250)
  Dim loCurrencyDSP As New dspCurrency
  Dim loInstrumentArray As dspPortfolio.PortfolioInstrumentCollection = New dspPortfolio.PortfolioInstrumentCollection
  ' Keys for the exchange-rate pairs already handled in this call; it spans all groups, so a pair
  ' is registered once per bar type.
  Dim loRateRequests As List(Of String) = New List(Of String)
  Dim lcXRate As String
  Dim AskSymbol As String()
  Dim SymbolsArray As String() = Nothing

  ' Both lists are rebuilt from scratch, so a second Run does not accumulate requests from the
  ' first.
  mExchangeRates = New List(Of CurrencyExchangeRecord)
  mRollRates = New List(Of RollRateRequest)

  If Not mPortfolioDSP.SystemGroups Is Nothing Then

   Try
    'We want to use a persistent connection to speed up the portfolio setup for large databases.
    loPriceDSP.OpenPersistentConnection()

    For Each lcSysGrp As dspSystemGroup In mPortfolioDSP.SystemGroups   '0 based Portfolio SystemGroups

     lnStratGrpId = lcSysGrp.DetailId
     lcCompressionName = lcSysGrp.Compression
     lnCompressID = lcSysGrp.CompressionID
     lnVolumeType = lcSysGrp.VolumeType

     Dim loInstrumentSessions As New Dictionary(Of Integer, Tuple(Of String, Integer))

     Dim lbDaily As Boolean = False
     ' Any compression other than Minute or Tick counts as daily, with a bar interval of 0; Minute
     ' and Tick groups use the group's intraday minutes as the interval.
     If ((lnCompressID <> enumCompression.Minute) And (lnCompressID <> enumCompression.Tick)) Then
      lbDaily = True
      lnBarInterval2 = 0
     Else
      lbDaily = False
      lnBarInterval2 = lcSysGrp.IntraDayMinutes
     End If

     If IsNothing(mSymbols) = False Then
      For Each lcSym As SymbolInfoRec In mSymbols
       ' Only symbols assigned to the current group are processed, so a symbol listed for several
       ' groups is handled once per group.
       If lcSym.iSystemGroupID = lcSysGrp.DetailId Then
        lnInstrumentId = lcSym.iInstrumentID
        lcSymbol = lcSym.sSymbol
        lcBaseCurrency = lcSym.sBaseCurrency
        lnInstrumentCategory = lcSym.iCategoryID
        lnPriceSourceID = lcSym.iPriceSourceID

        'The instrumentID, and the selected compression and bar interval define the price variable.
        lnPriceId = loPriceDSP.PriceIdByCompressionQuick(lnInstrumentId, lnCompressID, lnBarInterval2, lnVolumeType).ID
        If lnPriceId = 0 Then
         lnPriceId = loPriceDSP.AddPriceQuick(lnInstrumentId, lcSymbol, lnCompressID, lcCompressionName, lnBarInterval2, lnVolumeType)
        End If

        ' The dictionary keeps each instrument once per group, both for the instrument collection
        ' and for the ranking-price pass at the end of the group.
        If Not loInstrumentSessions.ContainsKey(lnInstrumentId) Then
         loInstrumentSessions.Add(lnInstrumentId, New Tuple(Of String, Integer)(lcSymbol, lnInstrumentCategory))
         loInstrumentArray.Add(lcSysGrp.DetailId, lcSysGrp.DetailName, _
                  lnInstrumentId, _
                  lcSymbol, _
                  lcBaseCurrency,
                  0, _
                  lcSysGrp.Compression, _
                  lcSysGrp.IntraDayMinutes, _
                  lcSysGrp.VolumeType,
                  Nothing, Nothing, Nothing, CurrentCategory)
        End If

        'Create a roll rate request for the instrument that will be processed for the range of dates of the execution
        If lnInstrumentCategory = enumInstrumentCategory.Currency AndAlso lnPriceSourceID = enumPriceSource.RollRate Then
         Dim loRollRequest As New RollRateRequest
         loRollRequest.rrID = lnInstrumentId
         loRollRequest.Symbol = lcSymbol
         ' Contains relies on RollRateRequest equality to avoid a second request for the same
         ' instrument.
         If Not mRollRates.Contains(loRollRequest) Then
          mRollRates.Add(loRollRequest)
         End If
        End If

        If lcBaseCurrency <> lnSymbol Then 'Ensure that we fill up the currency exchange table 
         Try
          ' The key joins both currencies and the bar type; for example, base "EUR", portfolio
          ' "USD" and daily bars give "EUR->USD::True". An intraday group with the same pair adds
          ' a separate record.
          lcXRate = lcBaseCurrency + "->" + lnSymbol + "::" + lbDaily.ToString
          If Not loRateRequests.Contains(lcXRate) Then
           loRateRequests.Add(lcXRate)

           'This is the symbol used to convert a price from base currency to the price of exchange
           Dim lcExchangeRecord As Object = New CurrencyExchangeRecord
           With lcExchangeRecord
            .ExchangeRateID = loCurrencyDSP.GetExchangeRateID(lcBaseCurrency, lnSymbol)
            .IsDailyRate = lbDaily
            .BaseSymbol = lcBaseCurrency
            .ExchangeSymbol = lnSymbol
            .InversePrice1 = False
            .InstrumentID1 = 0
            .Symbol1 = String.Empty
            .PriceID1 = 0
            .InstrumentAskID1 = 0
            .SymbolAsk1 = String.Empty
            .PriceAskID1 = 0
            .InversePrice2 = False
            .InstrumentID2 = 0
            .Symbol2 = String.Empty
            .PriceID2 = 0
            .InstrumentAskID2 = 0
            .SymbolAsk2 = String.Empty
            .PriceAskID2 = 0

            'Retrieve the conversion symbols, inverting the rate if the symbol is prepended with "!"
            SymbolsArray = loCurrencyDSP.ExchangeRateSymbols(lcBaseCurrency, lnSymbol, True)
            If SymbolsArray IsNot Nothing Then
             If Not String.IsNullOrEmpty(SymbolsArray(0)) Then
              ' Each entry is "symbol,source"; after the "!" prefix is removed, the symbol names
              ' the bid instrument and the source selects which instrument ID is looked up.
              AskSymbol = SymbolsArray(0).Split(","c)
              Dim lcExchgSymbol As String = AskSymbol(0)
              If lcExchgSymbol.StartsWith("!") Then
               lcExchgSymbol = lcExchgSymbol.Substring(1)
               lcExchangeRecord.InversePrice1 = True
              End If
              Dim lnSymbolSource1 As Integer = Convert.ToInt32(AskSymbol(1))
              lcExchangeRecord.InstrumentID1 = loInstrDSP.GetInstrumentID(lcExchgSymbol, lnSymbolSource1, enumInstrumentCategory.Currency)
              ' A missing currency instrument is requested from the symbol manager and looked up
              ' once more. Failing to fetch it, or still not finding it, raises an error naming
              ' the symbol and both currencies.
              If lcExchangeRecord.InstrumentID1 <= 0 Then
               Dim lcxSymbol As String() = New String() {lcExchgSymbol}
               'Create the corresponding currency symbol
               If Not loInstrDSP.GetSymbolsFromSymbolManager(lcxSymbol) Then
                Dim lcExcableError As String = String.Format(pmResources.Properties.Resources.ERROR_INVALID_CURRENCY_CONVERSION_SYMBOL_MESSAGE, lcExchgSymbol, lcBaseCurrency, lnSymbol)
                pmError.PexErrorLog.Write(lcExcableError)
                Throw New Exception(lcExcableError)
               End If
               lcExchangeRecord.InstrumentID1 = loInstrDSP.GetInstrumentID(lcExchgSymbol, lnSymbolSource1, enumInstrumentCategory.Currency)
              End If
              If lcExchangeRecord.InstrumentID1 <= 0 Then
               Dim lcExcableError As String = String.Format(pmResources.Properties.Resources.ERROR_UNDEFINED_CURRENCY_CONVERSION_SYMBOL_MESSAGE, lcExchgSymbol, lcBaseCurrency, lnSymbol)
               pmError.PexErrorLog.Write(lcExcableError)
               Throw New Exception(lcExcableError)
              End If
              lcExchangeRecord.Symbol1 = lcExchgSymbol
              ' Daily groups use an end-of-day price with interval 0; intraday groups use a
              ' one-minute price. Both use volume type 1 and are created when missing.
              If lbDaily = True Then
               Dim lcPriceRecord As PriceRecord
               lcPriceRecord = loPriceDSP.PriceIdByCompressionQuick(lcExchangeRecord.InstrumentID1, enumCompression.EOD, 0, 1)
               If lcPriceRecord.ID = 0 Then
                lcExchangeRecord.PriceID1 = loPriceDSP.AddPriceQuick(lcExchangeRecord.InstrumentID1, lcExchgSymbol, enumCompression.EOD, enumCompressionTypes.Daily.ToString, 0, 1)
               Else
                lcExchangeRecord.PriceID1 = lcPriceRecord.ID
               End If
              Else
               Dim lcPriceRecord As PriceRecord
               lcPriceRecord = loPriceDSP.PriceIdByCompressionQuick(lcExchangeRecord.InstrumentID1, enumCompression.Minute, 1, 1)
               If lcPriceRecord.ID = 0 Then
                lcExchangeRecord.PriceID1 = loPriceDSP.AddPriceQuick(lcExchangeRecord.InstrumentID1, lcExchgSymbol, enumCompression.Minute, enumCompressionTypes.Minutes.ToString, 1, 1)
               Else
                lcExchangeRecord.PriceID1 = lcPriceRecord.ID
               End If
              End If

              'Ask Price
              lcExchgSymbol = lcExchgSymbol + ".A"
              lcExchangeRecord.InstrumentAskID1 = loInstrDSP.GetInstrumentID(lcExchgSymbol, lnSymbolSource1, enumInstrumentCategory.Currency)
              If lcExchangeRecord.InstrumentAskID1 <= 0 Then
               Dim lcxSymbol As String() = New String() {lcExchgSymbol}
               If Not loInstrDSP.GetSymbolsFromSymbolManager(lcxSymbol) Then
                Dim lcExcableError As String = String.Format(pmResources.Properties.Resources.ERROR_INVALID_CURRENCY_CONVERSION_SYMBOL_MESSAGE, lcExchgSymbol, lcBaseCurrency, lnSymbol)
                pmError.PexErrorLog.Write(lcExcableError)
                Throw New Exception(lcExcableError)
               End If
               lcExchangeRecord.InstrumentAskID1 = loInstrDSP.GetInstrumentID(lcExchgSymbol, lnSymbolSource1, enumInstrumentCategory.Currency)
              End If

              If lcExchangeRecord.InstrumentAskID1 <= 0 Then
               Dim lcExcableError As String = String.Format(pmResources.Properties.Resources.ERROR_UNDEFINED_CURRENCY_CONVERSION_SYMBOL_MESSAGE, lcExchgSymbol, lcBaseCurrency, lnSymbol)
               pmError.PexErrorLog.Write(lcExcableError)
               Throw New Exception(lcExcableError)
              End If

              lcExchangeRecord.SymbolAsk1 = lcExchgSymbol
              If lbDaily = True Then
               Dim lcPriceRecord As PriceRecord
               lcPriceRecord = loPriceDSP.PriceIdByCompressionQuick(lcExchangeRecord.InstrumentAskID1, enumCompression.EOD, 0, 1)
               If lcPriceRecord.ID = 0 Then
                lcExchangeRecord.PriceAskID1 = loPriceDSP.AddPriceQuick(lcExchangeRecord.InstrumentAskID1, lcExchgSymbol, enumCompression.EOD, enumCompressionTypes.Daily.ToString, 0, 1)
               Else
                lcExchangeRecord.PriceAskID1 = lcPriceRecord.ID
               End If
              Else
               Dim lcPriceRecord As PriceRecord
               lcPriceRecord = loPriceDSP.PriceIdByCompressionQuick(lcExchangeRecord.InstrumentAskID1, enumCompression.Minute, 1, 1)
               If lcPriceRecord.ID = 0 Then
                lcExchangeRecord.PriceAskID1 = loPriceDSP.AddPriceQuick(lcExchangeRecord.InstrumentAskID1, lcExchgSymbol, enumCompression.Minute, enumCompressionTypes.Minutes.ToString, 1, 1)
               Else
                lcExchangeRecord.PriceAskID1 = lcPriceRecord.ID
               End If
              End If
             End If

             'Retrieve the second conversion symbol if present
             If Not String.IsNullOrEmpty(SymbolsArray(1)) Then
              AskSymbol = SymbolsArray(1).Split(","c)
              Dim lcExchgSymbol As String = AskSymbol(0)
              If lcExchgSymbol.StartsWith("!") Then
               lcExchgSymbol = lcExchgSymbol.Substring(1)
               lcExchangeRecord.InversePrice2 = True
              End If
              ' The source is parsed with CInt here but with Convert.ToInt32 in the first leg;
              ' both need a numeric second field after the comma.
              Dim lnSymbolSource2 As Integer = CInt(AskSymbol(1))
              lcExchangeRecord.InstrumentID2 = loInstrDSP.GetInstrumentID(lcExchgSymbol, lnSymbolSource2, enumInstrumentCategory.Currency)
              If lcExchangeRecord.InstrumentID2 <= 0 Then
               Dim lcxSymbol As String() = New String() {lcExchgSymbol}
               If Not loInstrDSP.GetSymbolsFromSymbolManager(lcxSymbol) Then
                Dim lcExcableError As String = String.Format(pmResources.Properties.Resources.ERROR_INVALID_CURRENCY_CONVERSION_SYMBOL_MESSAGE, lcExchgSymbol, lcBaseCurrency, lnSymbol)
                pmError.PexErrorLog.Write(lcExcableError)
                Throw New Exception(lcExcableError)
               End If
               lcExchangeRecord.InstrumentID2 = loInstrDSP.GetInstrumentID(lcExchgSymbol, lnSymbolSource2, enumInstrumentCategory.Currency)
              End If

              If lcExchangeRecord.InstrumentID2 <= 0 Then
               Dim lcExcableError As String = String.Format(pmResources.Properties.Resources.ERROR_UNDEFINED_CURRENCY_CONVERSION_SYMBOL_MESSAGE, lcExchgSymbol, lcBaseCurrency, lnSymbol)
               pmError.PexErrorLog.Write(lcExcableError)
               Throw New Exception(lcExcableError)
              End If

              lcExchangeRecord.Symbol2 = lcExchgSymbol
              If lbDaily = True Then
               Dim lcPriceRecord As PriceRecord
               lcPriceRecord = loPriceDSP.PriceIdByCompressionQuick(lcExchangeRecord.InstrumentID2, enumCompression.EOD, 0, 1)
               If lcPriceRecord.ID = 0 Then
                lcExchangeRecord.PriceID2 = loPriceDSP.AddPriceQuick(lcExchangeRecord.InstrumentID2, lcExchgSymbol, enumCompression.EOD, enumCompressionTypes.Daily.ToString, 0, 1)
               Else
                lcExchangeRecord.PriceID2 = lcPriceRecord.ID
               End If
              Else
               Dim lcPriceRecord As PriceRecord
               lcPriceRecord = loPriceDSP.PriceIdByCompressionQuick(lcExchangeRecord.InstrumentID2, enumCompression.Minute, 1, 1)
               If lcPriceRecord.ID = 0 Then
                lcExchangeRecord.PriceID2 = loPriceDSP.AddPriceQuick(lcExchangeRecord.InstrumentID2, lcExchgSymbol, enumCompression.Minute, enumCompressionTypes.Minutes.ToString, 1, 1)
               Else
                lcExchangeRecord.PriceID2 = lcPriceRecord.ID
               End If
              End If

              'Ask Price
              lcExchgSymbol = lcExchgSymbol + ".A"
              lcExchangeRecord.InstrumentAskID2 = loInstrDSP.GetInstrumentID(lcExchgSymbol, lnSymbolSource2, enumInstrumentCategory.Currency)
              If lcExchangeRecord.InstrumentAskID2 <= 0 Then
               Dim lcxSymbol As String() = New String() {lcExchgSymbol}
               If Not loInstrDSP.GetSymbolsFromSymbolManager(lcxSymbol) Then
                Dim lcExcableError As String = String.Format(pmResources.Properties.Resources.ERROR_INVALID_CURRENCY_CONVERSION_SYMBOL_MESSAGE, lcExchgSymbol, lcBaseCurrency, lnSymbol)
                pmError.PexErrorLog.Write(lcExcableError)
                Throw New Exception(lcExcableError)
               End If
               lcExchangeRecord.InstrumentAskID2 = loInstrDSP.GetInstrumentID(lcExchgSymbol, lnSymbolSource2, enumInstrumentCategory.Currency)
              End If

              If lcExchangeRecord.InstrumentAskID2 <= 0 Then
               Dim lcExcableError As String = String.Format(pmResources.Properties.Resources.ERROR_UNDEFINED_CURRENCY_CONVERSION_SYMBOL_MESSAGE, lcExchgSymbol, lcBaseCurrency, lnSymbol)
               pmError.PexErrorLog.Write(lcExcableError)
               Throw New Exception(lcExcableError)
              End If

              lcExchangeRecord.SymbolAsk2 = lcExchgSymbol
              If lbDaily = True Then
               Dim lcPriceRecord As PriceRecord
               lcPriceRecord = loPriceDSP.PriceIdByCompressionQuick(lcExchangeRecord.InstrumentAskID2, enumCompression.EOD, 0, 1)
               If lcPriceRecord.ID = 0 Then
                lcExchangeRecord.PriceAskID2 = loPriceDSP.AddPriceQuick(lcExchangeRecord.InstrumentAskID2, lcExchgSymbol, enumCompression.EOD, enumCompressionTypes.Daily.ToString, 0, 1)
               Else
                lcExchangeRecord.PriceAskID2 = lcPriceRecord.ID
               End If
              Else
               Dim lcPriceRecord As PriceRecord
               lcPriceRecord = loPriceDSP.PriceIdByCompressionQuick(lcExchangeRecord.InstrumentAskID2, enumCompression.Minute, 1, 1)
               If lcPriceRecord.ID = 0 Then
                lcExchangeRecord.PriceAskID2 = loPriceDSP.AddPriceQuick(lcExchangeRecord.InstrumentAskID2, lcExchgSymbol, enumCompression.Minute, enumCompressionTypes.Minutes.ToString, 1, 1)
               Else
                lcExchangeRecord.PriceAskID2 = lcPriceRecord.ID
               End If
              End If

             End If
            End If

           End With
           mExchangeRates.Add(lcExchangeRecord)
          End If

         Catch ex As Exception
          ' Every failure in the exchange-rate setup, including the errors raised above, reaches
          ' the caller as a MissingItemException for a missing exchange rate that carries the
          ' original message.
          pmError.PexErrorLog.WriteArgs("pcBacktestEnv.GetPricesRequiredForExecution() - Exception :", ex.Message)
          Throw New MissingItemException(MissingItemException.MissingItemType.MissingExchangeRate, ex.Message)
         End Try

        End If  'Base currency is different for instrument than primary Portfolio Currency

       End If  'Symbol is included in System Group 

      Next 'Affected Symbols
     End If

     'Remaining part is ranking prices, if any.
     If CInt(lcSysGrp.GetInfoValue("RankingComponentID")) > 0 Then
      'Add missing ranking prices for each instrument of the group.
      Dim lnRankingCompressID As Integer
      Dim lnRankingBarInterval As Integer
      Dim lnRankingInstrumentId As Integer

      ' The ranking calculation may use another compression than the group. Price variables are
      ' added for it only when the compression or bar interval differs, since matching ones were
      ' already registered above.
      lnRankingCompressID = CInt(lcSysGrp.GetInfoValue("RankingCalcCompression"))
      lnRankingBarInterval = CInt(lcSysGrp.GetInfoValue("RankingCalcMinuteBars"))

      'Get the compression name.
      Dim lcCompressionStr As String
      lcCompressionStr = dspBase.GetCompressionFromID(lnRankingCompressID)

      ' The group's value here is 0 for daily groups, so a daily ranking calculation is compared
      ' with an interval of 0.
      If lnCompressID <> lnRankingCompressID Or lnBarInterval2 <> lnRankingBarInterval Then
       For Each lcInstrPair As KeyValuePair(Of Integer, Tuple(Of String, Integer)) In loInstrumentSessions
        lnRankingInstrumentId = lcInstrPair.Key
        Dim lcRankingSymbol As String = lcInstrPair.Value.Item1
        ' Ranking prices reuse the group's volume type, and the instruments come from this group's
        ' dictionary only.
        lnPriceId = loPriceDSP.PriceIdByCompressionQuick(lnRankingInstrumentId, lnRankingCompressID, lnRankingBarInterval, lnVolumeType).ID
        If lnPriceId = 0 Then
         lnPriceId = loPriceDSP.AddPriceQuick(lnRankingInstrumentId, lcRankingSymbol, lnRankingCompressID, lcCompressionStr, lnRankingBarInterval, lnVolumeType)
        End If
       Next
      End If
     End If 'A ranking system has been attached. See if there is ranking prices required

    Next '0-based index for the group.

   Catch lcExec As Exception
    Throw
   Finally
    loPriceDSP.ClosePersistentConnection()
   End Try

  End If

  ' Assigned even when the portfolio has no system groups, in which case PrepareExecution receives
  ' an empty collection.
  mPortfolioInstruments = loInstrumentArray

 End Sub 'EO GetPricesRequiredForExecution

 'Saves the final positions of the portfolio for every trading symbol to a position list file.
 Private Sub SavePositionTradeList(ByRef port As pcPortfolio, ByRef sTradeFile As String)
  Dim loTradeExporter As pmImportExport.pmTradeExporter
  Dim lsFile As String = dspDirectoryMapper.Instance().TSWarehouseDataDir
  Dim loPosTrades As Dictionary(Of String, Integer)
  Dim lcNewPositons As Dictionary(Of String, Integer)
  Dim loTradingSymbols As List(Of String)

  ' Creating an existing directory does nothing, so the warehouse folder is guaranteed before the
  ' file is written.
  System.IO.Directory.CreateDirectory(lsFile)
  lsFile = Path.Combine(lsFile, sTradeFile)

  loPosTrades = port.Positions.PositionTradeList()
  lcNewPositons = New Dictionary(Of String, Integer)
  loTradingSymbols = port.GetAllTradingSymbols()

  ' Every trading symbol gets an entry, with 0 where there is no position. For example, symbols A
  ' and B with positions {A: 3} give {A: 3, B: 0}. A repeated symbol would make Add throw.
  For Each gcSymbol As String In loTradingSymbols
   lcNewPositons.Add(gcSymbol, If(loPosTrades.ContainsKey(gcSymbol), loPosTrades(gcSymbol), 0))
  Next
  loTradeExporter = New pmImportExport.pmTradeExporter
  loTradeExporter.SavePositionList(lsFile, lcNewPositons)

 End Sub

 ''' <summary>
 ''' Fixed start and end dates; the other overload builds the range from an end date, a range type
 ''' and a count of units.
 ''' </summary>
 Public Sub SetupHistoryRange(ByVal theStartDate As Date, ByVal theEndDate As Date)
  mBacktestingRange = New pcBacktestHistoryRange(theStartDate, theEndDate)
 End Sub

 Public Sub SetupHistoryRange(ByVal theEndDate As Date, ByVal theDateRangeType As Integer, theUnitCount As Integer)
  mBacktestingRange = New pcBacktestHistoryRange(theEndDate, theDateRangeType, theUnitCount, True)
 End Sub

#End Region

#Region "Backtest Automation"

 ''' <summary>
 '''This saves the backtest results 
 ''' </summary>
 ''' <param name="pPort">Portfolio with backtest results</param>
 ''' <param name="dspExc">Backtest execution object</param>
 ''' <param name="bNewBaseline">Indicates whether this a set of reference results or not</param>
 ''' <remarks></remarks>
 Private Sub SaveAutomatedResults(ByRef pPort As pcPortfolio, ByRef dspExc As dspExecution, ByVal bNewBaseline As Boolean, ByVal iAutomationID As Integer)
  ' Automation results are stored in an "AutoTest" folder under the database file directory.
  Dim lsDBFilesDirectory As String = IO.Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "AutoTest")
  Dim lnInitialCapital As Double = 0
  Dim lnConfiguredID As Integer = 0
  Dim lsName As String = String.Empty
  Dim ldtStart As Date = Date.MinValue
  Dim ldtEnd As Date = Date.MinValue
  Dim loRankingParList As PortfolioParameterRecord() = Nothing
  Dim loMMParList As PortfolioParameterRecord() = Nothing
  Dim loStrategyParList As PortfolioParameterRecord() = Nothing
  Dim loPortfolioParList As PortfolioParameterRecord() = Nothing
  Dim loSymbolParList As SystemGroupPriceRequest() = Nothing
  Dim liDateRangeType As Integer
  Dim liNumOfPeriods As Integer

  ' Any failure reading the portfolio's capital is replaced by an exception with a fixed message
  ' about the expected value.
  Try
   lnInitialCapital = pPort.InitialCapital
  Catch gcEx As Exception
   Throw New Exception("The initial capital must be a positive numeric value.")
  End Try

  lnConfiguredID = pPort.PortfolioID
  lsName = pPort.Name
  ldtStart = dspExc.StartDate
  liDateRangeType = pmStruct.Data.PeriodType.DateRangeTypes.Days
  liNumOfPeriods = dspExc.NumberOfPeriods
  ' The date range type and period count are taken from the saved execution record, so the
  ' automation entry matches the range that was run.
  liDateRangeType = dspExc.DateRangeType
  ldtEnd = dspExc.EndDate

  'Put the other parameters into a list of parameters
  loRankingParList = GetRankingParameterList(pPort)
  loMMParList = GetMMParameterList(pPort)
  loStrategyParList = GetParameterList(pPort)
  loPortfolioParList = GetPortfolioParameterList(pPort)

  ' ExcludedInstrumentList must be set before an automated save, since it is converted to an array
  ' here.
  loSymbolParList = mExcludedInstrumentList.ToArray

  pPort.RetrieveResultsForAutomatedTesting(mAutoTradeResults, mAutoPeriodResult)

  Dim lsAutomationDescription As String = ""
  Dim lsExecDescription As String = pPort.Name
  ' An automation description is recorded only for a positive automation ID, and it is the
  ' portfolio name.
  If iAutomationID > 0 Then
   lsAutomationDescription = lsExecDescription
  End If

  Dim lcAutoExport As New pmImportExport.pmAutomation(lsDBFilesDirectory)

  Dim liAutomationID As Integer = iAutomationID
  ' An ID of 0 falls back to the current execution's ID, so results are never grouped under 0.
  If liAutomationID = 0 Then
   liAutomationID = Me.mExecutionDSP.DetailId
  End If
  lcAutoExport.SaveAutomation(liAutomationID, bNewBaseline, lsExecDescription, lsAutomationDescription, lnInitialCapital, lnConfiguredID,
                      lsName, ldtStart, liDateRangeType, liNumOfPeriods, ldtEnd, loRankingParList, loMMParList, loStrategyParList, loPortfolioParList, loSymbolParList, _
                      mAutoTradeResults, mAutoPeriodResult)
 End Sub

#Region "Get Parameters"
 ''' <summary>
 ''' Collects one record per ranking parameter of each group that has ranking parameters, tagged
 ''' with the group and its ranking component ID. Returns an empty array when no group has any.
 ''' </summary>
 Private Function GetRankingParameterList(ByRef pPort As pcPortfolio) As PortfolioParameterRecord()
  Dim loRet As New List(Of PortfolioParameterRecord)
  For Each lcGrp As pcGroup In pPort.StrategyGroups
   If lcGrp.RankingParameters IsNot Nothing Then
    For Each loParameter As pcParameter In lcGrp.RankingParameters
     Dim lcParmRec As New PortfolioParameterRecord
     With lcParmRec
      .SystemGroupId = lcGrp.GroupID
      .SystemGroupName = lcGrp.Name
      .StrategyInstanceId = lcGrp.GroupRankingStrategy.ComponentID
      .StrategyName = lcGrp.GroupRankingStrategy.ComponentName
      .Parm.Name = loParameter.Name
      .Parm.Value = loParameter.Value
     End With
     loRet.Add(lcParmRec)
    Next 'Rank Parm
   End If
  Next 'Group
  Return loRet.ToArray
 End Function

 ''' <summary>
 ''' Collects one record per money-management parameter of each group that has a money-management
 ''' component, using the component's MM type as the instance ID.
 ''' </summary>
 Private Function GetMMParameterList(ByRef pPort As pcPortfolio) As PortfolioParameterRecord()
  Dim loRet As New List(Of PortfolioParameterRecord)
  For Each lcGrp As pcGroup In pPort.StrategyGroups
   If lcGrp.MonentMgmtComponent IsNot Nothing Then
    For Each loParameter As pcParameter In lcGrp.MonentMgmtComponent.MMParameters
     Dim lcParmRec As New PortfolioParameterRecord
     With lcParmRec
      .SystemGroupId = lcGrp.GroupID
      .SystemGroupName = lcGrp.Name
      .StrategyInstanceId = lcGrp.MonentMgmtComponent.MMType
      .StrategyName = lcGrp.MonentMgmtComponent.Name
      .Parm.Name = loParameter.Name
      .Parm.Value = loParameter.Value
     End With
     loRet.Add(lcParmRec)
    Next 'MM Parm
   End If
  Next 'Group
  Return loRet.ToArray

 End Function

 ''' <summary>
 ''' Walks each group's strategies by position and emits one record per strategy parameter, using
 ''' the group's instance ID for that position.
 ''' </summary>
 Private Function GetParameterList(ByRef pPort As pcPortfolio) As PortfolioParameterRecord()
  Dim loRet As New List(Of PortfolioParameterRecord)
  For Each lcGrp As pcGroup In pPort.StrategyGroups

   For lcSys As Integer = 0 To lcGrp.StrategyCount - 1
    For Each loParameter As pcParameter In lcGrp.Strategy(lcSys).Parameters
     Dim lcParmRec As New PortfolioParameterRecord
     With lcParmRec
      .SystemGroupId = lcGrp.GroupID
      .SystemGroupName = lcGrp.Name
      .StrategyInstanceId = lcGrp.StrategyInstanceId(lcSys)
      .StrategyName = lcGrp.Strategy(lcSys).StrategyName
      .Parm.Name = loParameter.Name
      .Parm.Value = loParameter.Value
     End With
     loRet.Add(lcParmRec)
    Next 'Strategy Parm
   Next 'Using all Strategies
  Next 'Group

  Return loRet.ToArray
 End Function

 ''' <summary>
 ''' Constraint parameters are tagged with group ID 0 and portfolio-stop parameters with group ID 1,
 ''' which keeps the two kinds apart in the flat list. Either source may be Nothing, and then it is
 ''' skipped.
 ''' </summary>
 Private Function GetPortfolioParameterList(ByRef pPort As pcPortfolio) As PortfolioParameterRecord()
  Dim loRet As New List(Of PortfolioParameterRecord)

  If pPort.Constraints IsNot Nothing Then
   For Each lcCons As pcConstraint In pPort.Constraints
    For Each loParameter As pcParameter In lcCons.Parameters
     Dim lcParmRec As New PortfolioParameterRecord
     With lcParmRec
      .SystemGroupId = 0
      .SystemGroupName = pmResources.Properties.Resources.STR_CONSTRAINT
      .StrategyInstanceId = lcCons.Type
      .StrategyName = lcCons.TypeName
      .Parm.Name = loParameter.Name
      .Parm.Value = loParameter.Value
     End With
     loRet.Add(lcParmRec)
    Next 'Constraint Parm
   Next 'Constraint
  End If

  If pPort.PortfolioStops IsNot Nothing Then
   For Each lcPStp As pcPortfolioStop In pPort.PortfolioStops
    For Each loParameter As pcParameter In lcPStp.Parameters
     Dim lcParmRec As New PortfolioParameterRecord
     With lcParmRec
      .SystemGroupId = 1
      .SystemGroupName = pmResources.Properties.Resources.DISPLAY_COMPONENT_NAME_PORTFOLIO_STOP
      .StrategyInstanceId = lcPStp.ComponentID
      .StrategyName = lcPStp.Name
      .Parm.Name = loParameter.Name
      .Parm.Value = loParameter.Value
     End With
     loRet.Add(lcParmRec)
    Next 'Stop Parm
   Next 'Portfolio Stop
  End If

  Return loRet.ToArray
 End Function

#End Region

#End Region

End Class
