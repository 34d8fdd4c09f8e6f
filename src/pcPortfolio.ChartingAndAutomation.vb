' Supports pcPortfolio's backtest loop, charting-file output, automated-test capture and engine
' error reporting. Optimization works like an odometer: IncrementOptimizationParameter steps one
' level and restarts every later level, and ResetCurrentBacktest clears trades, positions, equity,
' orders, group prices and bar dates so each iteration starts empty. Setting ChartingInstruments
' decides whether charting is enabled; initializeChartingFilesEngine must then run before
' finalizeChartingFiles. For automated testing, SaveBacktestForAutomatedTesting keeps the latest
' trade and period results, and SaveAutomatedTestingResults gathers the group, constraint and stop
' parameters and passes them with those results to pmAutomation.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Text

Imports pmDataSetProviders
Imports pmGeneticAlgorithm
Imports pmInterface
Imports pmReports
Imports pmStruct
Imports pmStruct.pmAnalysisMetaData
Imports pmStruct.pmSessionService
Imports pmStruct.pmData
Imports pmError
Imports pmResources
Imports pmResources.Properties
Imports pmImportExport
Imports TSEngineWrapper

Partial Public Class pcPortfolio
    Implements TSEngineWrapper.IDataProviderPortfolio

#Region "Events"

    Public Event BeginBacktest As BeginBacktestEventHandler
    Public Event BeginIteration As BeginIterationEventHandler
    Public Event BeginIteration2 As BeginIteration2EventHandler
    Public Event CompleteIteration As CompleteIterationEventHandler
    Public Event SaveIterationResults As SaveIterationResultsEventHandler
    Public Event BarComplete As BarCompleteEventHandler
    Public Event BacktestComplete As BacktestCompleteEventHandler

#End Region


