' Runs a genetic-algorithm optimization of a portfolio's numeric parameters, scoring each
' candidate parameter vector with a full backtest. PerformGABacktest builds min, max and step
' arrays from the optimization parameters and scores an initial population. It then loops, asking
' the algorithm for two solutions per round and returning their fitness, until the round limit,
' cancellation or a failed run. The best-ranked solutions are then re-run with saving enabled, and
' their analysis IDs are returned. Every run first calls InitializeParameterOptimization, then
' pushes values into the shared mOptimizationParameters through SetOptimizationParameter, then
' calls RunGABacktestForFitness, which swaps in its own progress tasks and restores the caller's
' afterwards.
Imports System.IO
Imports pmInterface.pmExData
Imports pmStruct.pmData
Imports pmError
Imports pmDataSetProviders
Imports pmReports
Imports pmResources.Properties
Imports TSEngineWrapper

Partial Public Class pcPortfolio
    Implements TSEngineWrapper.IDataProviderPortfolio

    'Genetic Algorithm Properties

    ' Backtest Properties

    ' Data Collection of Price Bars.

    'hacks to support TSEngine.x

    Private Function CopyCurrentSetOptimizationParameters() As List(Of PortfolioOptimizationParameter)
        ' Returns a new list holding a new PortfolioOptimizationParameter per entry, with every
        ' field copied one by one; when mOptimizationParameters is Nothing the result is an empty
        ' list rather than Nothing.
        Dim theCurrentSet As New List(Of PortfolioOptimizationParameter)
        If Not IsNothing(mOptimizationParameters) Then
            For Each v As PortfolioOptimizationParameter In mOptimizationParameters
                Dim tmpOP As New PortfolioOptimizationParameter
                tmpOP.CurrentIteration = v.CurrentIteration
                tmpOP.CurrentValue = v.CurrentValue
                tmpOP.Iterations = v.Iterations
                tmpOP.MaxValue = v.MaxValue
                tmpOP.MinValue = v.MinValue
                tmpOP.ParamType = v.ParamType
                tmpOP.ParmStep = v.ParmStep
                tmpOP.PName = v.PName
                tmpOP.PortParameterType = v.PortParameterType
                tmpOP.SystemGroupIDX = v.SystemGroupIDX
                tmpOP.SystemGroupStrategyIDX = v.SystemGroupStrategyIDX
                theCurrentSet.Add(tmpOP)
            Next
        End If
        Return theCurrentSet
    End Function

    ''' <summary>
    ''' Writes only each parameter's CurrentValue as a Double, in list order, so one record is Count
    ''' doubles with no header; LoadCurrentParamenterSet reads them back in the same order.
    ''' </summary>
    Private Sub SaveCurrentSetOptimizationParameters(ByRef wrt As BinaryWriter)
        If Not IsNothing(mOptimizationParameters) Then
            For Each v As PortfolioOptimizationParameter In mOptimizationParameters
                wrt.Write(v.CurrentValue)
            Next
        End If
    End Sub

    Private Sub LoadCurrentParamenterSet(ByRef fs As FileStream, ByRef br As BinaryReader, parmRecordSize As Integer, iCurrentIteration As Integer)
        If Not IsNothing(mOptimizationParameters) Then
            ' Iterations are 1-based, so iteration 1 starts at byte 0; with three parameters and a
            ' record size of 24 bytes, iteration 4 is read from byte 72.
            fs.Position = (iCurrentIteration - 1) * parmRecordSize
            For iCurPos As Integer = 0 To mOptimizationParameters.Count - 1
                Dim v As PortfolioOptimizationParameter = mOptimizationParameters(iCurPos)
                ' Each element is read, changed and stored back into the list before being
                ' applied, the same pattern SetOptimizationParameter uses.
                v.CurrentIteration = iCurrentIteration
                v.CurrentValue = br.ReadDouble
                mOptimizationParameters(iCurPos) = v
                SetPortfolioOptimizationParameterValue(mOptimizationParameters(iCurPos))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds &lt;results data dir&gt;\&lt;execution ID&gt;\pm-parameters.prm and creates the
    ''' execution directory if it is missing, so callers can open the file for writing straight
    ''' away.
    ''' </summary>
    Public Function GetParameterFileName() As String
        Dim theFileName As String = ""
        theFileName = Path.Combine(dspDirectoryMapper.Instance.DatabaseResultsPDataDir, mExecutionID.ToString)
        theFileName = Path.Combine(theFileName, "pm-parameters.prm")
        Dim fi As FileInfo = New FileInfo(theFileName)
        If Not fi.Directory.Exists Then
            fi.Directory.Create()

        End If
        Return theFileName
    End Function

    ''' <summary>
    ''' Reads one bar from the collection's reader: an Int64 date in DateTime.ToBinary form, then
    ''' six Doubles for open, high, low, close, volume and open interest; this order must match
    ''' whatever wrote the stream.
    ''' </summary>
    Private Sub LoadBar(ByRef p As PMDataCollection(Of exPriceBarRecord), ByRef pbar As exPriceBarRecord)
        pbar.PriceDate = DateTime.FromBinary(p.Reader.ReadInt64())
        pbar.openPrice = p.Reader.ReadDouble
        pbar.highPrice = p.Reader.ReadDouble
        pbar.lowPrice = p.Reader.ReadDouble
        pbar.closePrice = p.Reader.ReadDouble
        pbar.vol = p.Reader.ReadDouble
        pbar.openInterest = p.Reader.ReadDouble
    End Sub


    ''' <summary>
    ''' Returns one analysis ID per final saved run, best solution first. The outer progress maximum
    ''' is population size plus round count plus selection size, and it steps once per initial
    ''' candidate, once per GA round and once per final run.
    ''' </summary>
    Private Function PerformGABacktest(theMainProgressReporter As Interfaces.IProgressReporter) As List(Of Integer)
        'Activates the problem solve mode and ventilates portfolio events to subscriber.
        PexErrorLog.WriteArgs("Starting Genetic Algorithm backtest, Population Size = ", Convert.ToString(mPopSize), ", Number Of Optimizations = ", Convert.ToString(mSelectionSize), ", MaxRuns = ", Convert.ToString(mMaxRuns))
        Try
            ' The cancel flag and message are cleared before any run, so a cancellation left over
            ' from a previous execution cannot stop this one.
            CurrentTradingMode = enumTradingMode.BACKTEST
            bCancelRunning = False
            mCancelMessage = ""
            mIsGeneticAlgorithmMode = True

            Dim optimizedResults As New List(Of Integer)

            mOptimizationParameters = CreateInitialSetOptimizationParameters()
            ' iOPCount is the last index, so the three arrays below have one slot per parameter.
            Dim iOPCount As Integer = mOptimizationParameters.Count - 1

            'create at least the min and max values arrays from the list of parameters available.
            Dim minValue(iOPCount) As Double
            Dim maxValue(iOPCount) As Double
            Dim stepValue(iOPCount) As Double

            For i As Integer = 0 To iOPCount
                ' Only ParamType 1 gets its real range; any other type gets a fixed 1 to 1 range
                ' with step 1.
                If mOptimizationParameters(i).ParamType = 1 Then
                    PexErrorLog.WriteArgs("  Optimization Parameter: ", mOptimizationParameters(i).PName, ", Min = ", Convert.ToString(mOptimizationParameters(i).MinValue), ", Max = ", Convert.ToString(mOptimizationParameters(i).MaxValue), ", Step = ", Convert.ToString(mOptimizationParameters(i).ParmStep))
                    minValue(i) = mOptimizationParameters(i).MinValue
                    maxValue(i) = mOptimizationParameters(i).MaxValue
                    stepValue(i) = mOptimizationParameters(i).ParmStep
                Else
                    minValue(i) = 1
                    maxValue(i) = 1
                    stepValue(i) = 1
                End If
            Next

            ' The bounds arrays go in max, min, step order.
            Dim ga As New pmGeneticAlgorithm.GeneticAlgorithm(maxValue, minValue, stepValue, False, 5.0 / 100, 100)

            ' update the waiting dialog
            RaiseEvent BeginBacktest(mPopSize)
            mProgressReporter = theMainProgressReporter

            ' This task tracks the whole GA; RunGABacktestForFitness replaces mMainTask during
            ' each run and puts this one back in its Finally block.
            Me.mMainTask = New DataStructures.TaskProgress("Backtest", 1.0!)
            mMainTask.MyMin = 0
            mMainTask.MyMax = mPopSize + mMaxRuns + mSelectionSize
            mMainTask.Current = mMainTask.MyMin

            'STEP 1  generate the inital population.
            'Create Initial Population
            Dim initialpop()() As Double = ga.CreatePop(mPopSize)
            ' One fitness slot per candidate, indexed like the rows of initialpop.
            Dim initialFitness(mPopSize - 1) As Double
            Dim bUpdateFitnessWithNewData As Boolean = False

            Dim MyValueSet As String

            'Set the first Population direct on the optimization parameters
            ReportProgress(Resources.PORTFOLIO_BT_STATUS_GA_CREATE_INIT_POPULATION)
            For theFitness As Integer = 0 To mPopSize - 1
                RaiseEvent BeginIteration2(theFitness + 1, BacktestingRange.StartDate, BacktestingRange.EndDate)
                'Prepare backtest processing.
                Me.InitializeParameterOptimization()

                ' MyValueSet is only used for the log line; the values themselves are applied to
                ' the parameters by SetOptimizationParameter in the same loop.
                MyValueSet = String.Empty
                Dim MyValue As Double = 0
                For i As Integer = 0 To iOPCount
                    MyValue = initialpop(theFitness)(i)
                    If i = 0 Then
                        MyValueSet = "("
                    Else
                        MyValueSet &= ","
                    End If
                    MyValueSet &= MyValue.ToString
                    Me.SetOptimizationParameter(i, MyValue)
                Next
                WriteBacktestLog("Run Initial GA Backtest for Fitness: ", theFitness.ToString, " valueset=", MyValueSet)
                ' The first candidate runs with reInitialize False and every later one with True,
                ' which makes each group force a price reload while it initializes.
                initialFitness(theFitness) = RunGABacktestForFitness(mProgressReporterOperationDetail, False, -1, 0, 1, bUpdateFitnessWithNewData)
                bUpdateFitnessWithNewData = True
                RaiseEvent CompleteIteration(theFitness + 1)
                Me.mMainTask.Current += 1
                Me.ReportProgress(Nothing)
            Next
            bUpdateFitnessWithNewData = True
            ' The scored initial population is handed to the algorithm, so later rounds can rank
            ' and breed from it.
            ga.SetInitialPop(initialpop, initialFitness)
            mbSaveIterations = True
            RaiseEvent BeginGeneticAlgorithm(mMaxRuns, BacktestingRange.StartDate, BacktestingRange.EndDate)

            ReportProgress(Resources.PORTFOLIO_BT_STATUS_GA_CREATE_FITNESS_POPULATION)
            'run the genetic algorithm
            Do Until ga.TotalRounds >= mMaxRuns
                If bCancelRunning Then
                    Exit Do
                End If
                RaiseEvent BeginGARound()
                Dim twoSolutions()() As Double = getTwoSolutions(ga)
                If twoSolutions Is Nothing Then
                    Exit Do
                End If
                Dim twoFitness(1) As Double 'fitness returned for the two solutions
                For i As Integer = 0 To 1
                    If bCancelRunning Then
                        ' Exit Do inside the For leaves the whole GA loop, so the two solutions of
                        ' an interrupted round are never scored back into ga.
                        Exit Do
                    End If
                    RaiseEvent BeginGAIteration(i + 1)
                    Me.InitializeParameterOptimization()
                    For j As Integer = 0 To iOPCount
                        Me.SetOptimizationParameter(j, twoSolutions(i)(j))
                    Next
                    WriteBacktestLog("Run GA Backtest for Fitness: ", i.ToString)
                    Try
                        ' Any exception from this run ends the GA loop without scoring the round,
                        ' and processing goes on to the final selection phase.
                        twoFitness(i) = RunGABacktestForFitness(mProgressReporterOperationDetail, , , 0, 1, bUpdateFitnessWithNewData)
                    Catch
                        'abort processing, we have an error or cancellation
                        Exit Do
                    End Try
                    RaiseEvent CompleteGAIteration(i + 1)
                Next
                ' Both solutions and both scores go back together, only after both runs have
                ' finished.
                ga.SetFitnessForForTwoSolutions(twoSolutions, twoFitness)
                RaiseEvent CompleteGARound(ga.TotalRounds, ga.BestFitness)
                mMainTask.StepCurrent(1)
                ReportProgress(Nothing)
            Loop
            ' After a cancellation the flag is cleared so the final runs still execute, and
            ' progress jumps to the start of the final phase.
            If bCancelRunning Then
                bCancelRunning = False
                ' remove the FinalStep execution.
                mMainTask.Current = mPopSize + mMaxRuns
            End If

            'STEP 3 for all tuples around the population, find the highest fitnesses, run them through the kernel
            ReportProgress(Resources.PORTFOLIO_BT_STATUS_GA_FINALIZING_POPULATION)
            ' cleanup TSEngine - whats up with these hacks in SEP
            FinalizeStoppedExecution(Me.AnalysisID)
            RaiseEvent CompleteGeneticAlgorithm()
            RaiseEvent BeginBacktest(mSelectionSize)
            Dim theAnalysisName As String = mAnalysisName
            ' Selection is capped at the population size, and progress is advanced by the surplus
            ' so it still ends at its maximum; with population 20, 50 runs and selection 25, the
            ' max is 95, Current becomes 75, and 20 final steps reach 95.
            If mSelectionSize >= ga.PopulationSize Then
                mMainTask.Current = mPopSize + mMaxRuns + (mSelectionSize - ga.PopulationSize)
                mSelectionSize = ga.PopulationSize
            End If
            For i As Integer = 0 To mSelectionSize - 1
                RaiseEvent BeginIteration2(i + 1, Me.BacktestingRange.StartDate, Me.BacktestingRange.EndDate)
                'Prepare backtest processing.
                Me.InitializeParameterOptimization()
                ' KthBestSolution(0) is the best solution, so results are added best first.
                Dim sol() As Double = ga.KthBestSolution(i)
                For j As Integer = 0 To iOPCount
                    Me.SetOptimizationParameter(j, sol(j))
                Next
                ' theResult is passed ByRef as resID and receives mAnalysisID once the save
                ' succeeds; it stays -1 if nothing was saved.
                Dim theResult As Integer = -1
                PexErrorLog.Write("Final GA Run: " & Convert.ToString(i + 1))
                ' This final run saves, reports itself as iteration i+1 of mSelectionSize, and
                ' keeps reInitialize True.
                RunGABacktestForFitness(mProgressReporterOperationDetail, True, theResult, i + 1, mSelectionSize, bUpdateFitnessWithNewData)
                optimizedResults.Add(theResult)
                RaiseEvent CompleteIteration(i + 1)
                ' Resetting the ID before the next final run keeps the saved analysis;
                ' DeleteCurrentAnalysis only removes IDs greater than zero.
                mAnalysisID = -1
                mMainTask.StepCurrent(1)
                ReportProgress(Nothing)
            Next

            ' cleanup any pre-added analyses
            Dim da As New dspAnalysis()
            ' Analyses pre-added for this execution ID are cleared after all final runs.
            da.ClearPreAddedAnalyses(mExecutionID)

            'kernel run succeeded but results not yet loaded.
            RaiseEvent BacktestComplete()
            Return optimizedResults

        Catch ex As BacktestAbortedException
            'Portfolio cancellation thru interface to 'Estimating Iterations'
            Throw New OperationCanceledException("Backtest Aborted", ex)
        Catch ex As InternalEngineException
            ' this error has already pushed to the finishing message
            ' so we dont need to duplicate.
            Dim theErrorMessage As String = mCancelMessage
            ' A message already set in mCancelMessage takes priority; the formatted exception is
            ' used only when it is empty.
            If theErrorMessage = "" Then theErrorMessage = FormatException(ex)
            PexErrorLog.Write(theErrorMessage)
            ' The engine error is rethrown as BacktestExecutionException carrying that message,
            ' after it has been logged.
            Throw New BacktestExecutionException(theErrorMessage)
        End Try
    End Function

    ''' <summary> Runs the backtest for a single vector of parameters. The fitness returned by this method is used by the
    ''' genetic algorithm and the infocoefficient to optimize the ParameterSet. </summary>
    Private Function RunGABacktestForFitness(theBacktestProgressReporter As Interfaces.IProgressReporter, Optional bSave As Boolean = False, Optional ByRef resID As Integer = -1, Optional icurrentIteration As Integer = 0, Optional iTotalIterations As Integer = 1, Optional reInitialize As Boolean = False) As Double

        ' If the run fails, 0 is never returned, because every exception is rethrown after
        ' logging.
        Dim objectiveValue As Double = 0
        Dim currentBarDate As Date = Date.MinValue
        Dim nextGroupBarDate As Date = Date.MaxValue
        Dim nextBarDate As Date = Date.MaxValue
        ' The caller's reporter and tasks are saved here and restored in Finally, so the GA's
        ' overall progress survives each inner run, even a failed one.
        Dim thePrevProgressReporter As Interfaces.IProgressReporter = mProgressReporter
        Dim thePrevMainTask As DataStructures.TaskProgress = mMainTask
        Dim thePrevCurrentTask As DataStructures.TaskProgress = mCurrentTask
        Try
            mProgressReporter = theBacktestProgressReporter

            ' The sub-task weights add up to 1.0 (0.15 + 0.15 + 0.65 + 0.05); the Run sub-task is
            ' measured in days from the backtest start date to its end date.
            Me.mMainTask = New DataStructures.TaskProgress("Backtest", 1!)
            Me.mMainTask.AddSubTask(New DataStructures.TaskProgress(mMainTask.Name & ".Retrieve", 0.15))
            Me.mMainTask.AddSubTask(New DataStructures.TaskProgress(mMainTask.Name & ".Load", 0.15))
            Me.mMainTask.AddSubTask(New DataStructures.TaskProgress(mMainTask.Name & ".Run", dspConverter.ConvertDateToDays(Me.BacktestingRange.StartDate), dspConverter.ConvertDateToDays(Me.BacktestingRange.EndDate), 0.65))
            Me.mMainTask.AddSubTask(New DataStructures.TaskProgress(mMainTask.Name & ".Save", 0.05))

            objectiveValue = 0
            Me.MaxBar()
            mCurrentStrategy = "" 'used in the alerts window
            mCurrentSymbol = ""   'used in saving symbol specific results and debug mode.
            mPortfolioVars = Nothing

            'Get Initial NextBar Date before intializing
            nextBarDate = Date.MaxValue
            ' Each group's EasyLanguage environment is reset, and the earliest NextBarDate across
            ' all groups is found.
            For Each grp As pcGroup In Me.mGroups
                grp.ReinitializeEasyLanguageEnvironment()

                ' mForcePriceLoad must be set before BacktestInitiated so each group reloads
                ' prices; it is cleared once after the loop.
                If reInitialize Then
                    'Setting for Portfolio to reload the prices when reinitializing.
                    mForcePriceLoad = True
                End If

                grp.BacktestInitiated()

                'Need to backtest from the earliest date. Find this date Here.
                If grp.NextBarDate < nextBarDate Then
                    nextBarDate = grp.NextBarDate
                End If

            Next

            mForcePriceLoad = False

            ' The bar-date buffer is recreated with 5001 entries and the count reset, so no dates
            ' carry over from the previous candidate.
            ReDim mBarDates(5000)
            mBarCount = 0


            'report all initialization completed when everything else fails...
            Try
                ' Not bSave is passed, so scoring runs and saved runs initialize the environment
                ' differently; any failure is wrapped with a fixed message and the original as
                ' inner exception.
                mAnalysisID = InitializeBacktestEnv(icurrentIteration, iTotalIterations, mAnalysisName, Not bSave)
            Catch ex As Exception
                Throw New Exception("Error initializing backtest", ex)
            End Try

            'charting files
            If bSave Then
                If Me.mChartingFilesEnabled Then
                    initializeChartingFilesEngine()
                End If
            End If

            ' Sub-tasks are switched only when a reporter was supplied; ReportProgress then
            ' reports against mCurrentTask.
            If Not IsNothing(theBacktestProgressReporter) Then
                mCurrentTask = mMainTask.GetSubTask(mMainTask.Name & ".Retrieve")
                mCurrentTask.Current = 0
                ReportProgress(Resources.DISPLAY_PROGRESS_DOWNLOAD_PRICES)
            End If

            InitializeTSEngine()

            If Not IsNothing(theBacktestProgressReporter) Then
                mCurrentTask = mMainTask.GetSubTask(mMainTask.Name & ".Load")
            End If

            LoadPrices()

            If Not IsNothing(theBacktestProgressReporter) Then
                mCurrentTask = mMainTask.GetSubTask(mMainTask.Name & ".Run")
                ReportProgress(Resources.DISPLAY_PROGRESS_EXECUTING_BACKTEST)
            End If

            ' The engine runs the whole backtest using this portfolio as its data provider.
            AnalysisEngineSession.RunAll(Me)

            'System has executed.  Let's do some cleanup.
            Equity.FinalizeEquity()
            FlushTraceLog(tsEngineLogLevel.LOG_GROUP_RESULTS)
            FlushTraceLog(tsEngineLogLevel.LOG_TRADES)
            FlushTraceLog(tsEngineLogLevel.LOG_EQUITY)
            FlushTraceLog(tsEngineLogLevel.LOG_BANDT)
            Trades.ClearTrades()

            'The Equity Analyser will soon contain a fitness indicator.
            Dim GAObjective As enumWalkForwardObjectiveType = GAObjectiveType(mWFObjective)

            ' result must be set before getQuickResult, because the Sharpe and custom objectives
            ' read from it.
            result = New pcResults(Me, CurrentValueSetString(""))
            objectiveValue = getQuickResult(GAObjective)

            Dim nObjectiveName As String = ""
            Dim nObjectiveValue As Double = 0
            ' Only the custom objective records a name and value for saving; the other objectives
            ' save an empty name and 0.
            If GAObjective = enumWalkForwardObjectiveType.CUSTOM Then
                Try
                    nObjectiveName = mWFCustomObjective.Name
                    nObjectiveValue = objectiveValue
                Catch ex As Exception
                    PexErrorLog.Write("Exception while settings custome objective")
                End Try
            End If

            If Not IsNothing(theBacktestProgressReporter) Then
                mCurrentTask = mMainTask.GetSubTask(mMainTask.Name & ".Save")
                ReportProgress(Resources.DISPLAY_PROGRESS_SAVING_RESULTS)
            End If

            Try
                If bSave Then
                    Dim emptyAnalysisGrid As List(Of TradeResultRecord)
                    Dim emptyResults As PeriodResult
                    Dim RF As ReportFormatter
                    ' Listeners are told about the save first, with result ID -1 and an empty
                    ' text.
                    RaiseEvent SaveIterationResults(icurrentIteration, -1, 0, "")
                    emptyAnalysisGrid = Nothing
                    emptyResults = New PeriodResult()
                    RF = New ReportFormatter(CurrencyCulture, tsiCustomization.Instance().UserCulture, tsiCustomization.Instance().USCulture)
                    result.SaveData(emptyAnalysisGrid, emptyResults, ExecutionID, ExecutionDescription, mAnalysisID, mAnalysisName, True, mPortfolioDSP, _
                                    RF, icurrentIteration, iTotalIterations, False, Nothing, nObjectiveName, nObjectiveValue)
                    ' resID is only written when results are saved; scoring runs leave it
                    ' unchanged.
                    resID = mAnalysisID

                    If mChartingFilesEnabled Then
                        finalizeChartingFiles()
                    End If

                End If
            Catch ex As Exception
                ' Save errors are logged and rethrown, so the cleanup loop below is skipped for
                ' that run.
                PexErrorLog.Write("Error Saving Backtest Results")
                Throw
            End Try

            '=============================================================================================================
            '=============================================================================================================
            'Cleanup the memory space so we don't get a 'Data Adapter Null Reference Error'
            For Each grp As pcGroup In Me.mGroups
                ' Each group is completed and its prices are cleared after every run, and the code
                ' waits for pending finalizers after each group.
                grp.BacktestCompleted()
                grp.ClearPrices()
                GC.WaitForPendingFinalizers()
            Next
            '=============================================================================================================
            '=============================================================================================================


            Return objectiveValue

        Catch ex As Exception
            ' The handler logs the trading mode, current bar, strategy and symbol plus the message
            ' and stack trace, then rethrows the original exception.
            PexErrorLog.Write("===================================================")
            If mMode = enumTradingMode.LIVE Then
                PexErrorLog.Write("Error in RunGABacktestForFitness!: Portfolio Maestro Live Version ")
            Else
                PexErrorLog.Write("Error in RunGABacktestForFitness!: Portfolio Maestro Version ")
            End If
            PexErrorLog.Write("                           CurrentBar(" & mCurrentBar & "," & currentBarDate.ToShortDateString & " " & currentBarDate.ToShortTimeString & ") ")
            PexErrorLog.Write("                           CurrentStrategy(" & mCurrentStrategy & ") CurrentSymbol(" & mCurrentSymbol & ")")
            PexErrorLog.Write("================== Error Message ====================")
            PexErrorLog.Write(ex.Message)
            PexErrorLog.Write("================== STACK TRACE ====================")
            PexErrorLog.Write(ex.StackTrace)

            PexErrorLog.Write("===================================================")
            Throw
        Finally
            'restore prev.Progress Indicators
            mProgressReporter = thePrevProgressReporter
            mMainTask = thePrevMainTask
            mCurrentTask = thePrevCurrentTask
        End Try
    End Function

    '''<summary> Return the walk forward objective type for the given objective name. Unknown names are treated as a custom objective.</summary>
    Private Function GAObjectiveType(objectiveName As String) As enumWalkForwardObjectiveType

        ' Both spellings are accepted, so "Sharpe Ratio" and "SharpeRatio" both map to
        ' SHARPE_RATIO, while "Sharpe" falls through to CUSTOM.
        Select Case objectiveName
            Case "Net Profit", "NetProfit"
                GAObjectiveType = enumWalkForwardObjectiveType.NET_PROFIT
            Case "Average Trade", "AverageTrade"
                GAObjectiveType = enumWalkForwardObjectiveType.AVG_TRADE
            Case "Profit Factor", "ProfitFactor"
                GAObjectiveType = enumWalkForwardObjectiveType.PROFIT_FACTOR
            Case "Sharpe Ratio", "SharpeRatio"
                GAObjectiveType = enumWalkForwardObjectiveType.SHARPE_RATIO
            Case Else
                GAObjectiveType = enumWalkForwardObjectiveType.CUSTOM
        End Select

    End Function


    ''' <summary>
    ''' Stores v into parameter optLevel and applies it to the portfolio. The range check is
    ''' inclusive and ignores the step, so with min 10 and max 50 the value 50 is accepted and 50.5
    ''' throws; non-numeric parameters always throw.
    ''' </summary>
    Public Sub SetOptimizationParameter(ByVal optLevel As Integer, ByVal v As Double)

        If mOptimizationParameters(optLevel).ParamType = 1 Then

            Dim aValue As Double = v
            If aValue > mOptimizationParameters(optLevel).MaxValue OrElse _
                aValue < mOptimizationParameters(optLevel).MinValue Then
                Throw New pcException("Parameter Value (" & aValue.ToString & ") is outside MinMax interval when running genetic algorithm on a portfolio.")
            End If

            ' The element is copied out, updated and assigned back before being applied, so the
            ' list holds the new value.
            Dim opm As PortfolioOptimizationParameter = mOptimizationParameters(optLevel)
            opm.CurrentValue = aValue
            mOptimizationParameters(optLevel) = opm

            SetPortfolioOptimizationParameterValue(mOptimizationParameters(optLevel))
        Else
            Throw New pcException("Trying to optimize a non-numeric parameter when running genetic algorithm on a portfolio.")
        End If

    End Sub


    ''' <summary>
    ''' Only a positive mAnalysisID is removed; after removal it is reset to 0 and True is returned.
    ''' Removal errors are swallowed and give False, as does having no ID.
    ''' </summary>
    Private Function DeleteCurrentAnalysis() As Boolean
        Try
            If mAnalysisID > 0 Then
                Dim an As New dspAnalysis
                an.removeAnalysis(mAnalysisID)
                mAnalysisID = 0
                Return True
            End If
        Catch
            'skip exceptions - either no ID or ID wasn't deleted or it didn't exist.
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Reads the objective from the state left by the last run. For example, NET_PROFIT is the last
    ''' equity bar minus initial capital, so 112,500 against 100,000 gives 12,500; the Sharpe and
    ''' custom objectives need result to be set; unknown types give 0.
    ''' </summary>
    Public Function getQuickResult(rType As enumWalkForwardObjectiveType) As Double
        Select Case rType
            Case enumWalkForwardObjectiveType.NET_PROFIT
                Return Equity.Equity(Equity.EquityBarCount) - InitialCapital
            Case enumWalkForwardObjectiveType.AVG_TRADE
                Return Trades.AverageTrade
            Case enumWalkForwardObjectiveType.PROFIT_FACTOR
                Return Trades.ProfitFactor
            Case enumWalkForwardObjectiveType.SHARPE_RATIO
                Return result.GetQuickResults(Nothing).SharpeRatio
            Case enumWalkForwardObjectiveType.CUSTOM
                'initialize the objective
                mWFCustomObjective.SetAnalysisInfo(Me.mAnalysisID, Me.mAnalysisName, Me.mName)
                Return result.GetQuickResults(mWFCustomObjective).CustomObjective
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Holds the reporter that PerformGABacktest passes to every individual backtest run for
    ''' detailed progress.
    ''' </summary>
    Public Property ProgressReporterOperationDetail() As Interfaces.IProgressReporter
        Get
            Return mProgressReporterOperationDetail
        End Get
        Set(ByVal value As Interfaces.IProgressReporter)
            mProgressReporterOperationDetail = value
        End Set
    End Property

End Class
