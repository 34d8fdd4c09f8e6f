' Runs the portfolio backtest for one or more parameter iterations and holds the genetic-algorithm
' settings and events. Before any iteration runs, ProcessBacktest builds a tree of TaskProgress
' nodes. Each iteration then loads its parameter set from a binary parameter file and initializes
' every group, the engine and the prices. It runs the engine, ranks the groups, and saves either
' summary optimization data or full results. The fields mMainTask, mCurrentTask and
' mProgressReporter are repointed during each iteration and cleared in Finally. Engine failures
' are rethrown as BacktestExecutionException or OperationCanceledException, and other errors are
' logged with the current strategy and symbol, then rethrown.
Imports System.Collections.Generic
Imports rentevik.DataStructures
Imports rentevik.Interfaces
Imports pmGeneticAlgorithm
Imports pmImportExport
Imports pmReports
Imports pmStruct.pmData
Imports TSEngineWrapper

Imports pmError.PexErrorLog
Imports pmDataSetProviders
Imports pmResources
Imports System.Runtime.InteropServices
Imports rentevik.DataManagement.TSEngineWrapperExtensions


Partial Public Class pcPortfolio
    Implements IDataProviderPortfolio

#Region "Portfolio Optimization"

    ''' <summary>
    ''' Returns the positive analysis IDs from the saved iterations, in iteration order. The
    ''' parameter file named by GetParameterFileName must already exist, because it is opened with
    ''' FileMode.Open.
    ''' </summary>
    Private Function ProcessBacktest(ByVal theProgressReporter As rentevik.Interfaces.IProgressReporter) As List(Of Int32)
        ' Processes all groups
        Dim theCurrentBarDate As Date
        Dim theFirstBarDate As Date = Date.MinValue
        Dim theLastBarDate As Date = Date.MaxValue
        Dim theCurrentMinimumBarDate As Date = Date.MaxValue
        Dim currentIteration As Integer
        Dim iExecutionIDs As New List(Of Integer)
        Dim maxIterations As Integer
        Dim ValidationPath As Boolean
        ' Passed to the first SaveIterationResults event of each iteration; it falls to 3 when
        ' only optimization summaries are saved.
        Dim OptimizationReportLevel As Integer = 35
        Dim theParamFileStream As System.IO.FileStream = Nothing
        Dim theParamFileReader As System.IO.BinaryReader = Nothing
        Try

            maxIterations = mPortfolioIterations
            currentIteration = 0
            ' Computed before the mode check below, so a real-time or walk-forward run with
            ' mPortfolioIterations above 1 still passes True to the save methods even though it
            ' runs one pass.
            ValidationPath = (maxIterations > 1)

            WriteArgs("Backtest Iterations Requested: ", maxIterations)
            mForcePriceLoad = False

            ' A walk-forward run is one pass; its sub-portfolios run the parameter sets.
            If mMode = enumTradingMode.pmRealTime OrElse mMode = enumTradingMode.WalkForward Then
                ' Real-time runs are also forced to a single pass with full results saved.
                mSaveOptimizationSummaryOnly = False
                maxIterations = 1
            ElseIf maxIterations = 1 And mSaveOptimizationSummaryOnly Then
                mSaveOptimizationSummaryOnly = False
            End If


            If mSaveOptimizationSummaryOnly Then
                OptimizationReportLevel = 3
            End If





            ' Listeners get the iteration count after any reduction to 1.
            RaiseEvent BeginBacktest(maxIterations)
            mProgressReporter = theProgressReporter
            Dim backtestTask As New TaskProgress("Backtest", 1.0F)
            'Indicates that we will be running N backtests.
            'Each backtest should have the progress as "set up portfolio" (aka, figure out what the actual iteration should be), and then 
            'run/save/engine subtasks separately 
            For currentIteration = 1 To maxIterations
                ' Each iteration gets weight 1/maxIterations (4 iterations give 0.25 each), split
                ' into Retrieve 0.15, Load 0.15, Run 0.69 and Save 0.01, which sum to 1.0.
                Dim iterTask As New TaskProgress(String.Format("Backtest.Iteration{0}", currentIteration), 1.0F / maxIterations)
                backtestTask.AddSubTask(iterTask)
                iterTask.AddSubTask(New TaskProgress(iterTask.Name & ".Retrieve", 0.15F))
                iterTask.AddSubTask(New TaskProgress(iterTask.Name & ".Load", 0.15F))
                ' The Run node spans the day numbers of the backtest start and end dates, so run
                ' progress can be set per day rather than as a fraction.
                iterTask.AddSubTask(New TaskProgress(iterTask.Name & ".Run", dspConverter.ConvertDateToDays(BacktestingRange.StartDate), dspConverter.ConvertDateToDays(BacktestingRange.EndDate), 0.69F))
                iterTask.AddSubTask(New TaskProgress(iterTask.Name & ".Save", 0.01F))
            Next

            Dim theTracker As New rentevik.DataManagement.TimeTracker()
            Dim theReportFormatter As New ReportFormatter(tsiCustomization.Instance().UserCulture, tsiCustomization.Instance().UserCulture, tsiCustomization.Instance().USCulture)

            Dim theParamFile As String = ""
            Dim theCurrentParamOffset As Integer = 0
            Dim timeRemainingSpan As TimeSpan
            Dim timeRemainingString As String
            'Finds parameter file path 
            theParamFile = GetParameterFileName()
            ' The stream and reader stay open for all iterations and are closed in Finally, even
            ' when an iteration throws.
            theParamFileStream = New System.IO.FileStream(theParamFile, IO.FileMode.Open)
            theParamFileReader = New System.IO.BinaryReader(theParamFileStream, System.Text.Encoding.UTF8)
            If Not IsNothing(mOptimizationParameters) Then
                ' The offset is the parameter count times the byte size of a Double, for example 3
                ' parameters give 24. It stays 0 when there are no optimization parameters.
                theCurrentParamOffset = (mOptimizationParameters.Count) * Marshal.SizeOf(GetType(Double))
            End If

            'Runs the backtest
            For currentIteration = 1 To maxIterations
                Dim iterName = String.Format("Backtest.Iteration{0}", currentIteration)
                mMainTask = backtestTask


                ' An estimate is shown only once the tracker's RunCount exceeds 2. Remaining
                ' iterations include the current one: with a 2000 ms average at iteration 4 of 10,
                ' that is 7 × 2000 ms, or 14 seconds.
                If maxIterations > 1 AndAlso theTracker.RunCount > 2 Then
                    Dim iterationsRemaining As Int32 = (maxIterations - currentIteration) + 1
                    timeRemainingSpan = TimeSpan.FromMilliseconds(theTracker.GetAverageRunTimeMilliseconds * iterationsRemaining)
                    timeRemainingString = String.Format(pmResources.Properties.Resources.PORTFOLIO_BT_STATUS_ITERATION_TIME_REMAINING, currentIteration, maxIterations, theReportFormatter.Format(timeRemainingSpan))
                Else
                    timeRemainingString = String.Format(pmResources.Properties.Resources.PORTFOLIO_BT_STATUS_ITERATION, currentIteration, maxIterations)
                End If

                ReportProgress(timeRemainingString)


                theTracker.StartRun()

                ' The top-level reporter is saved here and restored after the iteration. For
                ' multi-iteration runs, progress is scoped to this iteration's node and reported
                ' through the operation-detail reporter.
                Dim theBackupReporter = mProgressReporter
                If maxIterations > 1 Then
                    'Setting up the reporter to do a proper operation
                    mMainTask = mMainTask.GetSubTask(iterName)
                    mProgressReporter = mProgressReporterOperationDetail
                    If mProgressReporter IsNot Nothing Then mProgressReporter.StartReporting()

                End If


                ' Resets the bar, strategy and symbol context that the general Catch writes into
                ' the error log.
                mCurrentStrategy = ""
                mCurrentSymbol = ""
                mCurrentBar = 0
                mPortfolioVars = Nothing
                WriteBacktestLog("Begin Backtest Iteration ", currentIteration.ToString, " from ", mBacktestingRange.StartDate.ToShortDateString, " to ", mBacktestingRange.EndDate.ToShortDateString)

                ' Reads this iteration's parameter values from the open file, using the offset
                ' computed above.
                LoadCurrentParamenterSet(theParamFileStream, theParamFileReader, theCurrentParamOffset, currentIteration)
                'Get the minimum Next Bar Date

                'Resetting the next bar date and checking to see if we have optmization parameters that need to init
                theCurrentMinimumBarDate = Date.MaxValue

                For Each currentPortGroup As pcGroup In mGroups


                    ' From the second iteration of a multi-iteration run, the flag is raised only
                    ' while the groups initialize and is cleared again after the loop.
                    If maxIterations > 1 AndAlso currentIteration > 1 Then
                        mForcePriceLoad = True
                    End If




                    currentPortGroup.BacktestInitiated()

                    ' Finds the earliest NextBarDate across all groups; with no groups it stays
                    ' Date.MaxValue.
                    If currentPortGroup.NextBarDate < theCurrentMinimumBarDate Then
                        theCurrentMinimumBarDate = currentPortGroup.NextBarDate
                    End If
                Next


                mForcePriceLoad = False
                ' VB array bounds are inclusive, so this allocates 5001 dates; mBarCount restarts
                ' at 0 for the new iteration.
                mBarDates = New Date(5000) {}
                mBarCount = 0

                ' The returned ID is collected after saving only if it is positive.
                mAnalysisID = InitializeBacktestEnv(currentIteration, maxIterations, mAnalysisName, mIsWalkForwardOptimization)
                Write("pcPortfolio - Initialized Analysis ID = " & Convert.ToString(mAnalysisID))

                ' Retrieve covers engine initialization; its progress restarts at 0 each
                ' iteration.
                mCurrentTask = mMainTask.GetSubTask(iterName & ".Retrieve")
                mCurrentTask.Current = 0

                If currentIteration > 1 Then
                    ReportProgress(String.Format(Properties.Resources.STR_BTSTATUS_INITIALIZING_ITERATION, currentIteration))
                Else
                    ReportProgress(Properties.Resources.DISPLAY_PROGRESS_DOWNLOAD_PRICES)
                End If

                Dim theInitTimer As New DataManagement.TimeTracker
                theInitTimer.StartRun()
                InitializeTSEngine()
                theInitTimer.StopRun()
                Write(String.Format("Initialization portion of backtest ran in {0} seconds", theInitTimer.LastRunMilliseconds / 1000))
                Write("Engine's initialized..")

                mCurrentTask = mMainTask.GetSubTask(iterName & ".Load")
                Dim theLoadPriceTimer As New DataManagement.TimeTracker()
                theLoadPriceTimer.StartRun()
                LoadPrices()
                theLoadPriceTimer.StopRun()
                Write(String.Format("Load Prices portion of backtest ran in {0} seconds", theLoadPriceTimer.LastRunMilliseconds / 1000))
                Write("Prices were Loaded..")

                If mChartingFilesEnabled Then
                    initializeChartingFilesEngine()
                End If

                RaiseEvent BeginIteration2(currentIteration, BacktestingRange.StartDate, BacktestingRange.EndDate)

                ' Run progress starts at the day number of the backtest start date.
                mCurrentTask = mMainTask.GetSubTask(iterName & ".Run")
                mCurrentTask.Current = mCurrentTask.MyMin
                Dim executingMessage = If(maxIterations = 1, pmResources.Properties.Resources.PORTFOLIO_BT_STATUS_EXECUTING_1, String.Format(Properties.Resources.PORTFOLIO_BT_STATUS_EXECUTING_2, currentIteration, maxIterations))
                ReportProgress(executingMessage)

                'RUN BACK TEST!
                Dim theExecutionTimer As New DataManagement.TimeTracker
                theExecutionTimer.StartRun()
                ' Engine-specific failures from here are handled by the InternalEngineException
                ' and BacktestAbortedException catches below.
                AnalysisEngineSession.RunAll(Me)
                theExecutionTimer.StopRun()
                Write(String.Format("Execution portion of backtest ran in {0} seconds", theExecutionTimer.LastRunMilliseconds / 1000))
                Write("Engine's finished and terminated.")

                Write("Backtest Processing Time:")
                ' The percentages below are shares of the sum of the three timers. For example,
                ' 1000, 3000 and 6000 ms give 10%, 30% and 60%. The check avoids division by zero
                ' when all three report 0.
                Dim backtestTotalTimeMS = theInitTimer.LastRunMilliseconds + theLoadPriceTimer.LastRunMilliseconds + theExecutionTimer.LastRunMilliseconds
                If backtestTotalTimeMS > 0 Then
                    Write(String.Format("   Initialization of Engine - {0}% in {1} seconds", Math.Round((CDbl(theInitTimer.LastRunMilliseconds) / backtestTotalTimeMS) * 100, 1), Math.Round(theInitTimer.LastRunMilliseconds / 1000, 1)))
                    Write(String.Format("   Loading of Prices to Maestro - {0}% in {1} seconds", Math.Round((CDbl(theLoadPriceTimer.LastRunMilliseconds) / backtestTotalTimeMS) * 100, 1), Math.Round(theLoadPriceTimer.LastRunMilliseconds / 1000, 1)))
                    Write(String.Format("   Execution of Backtest - {0}% in {1} seconds", Math.Round((CDbl(theExecutionTimer.LastRunMilliseconds) / backtestTotalTimeMS) * 100, 1), Math.Round(theExecutionTimer.LastRunMilliseconds / 1000, 1)))
                End If

                ' Each group is ranked after the run and before the results are saved.
                For Each currentGroup As pcGroup In mGroups
                    Dim theRankedSecurities As New List(Of SecurityID)
                    currentGroup.PerformGroupRanking(theRankedSecurities, True)
                Next

                ' The first save event carries the report level; a second one with -1 follows
                ' after the data is written.
                RaiseEvent SaveIterationResults(currentIteration, 0, OptimizationReportLevel, "")

                'Finalize Equity
                Equity.FinalizeEquity()


                'Flush Log for all cases of Verbosity in Execution

                flushTraceLog(1)
                ' Trace logs are flushed for verbosity levels 1 through 4 so that no level keeps
                ' buffered output into the next iteration.
                flushTraceLog(2)
                flushTraceLog(3)
                flushTraceLog(4)

                'Clean Buy and Sell Records
                Trades.ClearTrades()


                mCurrentTask = mMainTask.GetSubTask(iterName & ".Save")
                ' The results object is stored in the class-level result member, not in a local.
                result = New pcResults(Me, CurrentValueSetString(""))
                Try

                    If Not IsNothing(mCurrentTask) Then
                        mCurrentTask.Current = 0
                        ReportProgress(Properties.Resources.DISPLAY_PROGRESS_SAVING_RESULTS)
                    End If
                    ' Summary-only mode writes optimization data and then clears the trade files.
                    ' Otherwise full data is saved and, when enabled, a copy is made for automated
                    ' testing.
                    If mSaveOptimizationSummaryOnly Then


                        result.SaveOptimizationData(mExecutionID, mAnalysisID, mAnalysisName, ExecutionDescription, ValidationPath, currentIteration, maxIterations)

                        Trades.ClearTradeFiles()

                    Else


                        Dim theCurrentValueSet As List(Of TradeResultRecord) = Nothing
                        Dim theCurrentPeriodResult As New PeriodResult()

                        ' Unlike the formatter used for time estimates, this one takes
                        ' CurrencyCulture as its first culture.
                        Dim theReportCulture As New ReportFormatter(CurrencyCulture, tsiCustomization.Instance().UserCulture, tsiCustomization.Instance().USCulture)

                        result.SaveData(theCurrentValueSet, theCurrentPeriodResult, ExecutionID, ExecutionDescription, mAnalysisID, mAnalysisName, ValidationPath, mPortfolioDSP, theReportCulture, currentIteration, maxIterations, False, Nothing, "", 0)

                        If Not IsNothing(mCurrentTask) Then
                            ' Marks the Save step halfway done once the data is written.
                            mCurrentTask.Current = 50
                            ReportProgress(Nothing)
                        End If
                        If mSaveAutoTest Then
                            SaveBacktestForAutomatedTesting(theCurrentValueSet, theCurrentPeriodResult)
                        End If
                    End If
                    RaiseEvent SaveIterationResults(currentIteration, -1, 0, "Record Results")
                    ' Resetting to -1 keeps a stale ID from being recorded if a later iteration
                    ' fails before setting a new one.
                    If mAnalysisID > 0 Then
                        iExecutionIDs.Add(mAnalysisID)
                    End If
                    mAnalysisID = -1


                    If Not IsNothing(mCurrentTask) Then
                        mCurrentTask.Current = mCurrentTask.MyMax
                        ReportProgress(Nothing)
                    End If
                Catch ex As Exception
                    Write("Error Saving Backtest Optimization Results")
                    ' Rethrown unchanged so the outer handlers below still classify and log it.
                    Throw
                End Try





                If mChartingFilesEnabled Then
                    finalizeChartingFiles()
                End If


                ' Each group is completed and its prices cleared before the next iteration reloads
                ' them, waiting for pending finalizers after each group.
                For Each currentPortGroup As pcGroup In mGroups
                    currentPortGroup.BacktestCompleted()
                    currentPortGroup.ClearPrices()
                    System.GC.WaitForPendingFinalizers()
                Next

                RaiseEvent CompleteIteration(currentIteration)

                ' Restores the top-level reporter and points mCurrentTask back at this iteration's
                ' node. In a single iteration, mMainTask is still the root, so this resolves the
                ' same node.
                mProgressReporter = theBackupReporter
                mCurrentTask = mMainTask.GetSubTask(iterName)

                ReportProgress(Nothing)
                theTracker.StopRun()

                WriteArgs("Iteration completed in ", theTracker.GetAverageRunTimeSeconds)
            Next

            Dim theAnalysis As New dspAnalysis
            ' Runs once after every iteration has finished, for the whole execution ID.
            theAnalysis.ClearPreAddedAnalyses(mExecutionID)


            RaiseEvent BacktestComplete()

            Return iExecutionIDs

        Catch ex As TSEngineWrapper.InternalEngineException
            ' A cancel message takes precedence over the formatted engine exception.
            Dim theError As String = mCancelMessage
            If theError = "" Then
                theError = FormatException(ex)
            End If
            Write(theError)
            Throw New pmDataSetProviders.BacktestExecutionException(theError)
        Catch anEx As TSEngineWrapper.BacktestAbortedException
            Write("The engine has stopped running backtest. This could be either because of a user request, or internal exception")
            ' An abort with a cancel message becomes a BacktestExecutionException; one without
            ' becomes an OperationCanceledException.
            If mCancelMessage <> "" Then
                Throw New pmDataSetProviders.BacktestExecutionException(mCancelMessage)
            Else
                Throw New OperationCanceledException("Backtest was aborted by user's request")
            End If
        Catch bEx As Exception
            Write("==================================================")
            ' Writes a banner with the bar, strategy and symbol context, then rethrows the
            ' original exception.
            If mMode = pmStruct.pmData.enumTradingMode.pmLive Then
                Write("Error in ProcessBacktest!: Portfolio Maestro Live Version ")
            Else
                Write("Error in ProcessBacktest!: Portfolio Maestro Version ")
            End If
            Write("                           CurrentBar(" & (mCurrentBar) & "," & theCurrentBarDate.ToShortDateString & " " & theCurrentBarDate.ToShortTimeString & ") ")
            Write("                           CurrentStrategy(" & mCurrentStrategy & ") CurrentSymbol(" & mCurrentSymbol & ")")
            Write("================== Error Message ====================")
            Write(bEx.Message)
            Write("================== STACK TRACE ====================")
            Write(bEx.StackTrace)
            Write("===================================================")
            Throw
        Finally
            ' Clears the reporter to Nothing rather than to the saved backup, so no reporter
            ' survives the call on any path.
            mProgressReporter = Nothing
            mMainTask = Nothing
            mCurrentTask = Nothing
            If Not IsNothing(theParamFileReader) Then
                theParamFileReader.Close()
            End If
            If Not IsNothing(theParamFileStream) Then
                theParamFileStream.Close()
            End If
        End Try
    End Function
 
    ''' <summary>
    ''' Removes every report order matching both the group and the instrument. Walking the indices
    ''' backward keeps RemoveAt from shifting entries not yet visited; an empty list is left
    ''' untouched.
    ''' </summary>
    Public Sub ClearReportOrders(ByVal iGroupID As Integer, ByVal iInstrumentID As Integer)
        If ReportOrders.Count > 0 Then
            Dim aROEntry As OrderReportRecord = Nothing
            For I As Integer = ReportOrders.Count - 1 To 0 Step -1
                aROEntry = ReportOrders.Item(I)
                If aROEntry.GroupId = iGroupID And aROEntry.InstrumentID = iInstrumentID Then
                    ReportOrders.RemoveAt(I)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Events that report the stages of a genetic-algorithm run, from start through rounds,
    ''' iterations and bars to completion.
    ''' </summary>
    Public Event BeginGeneticAlgorithm As BeginGeneticAlgorithmEventHandler
    Public Event BeginGARound As BeginGARoundEventHandler
    Public Event BeginGAIteration As BeginGAIterationEventHandler
    Public Event GABarComplete As GABarCompleteEventHandler
    Public Event CompleteGAIteration As CompleteGAIterationEventHandler
    Public Event CompleteGARound As CompleteGARoundEventHandler
    Public Event CompleteGeneticAlgorithm As CompleteGeneticAlgorithmEventHandler


    Public Event DataLoadProgressEvent As DataLoadProgressEventEventHandler

    Public Property GAObjective() As String
        Get
            GAObjective = mGAObjective
        End Get
        Set(ByVal value As String)
            mGAObjective = value
        End Set
    End Property
    ''' <summary>
    ''' The population size, selection size and maximum generations are read-only views of their
    ''' backing fields.
    ''' </summary>
    Public ReadOnly Property GAPopulationSize() As Int32
        Get
            GAPopulationSize = mPopSize
        End Get
    End Property
    Public ReadOnly Property GASelectionSize() As Int32
        Get
            GASelectionSize = mSelectionSize
        End Get
    End Property
    Public ReadOnly Property GAMaximumGenerations() As Int32
        Get
            GAMaximumGenerations = mMaxRuns
        End Get
    End Property
    Public ReadOnly Property IsGeneticAlgorithmMode() As Boolean
        Get
            IsGeneticAlgorithmMode = mIsGeneticAlgorithmMode
        End Get
    End Property


    ''' <summary>
    ''' Calls GetNextTwoSolutions up to 11 times in total while it returns Nothing, and can still
    ''' return Nothing after the last attempt.
    ''' </summary>
    Private Function getTwoSolutions(ByVal ga As pmGeneticAlgorithm.GeneticAlgorithm) As Double()()
        Dim solutions As Double()()
        solutions = ga.GetNextTwoSolutions(100000000)
        Dim i As Int32 = 0
        While (solutions Is Nothing And i < 10)
            solutions = ga.GetNextTwoSolutions(100000000)
            i = i + 1
        End While
        Return solutions
    End Function

    ''' <summary>
    ''' Builds new parameter objects field by field, so changes to the returned list leave
    ''' mInitialOptimizationParameters unchanged. It returns an empty list when there are no initial
    ''' parameters.
    ''' </summary>
    Private Function CreateInitialSetOptimizationParameters() As List(Of PortfolioOptimizationParameter)
        Dim results As New List(Of PortfolioOptimizationParameter)
        If Not IsNothing(mInitialOptimizationParameters) Then
            Dim currParam As PortfolioOptimizationParameter
            For Each iParam As PortfolioOptimizationParameter In mInitialOptimizationParameters
                currParam = New PortfolioOptimizationParameter
                currParam.CurrentIteration = iParam.CurrentIteration
                currParam.CurrentValue = iParam.CurrentValue
                currParam.Iterations = iParam.Iterations
                currParam.MaxValue = iParam.MaxValue
                currParam.MinValue = iParam.MinValue
                currParam.ParamType = iParam.ParamType
                currParam.ParmStep = iParam.ParmStep
                currParam.PName = iParam.PName
                currParam.PortParameterType = iParam.PortParameterType
                currParam.SystemGroupIDX = iParam.SystemGroupIDX
                currParam.SystemGroupStrategyIDX = iParam.SystemGroupStrategyIDX
                results.Add(currParam)
            Next
        End If
        Return results
    End Function
#End Region

End Class