#Region "Backtest Optimization Members"

    ''' <summary>
    ''' Steps the parameter at optLevel by its ParmStep, applies it, then resets every level after
    ''' it, so higher indexes act as inner loops that restart whenever an outer level advances.
    ''' </summary>
    Private Sub IncrementOptimizationParameter(optLevel As Int32)


        'increment CurrentValue, CurrentIteration - only for optLevel parm
        'set parm values for level = optLevel
        'set parms <- level = optLevel +1

        Dim optParm As pmData.PortfolioOptimizationParameter = mOptimizationParameters(optLevel)

        With optParm

            ' Example: CurrentValue 10 with ParmStep 2.5 becomes 12.5, and CurrentIteration goes
            ' from 0 to 1.
            .CurrentValue += mOptimizationParameters(optLevel).ParmStep
            .CurrentIteration += 1

            ' Storing optParm back keeps the list entry in step with the incremented values
            ' whether the parameter type is a value or a reference type.
            mOptimizationParameters(optLevel) = optParm

            'Set parm value for this level - use new value, passing by reference updates .CurrentValue and .CurrentIteration 
            SetPortfolioOptimizationParameterValue(mOptimizationParameters(optLevel))

            ' When optLevel is the last index this loop runs zero times and only the current level
            ' changes.
            For n = optLevel + 1 To mOptimizationParameters.Count - 1
                ResetOptimizationParameter(n)
            Next

        End With

    End Sub

    ''' <summary>
    ''' Must run between iterations; without it trades, equity and bar dates from the previous
    ''' parameter set would carry into the next run.
    ''' </summary>
    Private Sub ResetCurrentBacktest()

        'clear trades, positions, equity, openorders
        mTrades.ResetTrades()
        mPositions.ResetPositions()
        mEquity.ResetEquity()
        mPortfolioOpenOrders.Clear()

        'set group trates to null prices; get rid of price bars
        For Each grp As pcGroup In mGroups
            grp.ResetPrices()

        Next

        'reset times, barcount, bardates
        mCurrentBar = 0
        mBarCount = 0
        ' Declares upper bound 5000, giving 5001 slots; AddBar grows the array when it fills.
        mBarDates = New DateTime(5000) {}
        ' MinValue marks that no price bar has been added since the reset.
        mLastPriceBarDate = DateTime.MinValue
    End Sub

    ''' <summary>
    ''' Builds a readable label such as "Constraint(A=1,B=2) PortfolioStop(S=3) GroupX(P=4) ":
    ''' constraint entries first, then portfolio stops, then one section per group; every section
    ''' ends with a space, including the last.
    ''' </summary>
    Private Function ParameterSetAsString(ByRef parmSet As List(Of pmData.PortfolioOptimizationParameter)) As String

        'Constraint parms first, then portfolio stop parms, then the parms of each group

        Dim parmSetString As New StringBuilder

        Dim parmOutput As String = String.Empty
        Dim delimeter As String = String.Empty

        'Loop parmset for constraints
        For Each parm As pmData.PortfolioOptimizationParameter In parmSet
            ' A constraint parameter is listed only if some constraint's Type matches its
            ' SystemGroupStrategyIDX; Exit For keeps it to one entry even when several constraints
            ' share that type.
            If parm.PortParameterType = pmData.enumPortfolioParameterType.PortfolioConstraint Then
                For Each constraint As pcConstraint In mConstraints
                    If CInt(constraint.Type) = parm.SystemGroupStrategyIDX Then
                        parmOutput &= delimeter & parm.PName & "=" & Convert.ToString(parm.CurrentValue)
                        delimeter = ","
                        Exit For
                    End If
                Next
            End If
        Next

        ' Sections with no matching parameters are left out entirely instead of printed as empty
        ' parentheses.
        If parmOutput <> "" Then
            parmSetString.Append("Constraint(")
            parmSetString.Append(parmOutput)
            parmSetString.Append(") ")
        End If

        'Loop parmset for portfolio stops
        parmOutput = String.Empty
        delimeter = String.Empty

        For Each parm As pmData.PortfolioOptimizationParameter In parmSet
            If parm.PortParameterType = pmData.enumPortfolioParameterType.PortfolioStop Then
                For Each stop1 As pcPortfolioStop In mPortStops
                    ' Stop parameters are matched by ComponentID, unlike constraints, which match
                    ' by Type.
                    If stop1.ComponentID = parm.SystemGroupStrategyIDX Then
                        parmOutput &= delimeter & parm.PName & "=" & Convert.ToString(parm.CurrentValue)
                        delimeter = ","
                        Exit For
                    End If
                Next
            End If
        Next

        If parmOutput <> "" Then
            parmSetString.Append("PortfolioStop(")
            parmSetString.Append(parmOutput)
            parmSetString.Append(") ")
        End If

        'Loop each group for its parms
        For Each grp As pcGroup In StrategyGroups
            parmOutput = String.Empty
            delimeter = String.Empty

            For Each parm As pmData.PortfolioOptimizationParameter In parmSet
                ' Group parameters match on SystemGroupIDX alone, with no check of
                ' PortParameterType.
                If grp.GroupID = parm.SystemGroupIDX Then
                    parmOutput &= delimeter & parm.PName & "=" & Convert.ToString(parm.CurrentValue)
                    delimeter = ","
                End If
            Next

            If parmOutput <> "" Then
                parmSetString.Append(grp.Name)
                parmSetString.Append("(")
                parmSetString.Append(parmOutput)
                parmSetString.Append(") ")
            End If
        Next

        Return parmSetString.ToString
    End Function

    ''' <summary>
    ''' Produces one bracketed block per group, e.g. two groups with sObjResult "X" give
    ''' "[(X)(a),(b)][(X)(c)]"; the objective text has no comma after it, and strategies are
    ''' comma-separated.
    ''' </summary>
    Private Function CurrentValueSetString(Optional ByRef sObjResult As String = "") As String

        Dim valueSetStr As String = String.Empty
        Dim delimStr As String = String.Empty

        For grpndx = 0 To StrategyGroups.Count - 1
            delimStr = String.Empty
            valueSetStr &= "["
            If sObjResult <> "" Then
                valueSetStr &= "(" & sObjResult & ")"
            End If

            ' The count comes from Group(grpndx) while the strategy comes from
            ' StrategyGroups(grpndx), so both must address the same group at each index.
            For strategyndx = 0 To Group(grpndx).StrategyCount - 1
                valueSetStr &= delimStr & "(" & StrategyGroups(grpndx).Strategy(strategyndx).ValueSetString & ")"
                delimStr = ","
            Next
            valueSetStr &= "]"
        Next
        Return valueSetStr

    End Function

