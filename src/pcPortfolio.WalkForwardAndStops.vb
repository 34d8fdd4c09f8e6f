' Runs walk-forward optimization for one backtest window and evaluates portfolio stops bar by bar.
' PerformWalkForwardOptimization gathers each group's symbol bars, builds a simulation copy of
' this portfolio with its instruments, groups, constraints and stops, and blocks while that copy
' runs RunWFOptimizer on a worker task. RunWFOptimizer reads the parameter sets that
' CreatePortfolioOptimizationParameterSets wrote to a binary file, one set per iteration, applies
' each set to constraints, stops, ranking, money management or strategy parameters, backtests it,
' and keeps the set with the highest objective. The parameter file must exist before
' RunWFOptimizer opens it. The stop routines share mPortStops and mPortfolioStopTradingBlock.
Option Strict On
Option Explicit On


Imports System.IO
Imports pmStruct.pmData
Imports pmInterface.pmExData
Imports pmReports.pcRpt
Imports pmResources.Properties
Imports System.Data.SqlClient
Imports pmError.PexErrorLog
Imports ReportSupport
Imports pmGeneticAlgorithm
Imports pmDataSetProviders
Imports rentevik.DataStructures
Imports rentevik.Interfaces
Imports rentevik.PerformanceMetrics


Partial Public Class pcPortfolio
    Implements TSEngineWrapper.IDataProviderPortfolio

