' Holds the settings and run state of one portfolio backtest or optimization run: capital,
' currency, instruments, strategy groups, portfolio stops, trace switches and result collections,
' mostly exposed through plain properties. The constructor takes the default engine session from
' the factory, stores the data provider and trace flags, and clears the logs. InitializeExecution
' builds the optimization parameter sets and deletes old debug logs. SetGAControl switches to
' genetic mode and resolves the objective through SetObjectiveFunction. InitializeTSEngine turns
' each strategy group into an engine group, registers it in one CPortfolioProperties and loads
' data through the session, turning engine failures into a cancellation or a wrapped error.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Math
Imports pmError
Imports pmStruct
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports TSEngineWrapper
Imports System.Data.SqlClient
Imports pmDataSetProviders
Imports pmResources
Imports pmReports
Imports rentevik.DataStructures
Imports rentevik.Interfaces

<ComVisible(False)>
Partial Public Class pcPortfolio
    Implements IDataProviderPortfolio

    ''' <summary>
    ''' Fixed time of day of 12:00:00, built from hours, minutes and seconds.
    ''' </summary>
    Private mForceTimeOfDay As New System.TimeSpan(12, 0, 0)
    Private _PerformanceLog As PerformanceLog = Nothing
    ''' <summary>
    ''' When this task is set, InitializeTSEngine moves its Current value to MyMax once data loading
    ''' succeeds and then calls ReportProgress, so the task shows as complete.
    ''' </summary>
    Private mCurrentTask As rentevik.DataStructures.TaskProgress
    Private mMainTask As rentevik.DataStructures.TaskProgress
    Private mProgressReporter As IProgressReporter
    '
    '   Genetic Algorithm
    '
    Dim mGAObjective As String = ""
    ''' <summary>
    ''' The genetic-algorithm sizes stay 0 until SetGAControl copies InitSize, OptSize and MaxRuns
    ''' from the pcGeneticOptParams it receives.
    ''' </summary>
    Dim mPopSize As Integer = 0
    Dim mSelectionSize As Integer = 0
    Dim mMaxRuns As Integer = 0
    ''' <summary>
    ''' Set to True by SetGAControl. It starts False, so a plain backtest or walk-forward run is not
    ''' in genetic mode.
    ''' </summary>
    Dim mIsGeneticAlgorithmMode As Boolean = False
    Private mProgressReporterOperationDetail As IProgressReporter
    Private mLogWFEvents As Boolean = False
    Private mConstraints As List(Of pcConstraint)

    Private mChartingInstruments As Integer() = Nothing
    Private mChartingFilesEnabled As Boolean = False
    Private mChartingFilesEngine As pcChartData = Nothing

    Private mSaveAutoTest As Boolean = False
    Private mAutomationID As Integer = 0
    Private mAutoNewBaseline As Boolean = False
    Private mAutoName As String = ""
    Private mAutoDescription As String = ""
    Private mAutoTradeResults As List(Of pmData.TradeResultRecord) = Nothing
    Private mAutoPeriodResults As pmData.PeriodResult = Nothing
    Private mAutoExcludedSymbols As pmData.SystemGroupPriceRequest() = Nothing

    ''' <summary>
    ''' Assigned in the constructor from TSEngineSessionFactory with the default session ID, and
    ''' used by InitializeTSEngine to load data. WithEvents lets handler methods declared with
    ''' Handles receive the session's events.
    ''' </summary>
    Private WithEvents mAnalysisEngine As ITSEngineSession
    Dim mbSaveIterations As Boolean = False
    Dim mName As String
    Dim mDescription As String

    ''' <summary>
    ''' Starts at Date.MaxValue, and FirstDate returns this field directly, so callers see
    ''' Date.MaxValue until a real first date is stored. mLastDate starts at the opposite extreme,
    ''' Date.MinValue.
    ''' </summary>
    Dim mFirstDate As Date = Date.MaxValue
    Dim mLastDate As Date = Date.MinValue
    Dim mBacktestingRange As pcBacktestHistoryRange 'First and Last dates of Historical Backtest

    Dim mForcePriceLoad As Boolean
    Dim mInitialCapital As Double
    Dim mRiskFreeRate As Double
    Dim mSharpePeriod As pmStruct.Data.PeriodType
    Dim mWFBacktestPeriod As Integer
    Dim mWFTradePeriod As Integer
    Dim mWFObjective As String
    Dim mWFCustomObjectiveID As Integer
    ''' <summary>
    ''' Filled by SetObjectiveFunction when a positive custom objective ID is passed, or when the
    ''' registry names a custom objective component that matches. Otherwise it remains Nothing.
    ''' </summary>
    Dim mWFCustomObjective As pcCustomObjective = Nothing
    Dim mWFPeriod As Integer = 0
    Dim mIsWalkForwardOptimization As Boolean = False
    Private mWFOptimizedParameters As List(Of pmData.PortfolioOptimizationParameter)
    Private mWFOptimizedParametersBarStartDate As Date
    Private mCommissionDesc As String
    Private mSlippageDesc As String
    Private mTradeSizeDesc As String
    Private mExcludedInstrumentDesc As String
    Private mConstraintDesc As String() = Nothing
    Private mExchange As pcExchange = Nothing
    Dim mBaseCurrency As String
    Private mCurrencySymbol As String
    Private mCurrencyFormat As String
    Private mCurrencyCulture As CultureInfo
    ''' <summary>
    ''' Stays -1 until PortfolioID is assigned.
    ''' </summary>
    Private mPortfolioId As Integer = -1
    Private mInstruments As List(Of pcInstrument)
    Dim mRollRates As pcExchangeRoll = Nothing

    Private mMissingSymbols As List(Of UInt32) = Nothing
    Private mPortfolioSysGrpAllocation As pmData.SystemGroupAllocationRecord() = Nothing
    Private mTrades As pcTrades
    Private mEquity As pcEquity
    Private mPositions As pcPositions
    ''' <summary>
    ''' Created with the object, so OpenOrders returns a list, not Nothing, from construction on.
    ''' </summary>
    Private mPortfolioOpenOrders As New List(Of pmData.PortfolioOpenOrder)
    Private mSysGrpIDs As Integer() = Nothing
    Private mGroups As List(Of pcGroup)
    Private mIntradayTrading As Boolean = False
    Private mUsesHistoricalPositions As Boolean = False
    Private mRequireBreakThruForTrigger As Boolean = False
    Private mForceReversal As Boolean = True

    Private mCurrentStrategy As String = ""
    Private mCurrentSymbol As String = ""
    Private mCurrentBar As Integer = 0
    Private mBarCount As Integer = 0
    Private mBarDates() As Date = Nothing
    Private mLastPriceBarDate As Date = Nothing
    Dim mPortfolioDSP As dspPortfolio = Nothing

    Private mExecutionID As Integer
    Private mAnalysisID As Integer
    Private mAnalysisName As String
    Dim mTradeCount As Integer = 0
    Dim mTradeExitCount As Integer = 0

    ''' <summary>
    ''' Defaults to True until SaveOptimizationSummaryOnly is set to False.
    ''' </summary>
    Private mSaveOptimizationSummaryOnly As Boolean = True
    ''' <summary>
    ''' Defaults to 1, which matches the default number of walk-forward iterations documented on
    ''' PortfolioIterations.
    ''' </summary>
    Private mPortfolioIterations As Integer = 1

    Private mOptimizationParameters As List(Of pmData.PortfolioOptimizationParameter)
    Private mInitialOptimizationParameters As List(Of pmData.PortfolioOptimizationParameter)
    Private mCurrentParameterSet As Integer = 1
    Dim mMode As pmData.enumTradingMode = 0
    Dim mAdjustBarsToStartDate As Boolean = False

    ' Backtest Cancellation Variables
    Dim bUserCancelled As Boolean = False
    Dim bCancelRunning As Boolean = False
    Dim mCancelMessage As String = ""

    Private bEnableTrace As Boolean = False
    Private bEnablePortStopTrace As Boolean = False
    Private bEnableActionTrace As Boolean = False

    Private mDebugActionDate As Date = Nothing
    Private mDebugActionEndDate As Date = Nothing

    'Public variables to log the time for each bar process
    Public iBarInstCount As Integer = 0
    ''' <summary>
    ''' A VB array declared with upper bound 4 has five elements, indexes 0 through 4.
    ''' </summary>
    Public bElapsedTime(4) As Long
    Public bElapsedBars As Integer = 0
    Public mProcessedBars As Integer = 0
    Public mPctInstAvailable As Double = 1.0
    Public mPortfolioVars() As pmInterface.pmExData.exVariableValue

    Private mTraceLogMM As New Collections.ArrayList
    Private mTraceLogConst As New Collections.ArrayList
    Private mTraceLogRank As New Collections.ArrayList
    Private mTraceLogPS As New Collections.ArrayList


    Public ReportOrders As New Collections.ArrayList
    Friend WithEvents result As pcResults = Nothing
    Public actionTotalCount As Integer = 0
    Private Const TRACELOG_CHUNK_SIZE As Integer = 1000
    Private mPortfolioStopTradingBlock As Boolean = False
    Private mPortStops As List(Of pcPortfolioStop)
    Private mPSLog As PortfolioStopLog = Nothing

    Private mStockRoundingMethod As pmData.RoundingMethod = Nothing
    Private mStockRoundedQty As Integer = 0
    Private mFuturesRoundingMethod As pmData.RoundingMethod = Nothing
    Private mFuturesRoundedQty As Integer = 0
    Private mCurrenciesRoundingMethod As pmData.RoundingMethod = Nothing
    Private mCurrenciesRoundedQty As Integer = 0

    ''' <summary>
    ''' Rebuilt on each InitializeTSEngine call. Both of its catch blocks set it back to Nothing, so
    ''' after a failed load it holds no partly built groups.
    ''' </summary>
    Dim mPortfolioProperties As CPortfolioProperties = Nothing
    Dim mtsSG As List(Of CStrategyGroup) = Nothing
    ''' <summary>
    ''' InitializeTSEngine resets this to False and then sets it True if at least one registered
    ''' group has PortfolioObjectsEnabled.
    ''' </summary>
    Dim mEnablePortfolioObject As Boolean = False
    ''' <summary>
    ''' A new dictionary is created on each InitializeTSEngine call, so entries from an earlier
    ''' initialization are dropped.
    ''' </summary>
    Dim mGrpBarEndProcessed As Dictionary(Of Integer, Date) = Nothing
    Dim mPortStopExitList As New List(Of UInt32)
    Dim mNextTradePeriod As Date = Nothing
    Dim mWFBlockSignals As Boolean = False


    ''' <summary>
    ''' Does not load any data. The engine session is only fetched here, and loading happens later
    ''' in InitializeTSEngine. The backtest log is cleared only when the run is not a walk-forward
    ''' optimization, so a walk-forward run keeps the existing log contents.
    ''' </summary>
    Public Sub New(thePortfolioDSP As dspPortfolio, _
                bWalkForwardOptimization As Boolean, _
                traceEnabled As Boolean, _
                tracePortStopEnabled As Boolean, _
                ActionTraceEnabled As Boolean, _
                AppVersion As String, _
                adjustBarsToStartDate As Boolean, _
                csRec As pmData.InstrumentCommissionSlippageDefaultRecord1(), _
                qtqRec As pmData.InstrumentDefaultQuantityRecord)

        mAnalysisEngine = TSEngineSessionFactory.Instance.GetSession(AnalysisEngineMgr.AESessionIDDefault)
        mPortfolioDSP = thePortfolioDSP
        mIsWalkForwardOptimization = bWalkForwardOptimization
        bEnableTrace = traceEnabled
        bEnablePortStopTrace = tracePortStopEnabled
        bEnableActionTrace = ActionTraceEnabled

        mAdjustBarsToStartDate = adjustBarsToStartDate

        mDescription = String.Empty
        mName = String.Empty

        mWFBacktestPeriod = 0

        ProgressReporterOperationDetail = Nothing

        ClearTraceLog()

        If mIsWalkForwardOptimization = False Then
            ClearBacktestLog()
        End If

    End Sub
    Public ReadOnly Property AnalysisEngineSession As ITSEngineSession
        Get
            Return mAnalysisEngine
        End Get
    End Property
    ''' <summary>
    ''' Unique ID for this Portfolio
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PortfolioID() As Integer
        Get
            Return mPortfolioId
        End Get
        Set(ByVal Value As Integer)
            mPortfolioId = Value
        End Set
    End Property

    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            mName = value
        End Set
    End Property

    ''' <summary>
    ''' Is the description entered by the user concerning this particular execution of the Portfolio backtest or optimization.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ExecutionDescription() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            mDescription = value
        End Set
    End Property

    Public Property ExecutionID() As Integer
        Get
            Return mExecutionID
        End Get
        Set(ByVal Value As Integer)
            mExecutionID = Value
        End Set
    End Property

    ''' <summary>
    ''' The base currency used when correlating instruments with different base currencies in the Portfolio
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BaseCurrency() As String
        Get
            Return mBaseCurrency
        End Get
        Set(ByVal Value As String)
            mBaseCurrency = Value
        End Set
    End Property

    Public Property CurrencySymbol() As String
        Get
            Return mCurrencySymbol
        End Get
        Set(ByVal Value As String)
            mCurrencySymbol = Value
        End Set
    End Property

    Public Property CurrencyFormat() As String
        Get
            Return mCurrencyFormat
        End Get
        Set(ByVal Value As String)
            mCurrencyFormat = Value
        End Set
    End Property

    Public Property CurrencyCulture() As CultureInfo
        Get
            Return mCurrencyCulture
        End Get
        Set(ByVal Value As CultureInfo)
            mCurrencyCulture = Value
        End Set
    End Property

    Public Property InitialCapital() As Double
        Get
            Return mInitialCapital
        End Get
        Set(ByVal Value As Double)
            mInitialCapital = Value
        End Set
    End Property

    Public Property SharpePeriod() As pmStruct.Data.PeriodType
        Get
            Return mSharpePeriod
        End Get
        Set(ByVal Value As pmStruct.Data.PeriodType)
            mSharpePeriod = Value
        End Set
    End Property

    Public Property RiskFreeRateAnnual() As Double
        Get
            Return mRiskFreeRate
        End Get
        Set(ByVal Value As Double)
            mRiskFreeRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Is the number of iterations that are run for a walkforward optimization (default value is 1).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PortfolioIterations() As Integer
        Get
            Return mPortfolioIterations
        End Get
        Set(ByVal Value As Integer)
            mPortfolioIterations = Value
        End Set
    End Property

    Public Property IntradayTrading() As Boolean
        Get
            Return mIntradayTrading
        End Get
        Set(ByVal Value As Boolean)
            mIntradayTrading = Value
        End Set
    End Property

    Public Property ExcludedInstrumentsDesc() As String
        Get
            Return mExcludedInstrumentDesc
        End Get
        Set(ByVal Value As String)
            mExcludedInstrumentDesc = Value
        End Set
    End Property

    Public Property SaveOptimizationSummaryOnly() As Boolean
        Get
            Return mSaveOptimizationSummaryOnly
        End Get
        Set(ByVal value As Boolean)
            mSaveOptimizationSummaryOnly = value
        End Set
    End Property

    ''' <summary>
    ''' A collection of Portfolio Stops that are considered during every bar processing cycle. 
    ''' If a valid stop is found with its trigger reached, the Portfolio manager issues exit signals on all positions that have equivalent opposite positions as the Portfolio Stops.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PortfolioStops() As List(Of pcPortfolioStop)
        Get
            Return mPortStops
        End Get
        Set(ByVal Value As List(Of pcPortfolioStop))
            mPortStops = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the target's stops to Nothing first, so the target ends with Nothing when this
    ''' portfolio has no stop list or an empty one. Otherwise the target gets a new list of Clone()
    ''' results, so adding to or removing from either list does not affect the other.
    ''' </summary>
    Private Sub CopyStopsTo(ByRef thePortfolio As pcPortfolio)

        thePortfolio.PortfolioStops = Nothing

        If Me.PortfolioStops IsNot Nothing Then
            If Me.PortfolioStops.Count > 0 Then
                Dim copiedStops As New List(Of pcPortfolioStop)
                For Each thePortStop In Me.PortfolioStops
                    copiedStops.Add(thePortStop.Clone())
                Next
                thePortfolio.PortfolioStops = copiedStops
            End If
        End If
    End Sub

    ''' <summary>
    ''' The collection of instruments that are going to be used as the Portfolio universe during the backtest or optimization.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Instruments() As List(Of pcInstrument)
        Get
            Return mInstruments
        End Get
        Set(ByVal Value As List(Of pcInstrument))
            mInstruments = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the target's instruments to Nothing and, when this portfolio has any, gives it a new
    ''' list built with the pcInstrument copy constructor. An empty source leaves the target with
    ''' Nothing rather than an empty list. Count is read without a Nothing check, so Instruments
    ''' must be assigned before this is called.
    ''' </summary>
    Private Sub CopyInstrumentsTo(ByRef thePortfolio As pcPortfolio)

        thePortfolio.Instruments = Nothing

        If Me.Instruments.Count > 0 Then
            Dim copiedInstrumentList As New List(Of pcInstrument)
            For Each CurInst In Me.Instruments
                copiedInstrumentList.Add(New pcInstrument(CurInst))
            Next
            thePortfolio.Instruments = copiedInstrumentList
        End If

    End Sub

    ''' <summary>
    ''' Is the collection of Strategy Groups that are used to build the Portfolio. 
    ''' Each Strategy Group contains a collection of Strategy Instances that funnel their signals to Portfolio Manager which then determines the number of entries and exits that are fired.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StrategyGroups() As List(Of pcGroup)
        Get
            Return mGroups
        End Get
        Set(ByVal Value As List(Of pcGroup))
            mGroups = Value
        End Set
    End Property

    Public Property InitialOptimizationParameters() As List(Of pmData.PortfolioOptimizationParameter)
        Get
            Return mInitialOptimizationParameters
        End Get
        Set(ByVal value As List(Of pmData.PortfolioOptimizationParameter))
            mInitialOptimizationParameters = value
        End Set
    End Property

    ''' <summary>
    ''' Is a collection of exchange rates that are used to convert all transactions to a base currency when the Portfolio contains instruments with different base currencies.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ExchangeRates() As pcExchange
        Get
            Return mExchange
        End Get
        Set(ByVal Value As pcExchange)
            mExchange = Value
        End Set
    End Property
    Public Property RollRates() As pcExchangeRoll
        Get
            Return mRollRates
        End Get
        Set(ByVal Value As pcExchangeRoll)
            mRollRates = Value
        End Set
    End Property

    Public Property TradeCount() As Integer
        Get
            Return mTradeCount
        End Get
        Set(ByVal Value As Integer)
            mTradeCount = Value
        End Set
    End Property

    Public Property TradeExitCount() As Integer
        Get
            Return mTradeExitCount
        End Get
        Set(ByVal Value As Integer)
            mTradeExitCount = Value
        End Set
    End Property

    Public ReadOnly Property BarCount() As Integer
        Get
            Return mBarCount
        End Get
    End Property

    ''' <summary>
    ''' Used to set whether trace is enabled for the current backtest
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TraceEnabled() As Boolean
        Get
            Return bEnableTrace
        End Get
        Set(ByVal Value As Boolean)
            bEnableTrace = Value
        End Set
    End Property

    ''' <summary>
    ''' Built lazily: the first read calls GetPortfolioConstraintDesc and caches the array, and
    ''' later reads return that cached array even if the constraints change afterwards.
    ''' </summary>
    Public ReadOnly Property ConstraintDesc() As String()
        Get
            If mConstraintDesc Is Nothing Then
                mConstraintDesc = GetPortfolioConstraintDesc()
            End If
            Return mConstraintDesc
        End Get
    End Property

    Public Property UsesHistoricalPositions() As Boolean
        Get
            Return mUsesHistoricalPositions
        End Get
        Set(ByVal Value As Boolean)
            mUsesHistoricalPositions = Value
        End Set
    End Property

    Public ReadOnly Property RequireBreakThruForTrigger() As Boolean
        Get
            Return mRequireBreakThruForTrigger
        End Get
    End Property

    Public Property WFBacktestPeriod() As Integer
        Get
            Return mWFBacktestPeriod
        End Get
        Set(ByVal Value As Integer)
            mWFBacktestPeriod = Value
        End Set
    End Property

    Public Property WFTradePeriod() As Integer
        Get
            Return mWFTradePeriod
        End Get
        Set(ByVal Value As Integer)
            mWFTradePeriod = Value
        End Set
    End Property

    Public Property WFObjective() As String
        Get
            Return mWFObjective
        End Get
        Set(ByVal Value As String)
            mWFObjective = Value
        End Set
    End Property

    Public ReadOnly Property CommissionDesc() As String
        Get
            Return mCommissionDesc
        End Get
    End Property

    Public ReadOnly Property SlippageDesc() As String
        Get
            Return mSlippageDesc
        End Get
    End Property

    Public ReadOnly Property TradeSizeDesc() As String
        Get
            Return mTradeSizeDesc
        End Get
    End Property

    Public ReadOnly Property ExcludedInstrumentDesc() As String
        Get
            Return mExcludedInstrumentDesc
        End Get
    End Property

    Public ReadOnly Property PortfolioStopTradingBlocked() As Boolean
        Get
            Return mPortfolioStopTradingBlock
        End Get
    End Property
    Public ReadOnly Property AnalysisID() As Integer
        Get
            Return mAnalysisID
        End Get
    End Property

    Public ReadOnly Property FirstDate() As Date
        Get
            Return mFirstDate
        End Get
    End Property

    ''' <summary>
    ''' InitializeTSEngine reads this flag when the engine throws during loading, and uses it to
    ''' report a user cancellation instead of an engine error.
    ''' </summary>
    Public Property UserCancelled() As Boolean
        Get
            Return bUserCancelled
        End Get
        Set(newValue As Boolean)
            bUserCancelled = newValue
        End Set
    End Property

    ' Expanding Porfolio object to use in Client Site (Pre-trade analytics)
    Public ReadOnly Property BlockSignalsForWFInitialization() As Boolean
        Get
            Return mWFBlockSignals
        End Get
    End Property

    ''' <summary>
    ''' True only when a stop list exists and holds at least one stop. AndAlso short-circuits, so
    ''' Count is never read on a Nothing list.
    ''' </summary>
    Public Function IsPortStopsEnabled() As Boolean
        Return (Not IsNothing(mPortStops) AndAlso mPortStops.Count > 0)
    End Function

    Public ReadOnly Property MissingSymbols() As List(Of UInt32)
        Get
            Return mMissingSymbols
        End Get
    End Property


    ' Access Portfolio Level Equity and Trades outside of Portfolio object
    Public ReadOnly Property Equity() As pcEquity
        Get
            Return mEquity
        End Get
    End Property

    Public ReadOnly Property Trades() As pcTrades
        Get
            Return mTrades
        End Get
    End Property

    Public ReadOnly Property Positions() As pcPositions
        Get
            Return mPositions
        End Get
    End Property

    Public ReadOnly Property OpenOrders() As List(Of pmData.PortfolioOpenOrder)
        Get
            Return mPortfolioOpenOrders
        End Get
    End Property

    ''' <summary>
    ''' First and Last Bar date that data will be received for the current backtest range
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BacktestingRange() As pcBacktestHistoryRange
        Get
            Return mBacktestingRange
        End Get
        Set(ByVal Value As pcBacktestHistoryRange)
            mBacktestingRange = Value
        End Set
    End Property

    '   Called before preloading all of the bars from disk 
    '   
    Public Sub InitializeExecution()

        ' The optimization parameter sets are created first, before any debug log handling.
        CreatePortfolioOptimizationParameterSets()

        ' With debug logs on, the portfolio stop and constraint log files are deleted so the new
        ' run's entries are not appended to a previous run's files.
        If pmDataSetProviders.dspLogCfg.DebugLogsEnabled Then
            pmFileOperations.SafeDeleteFile(dspLogCfg.PortfolioStopLog)
            pmFileOperations.SafeDeleteFile(dspLogCfg.ConstraintLog)
        End If

    End Sub

    ''' <summary>
    ''' Switches the run into genetic mode and copies population, selection and run limits before
    ''' resolving the objective. SetObjectiveFunction may then replace the objective text with a
    ''' custom objective's name.
    ''' </summary>
    Public Sub SetGAControl(ByRef wfparams As pcGeneticOptParams)

        mIsGeneticAlgorithmMode = True
        mPopSize = wfparams.InitSize
        mSelectionSize = wfparams.OptSize
        mMaxRuns = wfparams.MaxRuns

        SetObjectiveFunction(wfparams.Objective, wfparams.CustomerObjectiveID)

    End Sub

    ''' <summary>
    ''' A positive iCustObjID wins: the custom objective is loaded by ID and its Name replaces
    ''' sObjective. With an ID of 0 or less, the registry name is tried. If that is empty too,
    ''' mWFObjective keeps the sObjective passed in. The custom objective is built with the
    ''' mExecutionID current at call time, so ExecutionID should be assigned before this runs.
    ''' </summary>
    Private Sub SetObjectiveFunction(ByRef sObjective As String, ByVal iCustObjID As Integer)
        mWFObjective = sObjective
        mWFCustomObjectiveID = iCustObjID
        If mWFCustomObjectiveID > 0 Then
            mWFCustomObjective = New pcCustomObjective(mWFCustomObjectiveID, mExecutionID)
            mWFObjective = mWFCustomObjective.Name
        Else
            ' The registry name is upper-cased and compared with each upper-cased ComponentName,
            ' so the match ignores case. For example, a stored "sharpe" matches a component
            ' "Sharpe". The loop does not stop at a match, so if several rows match, the last one
            ' sets the ID and name.
            Dim sCustomObjectiveName As String = GetRegistryCustomObjectiveName().ToUpper()
            If sCustomObjectiveName <> "" Then
                Dim dsComponents As DataSet = New dspStrategy().ComponentsByType(pmData.enumComponentType.CustomObjective)
                For Each refRow As DataRow In dsComponents.Tables(0).Rows
                    Dim sName As String = CStr(refRow("ComponentName")).ToUpper()
                    If sCustomObjectiveName = sName Then
                        mWFCustomObjectiveID = CInt(refRow("ComponentID"))
                        mWFCustomObjective = New pcCustomObjective(mWFCustomObjectiveID, mExecutionID)
                        mWFObjective = mWFCustomObjective.Name
                    End If
                Next
            End If
            'Else use the last Objective function that user selected.
        End If
    End Sub

    ''' <summary>
    ''' Reads the "CustomObjective" registry value, passing an empty default. SetObjectiveFunction
    ''' treats an empty result as having no registry override.
    ''' </summary>
    Private Function GetRegistryCustomObjectiveName() As String
        Return dspTradeStation.GetRegistryString("CustomObjective", "")
    End Function

    ''' <summary>
    ''' Must run after mGroups is set: each group fills a new CStrategyGroup through its own
    ''' InitializeTSEngine. The whole set is then handed to LoadData in one call, so groups are only
    ''' registered, never loaded one by one.
    ''' </summary>
    Private Sub InitializeTSEngine()
        ' Start creating portfolio tsgroup objects

        mPortfolioProperties = New CPortfolioProperties
        mGrpBarEndProcessed = New Dictionary(Of Integer, Date)
        mEnablePortfolioObject = False

        For Each Grp In mGroups

            Dim TSGrp As New CStrategyGroup
            Grp.InitializeTSEngine(AnalysisEngineSession, TSGrp)

            ' Only groups whose TSGrp is not Nothing after initialization are added to the
            ' portfolio properties, can switch on portfolio objects, and have their
            ' money-management debug log cleared.
            If Not TSGrp Is Nothing Then
                mPortfolioProperties.AddStrategyGroup(TSGrp)
                If Grp.PortfolioObjectsEnabled Then
                    mEnablePortfolioObject = True
                End If
                If pmDataSetProviders.dspLogCfg.DebugLogsEnabled Then
                    PexErrorLog.ClearLog(Nothing, dspLogCfg.MoneyManagementLog(False, Grp.Name))
                End If
            End If

        Next

        ' The InternalEngineException handler comes before the general Exception handler;
        ' otherwise the general one would catch engine errors first. Exceptions thrown inside a
        ' Catch block are not caught by the other Catch of the same Try, so the wrapped or
        ' cancellation exception goes straight to the caller.
        Try
            ' Timestamps are written to the backtest log only for non walk-forward runs, which
            ' matches the constructor clearing that log only in the same case.
            If mIsWalkForwardOptimization = False Then PexErrorLog.WriteBTLog("Initializing Engine at " & Now.ToString("yyyy-MM-dd HH:mm:ss"))
            AnalysisEngineSession.LoadData(mPortfolioProperties)
            If mIsWalkForwardOptimization = False Then PexErrorLog.WriteBTLog("Engine Initialized at " & Now.ToString("yyyy-MM-dd HH:mm:ss"))
            If Not IsNothing(mCurrentTask) Then
                mCurrentTask.Current = mCurrentTask.MyMax
                ReportProgress(Nothing)
            End If
            If mIsWalkForwardOptimization = False Then PexErrorLog.WriteBTLog("Prices Loaded at " & Now.ToString("yyyy-MM-dd HH:mm:ss"))
        Catch ex As InternalEngineException

            mPortfolioProperties = Nothing

            ' A user cancellation takes priority over the engine error: the engine message is
            ' dropped and an OperationCanceledException is thrown, so callers can tell a
            ' cancellation apart from a failure.
            If bUserCancelled Then
                WriteBacktestLog(New String() {"The Backtest was cancelled by the user"})
                Throw New System.OperationCanceledException("The Backtest was cancelled by the user")
            Else

                WriteBacktestLog(New String() {"Error Initializing the TradeStation Engine: ", ex.Message})
                ' When the engine exception carries Data entries, a message is built from the
                ' resource text, a new line and FormatException's output. That message is logged
                ' and thrown in a new Exception with the original as InnerException. Without Data,
                ' the bare Throw rethrows the original exception and keeps its stack trace.
                If (ex.Data.Count > 0) Then
                    Dim sb As New System.Text.StringBuilder(pmResources.Properties.Resources.PORTFOLIO_BACKTEST_ERROR_INIT)
                    sb.Append(vbNewLine)
                    sb.Append(FormatException(ex))
                    WriteBacktestLog({sb.ToString})
                    Throw New Exception(sb.ToString, ex)
                Else
                    Throw
                End If
            End If
        Catch ex As Exception
            ' Any other failure also clears the portfolio properties, is written to the general
            ' error log, and is rethrown unchanged.
            mPortfolioProperties = Nothing
            pmError.PexErrorLog.Write(ex)
            Throw
        End Try

    End Sub

    ' Expanding Porfolio object to use in Client Site (Pre-trade analytics)

    Private Function GroupBySecurityId(ByRef uiSecurityGroupID As UInt32) As pcGroup
        ' The group index is the hundreds and thousands digits of the ID. For example, 1234567 Mod
        ' 10000 gives 4567, divided by 100 gives 45.67, and Floor gives 45, so mGroups(45) is
        ' returned. With Option Strict Off, the Double from Floor converts to Integer implicitly.
        ' An index at or beyond mGroups.Count raises ArgumentOutOfRangeException.
        Dim grpIndex As Integer = Math.Floor(Convert.ToInt32(uiSecurityGroupID Mod 10000L) / 100)

        Return mGroups(grpIndex)
    End Function
End Class