#End Region

#Region "Cleanup Members"

    Public Sub Cleanup()
        ' After Cleanup these members are Nothing, so ResetCurrentBacktest or AddBar would fail
        ' with a null reference until they are assigned again.
        mAnalysisEngine = Nothing
        mInstruments = Nothing
        mTrades = Nothing
        mEquity = Nothing
        mPositions = Nothing
        mSysGrpIDs = Nothing

        If mGroups IsNot Nothing Then
            For Each grp As pcGroup In mGroups
                If grp IsNot Nothing Then
                    ' Each group frees its own data before the portfolio drops its other
                    ' references.
                    grp.ClearMemory()
                    grp = Nothing
                End If
            Next
        End If

        mBarDates = Nothing
        mOptimizationParameters = Nothing
        mTraceLogMM = Nothing
        mTraceLogConst = Nothing
        mTraceLogRank = Nothing
        ReportOrders = Nothing
        result = Nothing
    End Sub

    ''' <summary>
    ''' Bars are stored from index 1, leaving index 0 unused, so mBarCount is both the count and the
    ''' index of the newest date.
    ''' </summary>
    Private Sub AddBar(ByVal bDate As DateTime)
        ' Grows before the last slot is used: with 5001 slots and mBarCount 5000, ReDim Preserve
        ' to bound 10001 yields 10002 slots, then bar 5001 is stored.
        If mBarCount >= mBarDates.Length - 1 Then
            ReDim Preserve mBarDates(mBarDates.Length + 5000)
        End If
        mBarCount += 1
        mBarDates(mBarCount) = bDate
        ' BarID, the equity curve and mLastPriceBarDate all follow the bar just added.
        BarID = mBarCount
        Equity.AddEquityBar(bDate)
        mLastPriceBarDate = bDate
    End Sub

#End Region

#Region "Charting File Engine Members"

    ''' <summary>
    ''' Assigning Nothing or an empty array disables charting; any non-empty array enables it.
    ''' </summary>
    Public Property ChartingInstruments() As Int32()
        Get
            Return mChartingInstruments
        End Get
        Set(ByVal Value() As Int32)
            mChartingInstruments = Value
            If Not mChartingInstruments Is Nothing Then
                mChartingFilesEnabled = mChartingInstruments.Length > 0
            Else
                mChartingFilesEnabled = False
            End If
        End Set
    End Property

    Public ReadOnly Property ChartingFilesEnabled() As Boolean
        Get
            Return mChartingFilesEnabled
        End Get
    End Property

    ''' <summary>
    ''' Does nothing if the engine was never created; otherwise deletes the files recorded under the
    ''' current mExecutionID.
    ''' </summary>
    Public Sub deleteChartingFiles()
        If Not mChartingFilesEngine Is Nothing Then
            mChartingFilesEngine.deleteExecution(mExecutionID)
        End If
    End Sub

    ''' <summary>
    ''' When charting is disabled this is a no-op; when enabled, initializeChartingFilesEngine must
    ''' have run first, or this throws.
    ''' </summary>
    Public Sub finalizeChartingFiles()
        If mChartingFilesEnabled Then
            If mChartingFilesEngine Is Nothing Then
                Throw New Exception("Charting Engine was not initialized.")
            End If
            mChartingFilesEngine.flushTradingChartFilesXML()
        End If
    End Sub

    ''' <summary>
    ''' Creates the engine once and reuses it across later calls, adds an analysis record on every
    ''' call, and registers each group's trading instruments that appear in mChartingInstruments.
    ''' ChartingInstruments must be set before this runs, since it decides whether anything happens.
    ''' </summary>
    Public Sub initializeChartingFilesEngine()
        If mChartingFilesEnabled Then
            If mChartingFilesEngine Is Nothing Then
                mChartingFilesEngine = New pcChartData(Me)
            End If
            mChartingFilesEngine.addAnalysisRecord(mAnalysisID, mAnalysisName)
            For Each grp As pcGroup In mGroups
                With grp
                    For Each securityId As Int32 In .TradingInstrumentIDs
                        ' Array.IndexOf is a linear search; an instrument traded by two groups is
                        ' registered once for each group.
                        If Array.IndexOf(mChartingInstruments, securityId) >= 0 Then
                            mChartingFilesEngine.addChartingInstrument(mExecutionID, mAnalysisID, securityId, grp)
                        End If
                    Next
                End With
            Next
            ' Trades receive the same instrument list and engine so they can write chart records
            ' during the backtest.
            mTrades.ChartingInstruments = mChartingInstruments
            mTrades.ChartingFilesEngine = mChartingFilesEngine
        End If
    End Sub