#Region "Private Function"

    ''' <summary>
    ''' Returns the best parameter set for the trading period that follows theBacktestingRange. Bars
    ''' are collected from this portfolio's groups before the copy is built, because the copy's
    ''' groups are then handed those bars through SetWFSymbols. Control returns only after the
    ''' copy's whole optimization has finished.
    ''' </summary>
    Private Function PerformWalkForwardOptimization(ByVal theBacktestingRange As pcBacktestHistoryRange, ByVal theProgressReporter As IProgressReporter) As List(Of PortfolioOptimizationParameter)
        ' The logged trading period starts one day after the backtest EndDate, so the optimized
        ' values apply only to bars after the window they were fitted on.
        WriteWFLog("Perform WalkForward Optimization for trading Period beginning: " & theBacktestingRange.EndDate.Date.AddDays(1).ToShortDateString, dspLogCfg.IsEnabledWalkForwardQALogs)
        WriteWFLog("                                           backtesting Period: " & theBacktestingRange.StartDate.ToShortDateString & " to " & theBacktestingRange.EndDate.ToShortDateString, dspLogCfg.IsEnabledWalkForwardQALogs)
        ' Keyed by GroupID. Dictionary.Add throws if two groups in mGroups share a GroupID.
        Dim WFBacktestRun As New Dictionary(Of Integer, List(Of WalkForwardOptimizationSymbolBars))

        For Each grp As pcGroup In mGroups
            WriteWFLog(" *Group: " & grp.GroupID.ToString & " " & grp.Name, dspLogCfg.IsEnabledWalkForwardQALogs)
            Dim WFBacktestRange As List(Of WalkForwardOptimizationSymbolBars) = grp.GetWFSymbolPriceBars(theBacktestingRange.StartDate, theBacktestingRange.EndDate)
            WFBacktestRun.Add(grp.GroupID, WFBacktestRange)
            For k As Integer = 0 To WFBacktestRange.Count - 1
                WriteWFLog("  " & WFBacktestRange(k).SystemGroupIDX.ToString & " " & WFBacktestRange(k).Symbol & " " & WFBacktestRange(k).NumberOfBars.ToString, dspLogCfg.IsEnabledWalkForwardQALogs)
            Next
        Next

        WriteWFLog("Creating out-of-process portfolio", dspLogCfg.IsEnabledWalkForwardQALogs)

        ' The copy always runs in Simulation mode with ExecutionID 0. It takes its settings from
        ' this portfolio but holds its own groups, constraints and stops, so setting optimization
        ' parameters on it leaves this portfolio's components unchanged.
        Dim WFSubPortfolio As New pcPortfolio(Me.mPortfolioDSP, True, False, False, False, String.Empty, False, Nothing, Nothing)
        WFSubPortfolio.mMode = enumTradingMode.Simulation
        WFSubPortfolio.Name = Me.Name
        WFSubPortfolio.ExecutionDescription = Me.ExecutionDescription
        ' This must be set before CopyStrategyGroupsTo, which reads thePortfolio.BacktestingRange
        ' to date every price it adds to the new groups.
        WFSubPortfolio.BacktestingRange = theBacktestingRange
        WFSubPortfolio.PortfolioID = Me.PortfolioID
        WFSubPortfolio.ExecutionID = 0
        WFSubPortfolio.BaseCurrency = Me.BaseCurrency
        WFSubPortfolio.CurrencySymbol = Me.CurrencySymbol
        WFSubPortfolio.CurrencyFormat = Me.CurrencyFormat
        WFSubPortfolio.CurrencyCulture = Me.CurrencyCulture
        WFSubPortfolio.InitialCapital = Me.InitialCapital
        WFSubPortfolio.SharpePeriod = Me.SharpePeriod
        WFSubPortfolio.RiskFreeRateAnnual = Me.RiskFreeRateAnnual
        WFSubPortfolio.IntradayTrading = Me.IntradayTrading
        WFSubPortfolio.ExcludedInstrumentsDesc = Me.ExcludedInstrumentsDesc
        WFSubPortfolio.SaveOptimizationSummaryOnly = False
        WFSubPortfolio.PortfolioIterations = Me.PortfolioIterations
        WFSubPortfolio.InitialOptimizationParameters = Me.InitialOptimizationParameters
        WFSubPortfolio.WFBacktestPeriod = Me.WFBacktestPeriod
        WFSubPortfolio.WFTradePeriod = Me.WFTradePeriod
        WFSubPortfolio.WFObjective = Me.WFObjective
        ' Unlike mMode above, this marks the copy as a walk-forward run.
        WFSubPortfolio.CurrentTradingMode = enumTradingMode.WalkForwardOptimization

        ' Instruments are copied first because CopyStrategyGroupsTo finds each price's instrument
        ' in thePortfolio.Instruments with First, which throws if it is not there.
        CopyInstrumentsTo(WFSubPortfolio)
        CopyStrategyGroupsTo(WFSubPortfolio)

        ' Goes through the Constraints property setter, so the copy's constraint descriptions are
        ' rebuilt.
        CopyConstraintsTo(WFSubPortfolio)
        CopyStopsTo(WFSubPortfolio)

        ' The lookup works because CopyStrategyGroupsTo keeps each source GroupID. A group missing
        ' from WFBacktestRun would raise KeyNotFoundException.
        For Each grp As pcGroup In WFSubPortfolio.StrategyGroups
            grp.SetWFSymbols(WFBacktestRun(grp.GroupID))
        Next

        WFSubPortfolio.ExchangeRates = Me.ExchangeRates
        WFSubPortfolio.RollRates = mRollRates
        ' Exchange and roll rates are assigned before InitializeExecution, so they are in place
        ' when it runs.
        WFSubPortfolio.InitializeExecution()

        WriteWFLog("Portfolio was initialized, kicking off out-of-proc optimization.", dspLogCfg.IsEnabledWalkForwardQALogs)
        ' LongRunning asks the scheduler for a dedicated thread. Wait then blocks this caller
        ' until the run ends. An exception thrown inside RunWFOptimizer comes back out of Wait
        ' wrapped in an AggregateException.
        Dim optimizationTask As Task(Of List(Of PortfolioOptimizationParameter)) = Task.Factory.StartNew(Of List(Of PortfolioOptimizationParameter))(Function() WFSubPortfolio.RunWFOptimizer(theProgressReporter), TaskCreationOptions.LongRunning)
        optimizationTask.Wait()
        Dim theBestOptimizationParameters As List(Of PortfolioOptimizationParameter) = optimizationTask.Result

        WriteWFLog("Portfolio optimization complete, the best set of results:", dspLogCfg.IsEnabledWalkForwardQALogs)
        ' Each value in the logged set is the CurrentValue of the iteration that scored best on
        ' the copy.
        For Each pFilter As PortfolioOptimizationParameter In theBestOptimizationParameters
            WriteWFLog("Name:  " & pFilter.PName & "Value: " & pFilter.CurrentValue, dspLogCfg.IsEnabledWalkForwardQALogs)
        Next
        WriteWFLog("End of dump", dspLogCfg.IsEnabledWalkForwardQALogs)

        Return theBestOptimizationParameters
    End Function
    ''' <summary>
    ''' Replaces thePortfolio's group list with new groups built from this portfolio's groups. Each
    ''' new group keeps the source GroupID and list position, gets money management id 1, uses the
    ''' money management parameters (Nothing when the source has no component), and passes
    ''' Date.MinValue for both dates. All source strategies are added to it as built-in strategies.
    ''' </summary>
    Private Sub CopyStrategyGroupsTo(ByVal thePortfolio As pcPortfolio)
        'copy each built-in group in this portfolio to the other
        Dim lGroups As New List(Of pcGroup)
        For iGroup As Integer = 0 To mGroups.Count - 1
            Dim srcGroup As pcGroup = mGroups.Item(iGroup)
            Dim iGroupID As Integer = mGroups.Item(iGroup).GroupID
            Dim rank As RankingStrategy = srcGroup.GroupRankingStrategy
            ' A group without a money management component passes Nothing here instead of an empty
            ' list.
            Dim dbParams As List(Of pcParameter) = If(IsNothing(srcGroup.MonentMgmtComponent), Nothing, srcGroup.MonentMgmtComponent.MMParameters.ToList)
            Dim mmID As Integer = 1
            Dim desc As String = srcGroup.Name
            Dim destGroup As New pcGroup(thePortfolio, iGroup, iGroupID, desc, srcGroup.DataCompression, srcGroup.IntradayMinutes, srcGroup.BarsRequired, srcGroup.VolumeType, rank, mmID, dbParams, srcGroup.RefDataIndex, srcGroup.AssetType, Date.MinValue, Date.MinValue)
            srcGroup.Name = desc
            With destGroup

                'add the default component priceidx, instr.symbol,startdate, enddate
                Dim listInstruments As New List(Of Integer)
                ' Each source price is re-added against thePortfolio's instrument with the same
                ' InstrumentID, dated to thePortfolio's BacktestingRange rather than to the source
                ' group's dates.
                For Each srcPrice As pcPrice In srcGroup.Prices
                    Dim price As pcPrice = srcPrice
                    Dim instrId As Integer = price.InstrumentID
                    Dim instr As pcInstrument = thePortfolio.Instruments.First(Function(i) i.InstrumentID = instrId)
                    destGroup.AddSysGroupPrice(srcPrice.PriceID, instr, thePortfolio.BacktestingRange.StartDate, thePortfolio.BacktestingRange.EndDate, True)
                    listInstruments.Add(srcPrice.PriceID)
                Next

                ' TradingInstruments holds PriceIDs, not InstrumentIDs. For example, prices 7 and
                ' 9 on instrument 3 give {7, 9}.
                destGroup.TradingInstruments = listInstruments.ToArray

                ' Ranking prices are set up only after all prices and TradingInstruments are in
                ' place on the new group.
                If destGroup.RankingEnabled Then
                    destGroup.InitializeGroupRankingPrices()
                End If

                'process the Group Sessions
                destGroup.Sessions = srcGroup.Sessions

                'add each strategy in the group as a built-in strategy
                For Each s As pcStrategy In srcGroup.Strategies
                    ' The strategy type is always BuiltinStrategy here, whatever type the source
                    ' strategy had. Name, id, version, DLL name and class, and parameters come
                    ' across unchanged.
                    destGroup.AddStrategy(s.StrategyName, s.StrategyId, enumStrategyType.BuiltinStrategy.ToString, s.Version, s.DLLName, s.DLLClass, s.Parameters)
                Next

            End With
            lGroups.Add(destGroup)
        Next
        ' The old group list of thePortfolio is dropped as a whole, not merged with the new one.
        thePortfolio.mGroups = lGroups
    End Sub

    ''' <summary>
    ''' Random.Next(1, maxVal) excludes its upper bound, so maxVal 5 yields 1 to 4 and maxVal 1
    ''' yields 1. A maxVal below 1 raises ArgumentOutOfRangeException. maxVal is never changed,
    ''' although it is passed ByRef.
    ''' </summary>
    Private Function GetRandomNumberFromOne(ByRef maxVal As Integer) As Integer
        Return New Random().Next(1, maxVal)
    End Function

#End Region

#Region "Private Sub"

#End Region

#Region "Friend Function"

    ''' <summary>
    ''' Backtests every parameter set in turn and returns the one with the highest walk-forward
    ''' objective. While it runs, the caller's progress reporter is swapped out and walk-forward
    ''' logging is switched on. If mPortfolioIterations is 0, no backtest runs and an empty list is
    ''' returned.
    ''' </summary>
    Public Function RunWFOptimizer(ByVal theProgressReporter As IProgressReporter) As List(Of PortfolioOptimizationParameter)
        Dim i As Integer
        ' Starting at Double.MinValue means the first iteration's objective replaces it.
        Dim maxVar As Double = Double.MinValue
        Dim bestResults As New List(Of PortfolioOptimizationParameter)
        Dim parameterFileName As String
        Dim parameterFileStream As FileStream = Nothing
        Dim parameterFileReader As BinaryReader = Nothing
        Dim parameterRecordSize As Integer = 0

        ' The portfolio's own reporter is saved here and put back after a normal finish.
        Dim tempProgressReporter As IProgressReporter = mProgressReporter

        mLogWFEvents = True
        mAnalysisID = 0
        mProgressReporter = theProgressReporter
        If Not IsNothing(mProgressReporter) Then
            mProgressReporter.StartReporting()
        End If

        Try

            mPortfolioVars = Nothing

            For Each grp As pcGroup In mGroups
                grp.BacktestInitiated()
            Next

            ' New Date(5000) {} allocates 5001 slots (indexes 0 to 5000) for bar dates, and the
            ' bar count restarts at zero.
            mBarDates = New Date(5000) {}
            mBarCount = 0

            mMainTask = New TaskProgress("WalkForward Parameter Optimization Backtest", CSng(1))

            For i = 1 To mPortfolioIterations
                ' Each iteration gets an equal share of the main task. With 4 iterations each gets
                ' 0.25, split 0.2 / 0.15 / 0.65 across retrieve, load and run, which add up to 1.
                Dim currentIterationTaskWeight As Single = CSng(1 / mPortfolioIterations)

                Dim currentIterationTask As New TaskProgress("Backtest.Iteration" & Convert.ToString(i), currentIterationTaskWeight)
                currentIterationTask.AddSubTask(New TaskProgress(currentIterationTask.Name & ".Retrieve", CSng(0.2)))
                currentIterationTask.AddSubTask(New TaskProgress(currentIterationTask.Name & ".Load", CSng(0.15)))
                ' The Run subtask measures progress in days from the backtest start to its end, so
                ' mCurrentTask.Current can follow the bar date.
                currentIterationTask.AddSubTask(New TaskProgress(currentIterationTask.Name & ".Run", dspConverter.ConvertDateToDays(mBacktestingRange.StartDate), dspConverter.ConvertDateToDays(mBacktestingRange.EndDate), CSng(0.65)))
                mMainTask.AddSubTask(currentIterationTask)
            Next

            parameterFileName = ""

            parameterFileStream = Nothing

            parameterFileReader = Nothing

            parameterRecordSize = 0

            parameterFileName = GetParameterFileName()
            ' FileMode.Open requires the file to exist already, as written by
            ' CreatePortfolioOptimizationParameterSets under the same GetParameterFileName. A
            ' missing file goes to the Catch block, which logs the error and rethrows.
            parameterFileStream = New FileStream(parameterFileName, FileMode.Open)
            parameterFileReader = New BinaryReader(parameterFileStream, System.Text.Encoding.UTF8)
            If Not IsNothing(mOptimizationParameters) Then
                ' One record holds one Double per optimization parameter. Marshal.SizeOf(Double)
                ' is 8, so 3 parameters give 24-byte records.
                parameterRecordSize = mOptimizationParameters.Count * System.Runtime.InteropServices.Marshal.SizeOf(GetType(Double))
            End If
            '---------------------------------------------------------------------------------------------------------------
            'When using walk forward optimization, we process the sequence of backtests in the backtestinng range without
            'pausing for a beginning date to start recording the optimization criteria for the filters.
            '---------------------------------------------------------------------------------------------------------------
            WriteWFLog("******************Walk Forward Optimization Run ending on: " & mCurrentBar.ToString, dspLogCfg.IsEnabledWalkForwardQALogs)
            For i = 1 To mPortfolioIterations
                ' The returned analysis id is kept so that DeleteCurrentAnalysis can remove this
                ' iteration's analysis afterwards.
                mAnalysisID = InitializeBacktestEnv(i, mPortfolioIterations, mAnalysisName, True)

                ' The record size and iteration number i are what LoadCurrentParamenterSet is
                ' given to pick this iteration's set from the file.
                LoadCurrentParamenterSet(parameterFileStream, parameterFileReader, parameterRecordSize, i)

                ' Pushes every loaded value into the matching constraint, stop, ranking, money
                ' management or strategy parameter before the engine is set up.
                For p As Integer = 0 To mOptimizationParameters.Count - 1
                    SetPortfolioOptimizationParameterValue(mOptimizationParameters.Item(p))
                Next

                Dim isXY As String
                isXY = String.Format("Backtest.Iteration{0}", i)

                ' fetch convenient links
                mCurrentTask = mMainTask.GetSubTask(isXY & ".Retrieve")
                mCurrentTask.Current = 0

                ' report initial progress
                ReportProgress(String.Format(Resources.STR_BTSTATUS_INITIALIZING_ITERATION, i))

                ' Initialize engine
                InitializeTSEngine()
                WriteWFLog("**************************************", dspLogCfg.IsEnabledWalkForwardQALogs)

                ' iteration loading prices
                mCurrentTask = mMainTask.GetSubTask(isXY & ".Load")
                ReportProgress(String.Format(Resources.STR_BTSTATUS_LOADING_PRICES_ITERATION, i))

                ' Initialize prices
                ' force reload of price bars (needed when looping with WalkForward Optimization)
                If i = 1 Then
                    ' Prices are fully loaded only on the first iteration. Later iterations reset
                    ' the existing bars so each backtest starts from the first bar again.
                    LoadPrices()
                Else
                    ResetPriceBars()
                End If

                ' iteration running backtest
                mCurrentTask = mMainTask.GetSubTask(isXY & ".Run")
                ' Progress starts at the backtest start date (MyMin) for this iteration's run.
                mCurrentTask.Current = mCurrentTask.MyMin
                ReportProgress(String.Format(Resources.STR_BTSTATUS_EXECUTING_ITERATION, i))

                ' Each portfolio has its own engine session, so the iteration runs on this one.
                AnalysisEngineSession.RunAll(Me)
                ' The equity is finalized before scoring, and the trade list is then cleared so
                ' trades do not carry over into the next iteration.
                Equity.FinalizeEquity()
                Trades.ClearTrades()

                ' Scored by the walk-forward objective; the first best set is kept.
                result = New pcResults(Me, CurrentValueSetString(""))
                Dim objectiveValue As Double = getQuickResult(GAObjectiveType(mWFObjective))
                WriteWFLog("Iteration " & i.ToString & " " & ParameterSetAsString(mOptimizationParameters) & "objective " & objectiveValue.ToString, dspLogCfg.IsEnabledWalkForwardQALogs)
                ' The comparison is strict, so a later set with an equal objective does not
                ' replace an earlier one.
                If objectiveValue > maxVar Then
                    maxVar = objectiveValue
                    ' A new list is built from the current parameters and held as the best set so
                    ' far.
                    bestResults = New List(Of PortfolioOptimizationParameter)(mOptimizationParameters)
                End If
                ' Each iteration's analysis is removed after it is scored, so only the returned
                ' parameter set outlives the loop.
                DeleteCurrentAnalysis()
            Next i

            ' EndReporting is reached only when every iteration completes.
            If Not IsNothing(mProgressReporter) Then
                mProgressReporter.EndReporting()
            End If
        Catch ex As Exception
            ' On failure the current analysis is removed, the bar and symbol are logged with the
            ' message and stack trace, and the exception is rethrown to the waiting caller.
            DeleteCurrentAnalysis()
            Write("===================================================")
            Write("Error in RunWFOptimizer: Portfolio Maestro Version ")
            Write("                           CurrentBar(" & mCurrentBar & ",)" _
                &
                  "  CurrentSymbol(" & mCurrentSymbol & ")")
            Write("================== Error Message ====================")
            Write(ex.Message)
            Write("================== STACK TRACE ====================")
            Write(ex.StackTrace)
            Write("===================================================")
            Throw
        Finally
            ' The reader and the stream are closed on success and on failure alike.
            If Not parameterFileReader Is Nothing Then
                parameterFileReader.Close()
            End If
            If Not parameterFileStream Is Nothing Then
                parameterFileStream.Close()
            End If
        End Try
        ' These two lines run only after a normal finish. When the Catch rethrows, mLogWFEvents
        ' and mProgressReporter keep their walk-forward values.
        mLogWFEvents = False
        mProgressReporter = tempProgressReporter
        Return bestResults
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Setting the list also rebuilds mConstraintDesc, so the descriptions always match the
    ''' assigned constraints.
    ''' </summary>
    Public Property Constraints() As List(Of pcConstraint)
        Get
            Return mConstraints
        End Get
        Set(ByVal value As List(Of pcConstraint))
            mConstraints = value
            mConstraintDesc = GetPortfolioConstraintDesc()
        End Set
    End Property

#End Region

#Region "Private Properties"

#End Region

#Region "NOT CURRENTLY USED OR CONSIDER OBSOLETE"

    ''' <summary>
    ''' Rebuilds each constraint for thePortfolio through pcConstraintsFactory from its Type, and
    ''' re-adds every parameter's name, type and value. When this portfolio has no constraint list,
    ''' thePortfolio's constraints are left untouched.
    ''' </summary>
    Private Sub CopyConstraintsTo(ByRef thePortfolio As pcPortfolio)
        If Not (Constraints Is Nothing) Then
            Dim newConstraints As New List(Of pcConstraint)
            For Each constraint As pcConstraint In Constraints
                Dim newConstraint As pcConstraint = pcConstraintsFactory.Create(constraint.Type, thePortfolio)
                For Each param As pcParameter In constraint.Parameters
                    newConstraint.AddParameter(param.Name, param.Type, param.Value, "")
                Next
                newConstraints.Add(newConstraint)
            Next
            thePortfolio.Constraints = newConstraints
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing or empty constraint list. Otherwise it returns one description
    ''' per constraint, in list order.
    ''' </summary>
    Private Function GetPortfolioConstraintDesc() As String()
        Dim desc() As String
        desc = Nothing
        Try
            If (mConstraints Is Nothing) OrElse (mConstraints.Count = 0) Then
                Return desc
            Else
                ReDim desc(mConstraints.Count - 1)
                For i As Integer = 0 To mConstraints.Count - 1
                    desc(i) = mConstraints.Item(i).GetConstraintDescription
                Next i
            End If
        Catch ex As Exception
            Throw
        End Try
        Return desc
    End Function

    ''' <summary>
    ''' Linear search returning the first position with the given PositionId, or Nothing when none
    ''' matches.
    ''' </summary>
    Private Function GetCurrentPosition(ByVal p() As pcPositions.Position, ByVal pID As Integer) As pcPositions.Position
        For Each pos As pcPositions.Position In p
            If pos.PositionId = pID Then
                Return pos
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Evaluates the portfolio stops for one bar and reports whether a stop is blocking trading.
    ''' With no stops configured it returns True right after setting the valuation flag. If a stop
    ''' was already blocking, the stops are not reapplied and True is returned. Otherwise the bar's
    ''' equity figures are packed into a record and passed to each stop. The block flag is
    ''' recomputed at the end in every case except the no-stops case.
    ''' </summary>
    Private Function checkPortfolioStops(ByVal portBar As Integer, ByVal barDate As Date, ByVal UseOpenPriceForValuation As Boolean) As Boolean
        Dim bStopTrigered As Boolean = False
        ' This is set before any stop reads a valuation, so open-price or close-price valuation
        ' applies to this bar's stop checks.
        Positions.UseOpenPriceForValuation = UseOpenPriceForValuation

        Dim currentPortfolioBar As pcEquity.EquityBar = Nothing

        If mPortStops Is Nothing Then
            Return True
        Else
            '****************************************************************************
            'Updates status of portfolio trading block only.
            '****************************************************************************
            UpdatePortfolioStopTradingBlock()
            If mPortfolioStopTradingBlock = True Then
                bStopTrigered = True
            Else
                '****************************************************************************************
                'Create exPortfolio record.  Note: Execution details will not be relevant at this stage.
                'We are creating an execPortfolio record that contains contains Portfolio Equity details
                'that will be subsequently used to update the health status of the various portfolio stops.
                'Different portfolio stops will use different portfolio equity values.
                '****************************************************************************************
                Dim currPortEquity As New exPortfolioEquityRecord
                currPortEquity.BarDate = barDate

                ' Equity.Bar(portBar) supplies cash, equity and the open long, short, gross and
                ' profit amounts. Total change and percent change come from separate Equity calls
                ' for the same bar.
                currentPortfolioBar = Equity.Bar(portBar)
                currPortEquity.CashOnHand = currentPortfolioBar.CashOnHand
                currPortEquity.Equity = currentPortfolioBar.Equity
                currPortEquity.TotalEquityChange = Equity.TotalChange(portBar)

                currPortEquity.OpenAmt = currentPortfolioBar.OpenAmt
                currPortEquity.OpenLong = currentPortfolioBar.OpenLong
                currPortEquity.OpenGross = currentPortfolioBar.OpenGross
                currPortEquity.OpenProfit = currentPortfolioBar.OpenProfit
                currPortEquity.OpenShort = currentPortfolioBar.OpenShort

                currPortEquity.TotalEquityPercentChange = Equity.TotalPercentChange(portBar)
                currPortEquity.CurrentTradingStatus = exPortfolioTradingStatus.ActiveTrading

                Try

                    '****************************************************************************************
                    'Based on new portfolio equity record, update state of all portfolio stops.  For those
                    'portfolio stops that have been economically triggered, set the exentID for each open
                    'position within every system group on the portfolio.  Create pcEvents on each open
                    'portfolio position indicating that the portfolio stop enacted that triggered.
                    '****************************************************************************************
                    bStopTrigered = ProcessCurrentBarPortfolioStops(currPortEquity, UseOpenPriceForValuation)
                    ' The event-list entry is written only when a stop fired and debug logs are
                    ' on. It holds a label, the date and the HHmm time.
                    If bStopTrigered AndAlso dspLogCfg.DebugLogsEnabled Then
                        Dim lInterestReinvestList As New List(Of String)
                        lInterestReinvestList.Clear()
                        lInterestReinvestList.Add("Portfolio Stop")
                        lInterestReinvestList.Add(barDate.ToString("MM/dd/yyyy"))
                        lInterestReinvestList.Add(barDate.ToString("HHmm"))
                        lInterestReinvestList.Add("************** Portfolio Stop Enacted *********************")
                        WriteTabbedData(lInterestReinvestList, "EventList.txt")
                    End If
                Catch ex As Exception
                    Write("pcPortoflio.checkPortfolioStops - Error: " & ex.Message)
                    Throw ex
                End Try
            End If

            '**********************************************************************************************
            'Now that the next bar processing is complete...
            'Reset the system group block trading status for the next bar.  It is possible that the execution
            'of the next bar trade does not result in a trade.
            '**********************************************************************************************
            UpdatePortfolioStopTradingBlock()
            '----------------------------------------------------------------------------------------------
            Return bStopTrigered
        End If

    End Function
    ''' <summary>
    ''' Starts a new bar on every stop. Whenever a stop reports the first bar of its period, the
    ''' exit list is replaced with a new empty one. This can happen more than once in one call, and
    ''' each time gives a fresh list.
    ''' </summary>
    Private Sub InitializePortfolioStopNewBar(ByVal d As Date)
        If mPortStops IsNot Nothing Then
            For Each stop1 As pcPortfolioStop In mPortStops
                stop1.initializeBar(d)
                If stop1.FirstBarOfPeriod = True Then
                    mPortStopExitList = New List(Of UInteger)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The block flag is True if any stop's BlockTrading is True. With no stops the flag keeps its
    ''' previous value.
    ''' </summary>
    Private Sub UpdatePortfolioStopTradingBlock()
        If mPortStops IsNot Nothing Then
            mPortfolioStopTradingBlock = False
            For Each stop1 As pcPortfolioStop In mPortStops
                If stop1.BlockTrading = True Then
                    mPortfolioStopTradingBlock = True
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies only the stops that are not already blocking, in list order. The first stop that
    ''' starts blocking is logged to the trace and ends the loop, so any later stops are not applied
    ''' on this bar. mPortStops must not be Nothing here, which checkPortfolioStops ensures.
    ''' </summary>
    Private Function ProcessCurrentBarPortfolioStops(ByVal PortfolioEquity As exPortfolioEquityRecord, ByVal UseOpenPriceForValuation As Boolean) As Boolean
        Dim stopTriggered As Boolean = False
        Dim s As String
        For Each stop1 As pcPortfolioStop In mPortStops
            If stop1.BlockTrading = False Then
                s = stop1.Apply(PortfolioEquity)
                If dspLogCfg.DebugLogsEnabled Then
                    Dim stringList As New List(Of String)
                    stringList.Clear()
                    stringList.Add(CurrentBarDate.ToString("MM/dd/yyyy HHmm"))
                    stringList.Add(stop1.Name)
                    Dim tvalues As exTraceValue() = CType(stop1.TraceValues, exTraceValue())
                    If tvalues IsNot Nothing Then
                        For Each tvar As exTraceValue In tvalues
                            stringList.Add(tvar.VarName & "=")
                            stringList.Add(tvar.VarValue)
                        Next
                        ' The stop log line is written only when the stop returns trace values.
                        WriteTabbedData(stringList, dspLogCfg.PortfolioStopLog)
                    End If
                End If
                If stop1.BlockTrading Then
                    AddTraceLog(CurrentBar, 0, eventAction.PortfolioStops, stop1.Name & " Triggered - " & s)
                    stopTriggered = True
                    Exit For
                End If
            End If
        Next
        Return stopTriggered
    End Function

#End Region


#Region "Walkforward Specific Functionality"


    ''' <summary>
    ''' The sum of each group's MaxInstrumentCount. It is 0 when there are no groups.
    ''' </summary>
    Public ReadOnly Property MaxInstrumentCount() As Integer
        Get
            Dim totalInstrumentCount As Integer = 0
            Dim newGroup As pcGroup

            For Each newGroup In mGroups
                totalInstrumentCount += newGroup.MaxInstrumentCount
            Next
            Return totalInstrumentCount
        End Get
    End Property

    ''' <summary>
    ''' Moves every parameter back to its minimum and iteration 1 and pushes those values into the
    ''' components. The set counter then restarts at 1, so NextParameterSet can be called up to
    ''' mPortfolioIterations - 1 times.
    ''' </summary>
    Private Sub InitializeParameterOptimization()

        If Not IsNothing(mOptimizationParameters) Then
            For i As Integer = 0 To mOptimizationParameters.Count - 1
                ResetOptimizationParameter(i)
            Next
        End If
        mCurrentParameterSet = 1

    End Sub

    ''' <summary>
    ''' Advances to the next set by scanning from the last parameter back to the first and
    ''' incrementing the first one whose CurrentIteration is still below Iterations. For example,
    ''' with A (Iterations 2, at 1) and B (Iterations 3, at 3), B is exhausted, so A is advanced. It
    ''' throws once the counter reaches mPortfolioIterations, or when every parameter is exhausted.
    ''' </summary>
    Private Sub NextParameterSet()
        Dim iterateParameterFound As Boolean = False
        If (mCurrentParameterSet >= mPortfolioIterations) Then
            Throw New pcException("An invalid parameter set was requested when optimizing a portfolio.")
        Else
            ' Increment the deepest "complete" level of portfolio optimization parameters
            For i As Integer = mOptimizationParameters.Count - 1 To 0 Step -1
                If mOptimizationParameters.Item(i).CurrentIteration < mOptimizationParameters.Item(i).Iterations Then
                    Call IncrementOptimizationParameter(i)
                    iterateParameterFound = True
                    Exit For
                End If
            Next i

            If Not iterateParameterFound Then
                Throw New pcException("An invalid request was made to increment a parameter when optimizing a portfolio.")
            End If

            mCurrentParameterSet += 1
        End If
    End Sub

    ''' <summary>
    ''' Builds the initial parameters and writes mPortfolioIterations sets to a fresh parameter
    ''' file. Set 1 is all minimums, and each later set comes from one NextParameterSet call. With 3
    ''' iterations it writes set 1, advances, writes set 2, advances, and writes set 3.
    ''' </summary>
    Private Sub CreatePortfolioOptimizationParameterSets()
        Dim parameterFileName As String = ""
        Dim parameterFileStream As FileStream = Nothing
        Dim parameterFileWriter As BinaryWriter = Nothing
        Dim i As Integer

        mOptimizationParameters = CreateInitialSetOptimizationParameters()

        InitializeParameterOptimization()

        '---------------------------------------------------------------------------------------------------------------
        'Create a set of optimization parameters that will be used to create individuals in the target population
        'Save the sets of optimization parmaeters to a parameter file.  During the portfolio iteration, the output
        'filters will be stored in a filters file  Specifically, for the ith portfolio iteration, only the ith
        'filter will be placed in the output files.
        '---------------------------------------------------------------------------------------------------------------

        Try
            parameterFileName = GetParameterFileName()

            Dim oldParamFile As New FileInfo(parameterFileName)
            ' Any file left from an earlier run is removed before the new one is created.
            If oldParamFile.Exists Then
                oldParamFile.Delete()
            End If

            parameterFileStream = New FileStream(parameterFileName, FileMode.Create)
            parameterFileWriter = New BinaryWriter(parameterFileStream, System.Text.Encoding.UTF8)


            For i = 1 To mPortfolioIterations
                If i > 1 Then
                    Call NextParameterSet()
                End If
                Call SaveCurrentSetOptimizationParameters(parameterFileWriter)

            Next i

        Catch ex As Exception
            Throw ex
        Finally
            ' The writer and the stream are closed and disposed on success and on failure alike.
            If Not parameterFileWriter Is Nothing Then
                parameterFileWriter.Close()
                parameterFileWriter.Dispose()
            End If
            If Not parameterFileStream Is Nothing Then
                parameterFileStream.Close()
                parameterFileStream.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Routes constraint and monitor parameters to portfolio-level components. Every other type,
    ''' such as ranking, money management and strategy parameters, goes to the system groups.
    ''' </summary>
    Private Sub SetPortfolioOptimizationParameterValue(ByRef p As PortfolioOptimizationParameter)
        '****************************************************************************************
        'Function parses the parameter and sets the current value.  In general, the name of the
        'parameter is available along with the targetSystemGroupID and targetStrategyID.  Using
        'these attributes, we can find the appropriate system group and the target parameter
        'using group.SetStrategyParameter()
        '****************************************************************************************
        Dim ft As enumPortfolioParameterType
        ft = p.PortParameterType
        Select Case ft
            Case enumPortfolioParameterType.CONSTRAINT_PARAMETER, enumPortfolioParameterType.MONITOR_PARAMETER
                SetPortfolioParameterValue(p)
            Case Else
                SetSystemGroupParameterValue(p)
        End Select
    End Sub

    Private Sub SetPortfolioParameterValue(ByRef optparm As PortfolioOptimizationParameter)
        Select Case optparm.PortParameterType
            Case enumPortfolioParameterType.CONSTRAINT_PARAMETER
                '------------------------------------------------------------------------------------
                'When an constraint component is selected for optimization, the constraint refers to
                ' 0 - MaxInstrumentsTraded: Maximum instruments that can be traded on the portfolio
                ' 1 - MaxSameDirectionTraded: Maximum instruments in the same direction that can be traded on the portfolio.
                ' 2 - MaxTotalAllocation: Maximum currency InstrumentBasedOpenRisk on a given trade signal.  
                ' 3 - MaxDirectionAllocation: Maximum indiscriminant sum of dollar values for any trade signal.
                ' 4 - MaxOpenAllocation: Maximum number of units for a given signal.
                '------------------------------------------------------------------------------------
                For Each constraint As pcConstraint In mConstraints
                    ' For constraint parameters, SystemGroupStrategyIDX holds the constraint type.
                    ' Only the first constraint of that type is updated. mConstraints must not be
                    ' Nothing here.
                    If constraint.Type = CType(optparm.SystemGroupStrategyIDX, enumConstraintType) Then
                        constraint.SetParameterValue(optparm.PName, optparm.CurrentValue)
                        Exit For
                    End If
                Next constraint
            Case enumPortfolioParameterType.MONITOR_PARAMETER
                '------------------------------------------------------------------------------------
                'When a portfolio stop is selected for optimization, we refer to each applicable 
                'parameter.
                '------------------------------------------------------------------------------------
                For Each stop1 As pcPortfolioStop In mPortStops
                    ' Stops are matched by ComponentID, and only the first match is updated. The
                    ' value is passed as a string through CStr.
                    If stop1.ComponentID = optparm.SystemGroupStrategyIDX Then
                        stop1.UpdateParameter(optparm.PName, CStr(optparm.CurrentValue))
                        Exit For
                    End If
                Next stop1
        End Select
    End Sub

    ''' <summary>
    ''' Every group whose GroupID matches is updated, because the loop does not stop at the first
    ''' match.
    ''' </summary>
    Private Sub SetSystemGroupParameterValue(ByRef optParm As PortfolioOptimizationParameter)
        For Each g As pcGroup In mGroups
            If g.GroupID = optParm.SystemGroupIDX Then
                '-----------------------------------------------------------------------------
                'targetPortfolioID equals the targetStrategyIDX when processing a 
                'system group, non tacted component parameter.
                '-----------------------------------------------------------------------------
                If optParm.PortParameterType = enumPortfolioParameterType.RANKING_PARAMETER Then
                    'Need to loop through each ranking parameter and update only the ones that match the parameter names
                    For Each rParam As pcParameter In g.RankingParameters
                        ' The loop variable is not passed on. Each pass hands the same name and
                        ' value to the group, so an empty ranking list means no call is made.
                        g.SetRankingParameterValue(optParm.PName, optParm.CurrentValue)
                    Next
                ElseIf optParm.PortParameterType = enumPortfolioParameterType.MONEY_MANAGEMENT_PARAMETER Then
                    'Need to loop through each MM parameter and update only the ones that match the parameter names
                    For Each mParam As pcParameter In g.MonentMgmtComponent.MMParameters
                        ' As with ranking, the same name and value go to the group once per money
                        ' management parameter. A group with no money management component raises
                        ' NullReferenceException here.
                        g.SetMoneyManagementParameterValue(optParm.PName, optParm.CurrentValue)
                    Next
                Else
                    Dim strategy As pcStrategy
                    ' The strategy is found by instance id held in SystemGroupStrategyIDX. If none
                    ' matches, the parameter is skipped without an error.
                    strategy = g.StrategyByInstanceId(optParm.SystemGroupStrategyIDX)
                    If Not strategy Is Nothing Then
                        Select Case optParm.PortParameterType
                            Case Else
                                For Each p As pcParameter In strategy.Parameters
                                    ' Names are compared without regard to case, and every
                                    ' matching parameter is set, not just the first one.
                                    If p.Name.ToUpper = optParm.PName.ToUpper Then
                                        p.Value = optParm.CurrentValue
                                    End If
                                Next p
                        End Select
                    End If
                End If
            End If
        Next g
    End Sub

    ''' <summary>
    ''' Copies the entry, resets it, writes it back into the list, and then applies it. For example,
    ''' MinValue 10 gives CurrentValue 10 and CurrentIteration 1.
    ''' </summary>
    Private Sub ResetOptimizationParameter(ByVal optLevel As Integer)
        Dim p As PortfolioOptimizationParameter = mOptimizationParameters.Item(optLevel)
        p.CurrentValue = p.MinValue
        p.CurrentIteration = 1
        mOptimizationParameters.Item(optLevel) = p
        SetPortfolioOptimizationParameterValue(mOptimizationParameters.Item(optLevel))
    End Sub

#End Region

#Region "Notes"

#End Region

#Region "Unreferenced Procedures"


#End Region

End Class