#End Region

#Region "Private Automation Functions"

    ''' <summary>
    ''' Keeps references to the latest results so RetrieveResultsForAutomatedTesting and
    ''' SaveAutomatedTestingResults can use them later.
    ''' </summary>
    Private Sub SaveBacktestForAutomatedTesting(ByVal iv As List(Of TradeResultRecord), ByVal pr As pmData.PeriodResult)
        mAutoTradeResults = iv
        mAutoPeriodResults = pr
    End Sub

    Public Sub RequestResultsForAutomtedTesting()
        mSaveAutoTest = True
    End Sub

    ''' <summary>
    ''' Returns Nothing for both outputs if no results have been saved yet.
    ''' </summary>
    Public Sub RetrieveResultsForAutomatedTesting(ByRef iv As List(Of TradeResultRecord), ByRef pr As PeriodResult)
        iv = mAutoTradeResults
        pr = mAutoPeriodResults
    End Sub

    Private Sub SaveAutomatedTestingResults()

        'GET THE PARAMETERS FROM THE PORTFOLIO
        Dim parmArrayDir As String = Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, "AutoTest")

        Dim lAutoRankingParms As List(Of PortfolioParameterRecord) = Nothing
        Dim lAutoMMParms As List(Of PortfolioParameterRecord) = Nothing
        Dim lAutoStratParms As List(Of PortfolioParameterRecord) = Nothing
        Dim lAutoPortfolioParms As List(Of PortfolioParameterRecord) = Nothing

        'load Group Ranking, momentum MGMT and Strategy Parms to list
        Dim automatorObj As New pmAutomation(parmArrayDir)

        Dim tmpAutomationId As Integer = mAutomationID
        ' Falls back to the execution ID when no automation ID has been assigned.
        If tmpAutomationId = 0 Then tmpAutomationId = ExecutionID

        'Pass portfolio parameters
        LoadAutoStrategyGroupParameters(lAutoRankingParms, lAutoMMParms, lAutoStratParms)
        LoadAutoPortfolioParameters(lAutoPortfolioParms)

        ' The loaders always assign new lists, so ToArray runs even when there are no parameters
        ' and passes empty arrays.
        automatorObj.SaveAutomation( _
                tmpAutomationId, mAutoNewBaseline, mAutoName, mAutoDescription, _
                mInitialCapital, mPortfolioId, mName, BacktestingRange.StartDate, BacktestingRange.DateRangeType, BacktestingRange.NumberOfPeriods, BacktestingRange.EndDate, _
                lAutoRankingParms.ToArray, lAutoMMParms.ToArray, lAutoStratParms.ToArray, lAutoPortfolioParms.ToArray, _
                mAutoExcludedSymbols, mAutoTradeResults, mAutoPeriodResults)
    End Sub

    ''' <summary>
    ''' Flattens every group's ranking, money-management and strategy parameters into three lists of
    ''' records, one record per parameter, each tagged with the group ID and name and the owning
    ''' component.
    ''' </summary>
    Private Sub LoadAutoStrategyGroupParameters( _
           ByRef lAutoRankingParms As List(Of PortfolioParameterRecord), _
           ByRef lAutoMMParms As List(Of PortfolioParameterRecord), _
           ByRef lAutoStratParms As List(Of PortfolioParameterRecord))

        lAutoRankingParms = New List(Of PortfolioParameterRecord)
        lAutoMMParms = New List(Of PortfolioParameterRecord)
        lAutoStratParms = New List(Of PortfolioParameterRecord)

        ' One record variable is reused; every field is reassigned before each Add.
        Dim tmpPortfolioParameterRecord As PortfolioParameterRecord = Nothing

        For Each pcgrp As pcGroup In mGroups
            'load Group Ranking Parms
            If Not pcgrp.RankingParameters Is Nothing Then
                For Each parmX In pcgrp.RankingParameters

                    tmpPortfolioParameterRecord.SystemGroupId = pcgrp.GroupID
                    tmpPortfolioParameterRecord.SystemGroupName = pcgrp.Name
                    tmpPortfolioParameterRecord.StrategyInstanceId = pcgrp.GroupRankingStrategy.ComponentID
                    tmpPortfolioParameterRecord.strategyName = pcgrp.GroupRankingStrategy.ComponentName
                    tmpPortfolioParameterRecord.parm.Name = parmX.Name
                    tmpPortfolioParameterRecord.parm.Value = parmX.Value
                    lAutoRankingParms.Add(tmpPortfolioParameterRecord)

                Next
            End If

            'load MM Parms

            If Not pcgrp.MonentMgmtComponent Is Nothing Then
                If Not pcgrp.MonentMgmtComponent.MMParameters Is Nothing Then
                    For Each parmX In pcgrp.MonentMgmtComponent.MMParameters

                        tmpPortfolioParameterRecord.SystemGroupId = pcgrp.GroupID
                        tmpPortfolioParameterRecord.SystemGroupName = pcgrp.Name
                        ' For money-management records, StrategyInstanceId holds MMType, not a
                        ' component ID.
                        tmpPortfolioParameterRecord.StrategyInstanceId = pcgrp.MonentMgmtComponent.MMType
                        tmpPortfolioParameterRecord.strategyName = pcgrp.MonentMgmtComponent.Name
                        tmpPortfolioParameterRecord.parm.Name = parmX.Name
                        tmpPortfolioParameterRecord.parm.Value = parmX.Value
                        lAutoMMParms.Add(tmpPortfolioParameterRecord)

                    Next
                End If
            End If

            'load Strategy Parms
            For i As Int32 = 0 To pcgrp.StrategyCount - 1
                For Each parmX In pcgrp.Strategy(i).Parameters()

                    tmpPortfolioParameterRecord.SystemGroupId = pcgrp.GroupID
                    tmpPortfolioParameterRecord.SystemGroupName = pcgrp.Name
                    tmpPortfolioParameterRecord.StrategyInstanceId = pcgrp.Strategy(i).StrategyId
                    tmpPortfolioParameterRecord.strategyName = pcgrp.Strategy(i).StrategyName
                    tmpPortfolioParameterRecord.parm.Name = parmX.Name
                    tmpPortfolioParameterRecord.parm.Value = parmX.Value
                    lAutoStratParms.Add(tmpPortfolioParameterRecord)

                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Collects constraint and portfolio-stop parameters into a single list, with fixed group
    ''' values: constraints use SystemGroupId 0 and name "Constraint", and stops use 1 and
    ''' "Portfolio Stop".
    ''' </summary>
    Private Sub LoadAutoPortfolioParameters(ByRef lAutoPortfolioParms As List(Of PortfolioParameterRecord))

        lAutoPortfolioParms = New List(Of PortfolioParameterRecord)

        Dim tmpPortfolioParameterRecord As PortfolioParameterRecord = Nothing

        If Not mConstraints Is Nothing Then
            For i As Int32 = 0 To mConstraints.Count - 1
                Dim constraint As pcConstraint = mConstraints(i)

                'load constraints parms
                For Each parmX As pcParameter In constraint.Parameters

                    tmpPortfolioParameterRecord.SystemGroupId = 0
                    tmpPortfolioParameterRecord.SystemGroupName = "Constraint"
                    ' The constraint's Type, as an integer, serves as its instance ID, matching
                    ' how ParameterSetAsString links constraints to parameters.
                    tmpPortfolioParameterRecord.StrategyInstanceId = CInt(constraint.Type)
                    tmpPortfolioParameterRecord.strategyName = constraint.TypeName
                    tmpPortfolioParameterRecord.parm.Name = parmX.Name
                    tmpPortfolioParameterRecord.parm.Value = parmX.Value
                    lAutoPortfolioParms.Add(tmpPortfolioParameterRecord)
                Next
            Next
        End If


        If Not mPortStops Is Nothing Then
            For Each stop1 As pcPortfolioStop In mPortStops
                For Each parmX As pcParameter In stop1.Parameters

                    'load portfolio stop parms
                    tmpPortfolioParameterRecord.SystemGroupId = 1
                    tmpPortfolioParameterRecord.SystemGroupName = "Portfolio Stop"
                    tmpPortfolioParameterRecord.StrategyInstanceId = CInt(stop1.ComponentID)
                    tmpPortfolioParameterRecord.strategyName = stop1.Name
                    tmpPortfolioParameterRecord.parm.Name = parmX.Name
                    tmpPortfolioParameterRecord.parm.Value = parmX.Value
                    lAutoPortfolioParms.Add(tmpPortfolioParameterRecord)

                Next
            Next
        End If

    End Sub

#End Region

#Region "Local Functions"

    ''' <summary>
    ''' Builds a message that starts with the engine-initialization error text and a line break,
    ''' then adds one formatted entry per item in ex.Data, each giving the message, group name and
    ''' symbol in that order.
    ''' </summary>
    Private Function FormatException(ByVal ex As TSEngineWrapper.InternalEngineException) As String
        Dim sb As New System.Text.StringBuilder(Resources.ERROR_ENGINE_INITIALIZATION)
        sb.Append(vbCrLf)

        If ex.Data.Count > 0 Then
            For Each entry As DictionaryEntry In ex.Data
                ' Every Data value must be an ErrorDetails; any other type makes CType throw.
                Dim errDetail As TSEngineWrapper.ErrorDetails = CType(entry.Value, TSEngineWrapper.ErrorDetails)
                Dim groupName As String = Resources.PORTFOLIO_UNKNOWN_GROUP
                Dim strSymbol As String = Resources.PORTFOLIO_UNKNOWN_SYMBOL
                Dim wrkgrp As pcGroup = Nothing
                ' A SecurityID of zero or less, or one that no group holds, leaves the
                ' unknown-group and unknown-symbol placeholders in the message.
                If errDetail.SecurityID > 0 Then
                    wrkgrp = GroupBySecurityId(errDetail.SecurityID)
                    If wrkgrp IsNot Nothing Then
                        groupName = wrkgrp.Name
                        strSymbol = wrkgrp.SecurityIDToSymbol(errDetail.SecurityID)
                    End If
                End If

                sb.AppendFormat(Resources.PORTFOLIO_BACKTEST_ERROR_MSG, errDetail.Message, groupName, strSymbol)
            Next
        End If
        Return sb.ToString
    End Function

#End Region

End Class
