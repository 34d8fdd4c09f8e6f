Imports pmDataSetProviders
Imports pmReports
Imports pmStruct
Imports pmStruct.pmData
Imports pmStruct.pmTrade
Imports TSEngineWrapper
Imports pmError.PexErrorLog
Imports System.Text
Imports pmResources
Imports pmInterface
Imports rentevik.DataStructures
Imports rentevik.Interfaces
Imports rentevik.Accessors
Imports rentevik.Conversions
Imports System.Globalization
Imports System.Threading

Partial Public Class pcPortfolio
    Implements TSEngineWrapper.IDataProviderPortfolio
    ' The current progress of this task
    ' The main task activity, used so that we can properly calculate progresss when activities
    ' like the holding period analysis are added.
    ' An object to report progress when necessary
    ' White to record Walk Forward Values in the Applog.txt file
    ' Event declaration for notifying listeners at the end of the bar.
    Public Event BarComplete2 As BarComplete2EventHandler


    ' List holding orders that have been placed but not filled.  Keeping track of these is
    ' necessary for correct 


    ' Fields to support porfolio level stops





    ''' <summary>
    ''' Handler for PreFillOrder events
    ''' </summary>
    ''' <param name="theData"></param>
    ''' <returns></returns> 
    Private Function tsPreFillOrder(ByRef theData As CTradeOrderEvent) As Boolean Handles mAnalysisEngine.OnPreFillOrder
        ' An event for a group ID not found in mGroups skips all tracking and returns False, so
        ' the engine handles the fill itself.
        Dim grp As pcGroup = GroupById(theData.GroupID)
        If Not grp Is Nothing Then
            Try
                Return grp.tsPreFillOrder(theData)
            Catch ex As Exception
                ' The exception is not rethrown into the engine. Setting bCancelRunning makes the
                ' next tsBarStart or tsBarEnd send the abort command.
                pmError.PexErrorLog.Write("pcPortfolio.tsPreFillOrder requesting cancellation because of internal errors")
                pmError.PexErrorLog.Write("    Error Details: " & ex.Message)
                pmError.PexErrorLog.Write("    Stack: " & ex.StackTrace)
                bCancelRunning = True
            End Try
        End If
        Return False
    End Function

#Region "pcPortfolio.tsNewOrder"
    ''' <summary>
    ''' This function is called by the engine when an order is commited.
    ''' </summary>
    ''' <param name="theData">The data passed to us specifying the characteristics of the order</param>
    ''' <returns>True if the order was handled and False if the engine should handle it</returns>
    ''' <remarks>The main part of this function keeps track of orders until a fill happens.  It
    ''' also calls into the handler of the strategy group if there is one.
    ''' </remarks>
    Private Function tsNewOrder(ByRef theData As CTradeOrderEvent) As Boolean Handles mAnalysisEngine.OnNewOrder
        Dim grp As pcGroup = GroupById(theData.GroupID)
        If Not grp Is Nothing Then
            Try
                ' We are handling the entry and reversal orders, exit orders are ignored
                If theData.IsEntryOrder Or theData.OrderFillType = OrderFillTypeEnum.fillReverse Then
                    ' Create a new order structure to save the data so that it is available
                    ' to the strategy group when it adds a position when the fill happens.
                    ' The order is added to the flat list of all open orders.
                    Dim theOrder As PortfolioOpenOrder
                    theOrder.StrategyGroupID = grp.GroupID
                    Dim thePrice As pcPrice = grp.SecurityIDToPrice(theData.SecurityID)
                    theOrder.PriceID = thePrice.PriceID
                    theOrder.InstrumentID = thePrice.InstrumentID
                    theOrder.Symbol = thePrice.Instrument.Symbol
                    theOrder.IsLong = theData.IsLongOrder
                    theOrder.IsEntry = theData.IsEntryOrder
                    theOrder.IsReversal = theData.OrderFillType = OrderFillTypeEnum.fillReverse
                    theOrder.Quantity = theData.Quantity
                    theOrder.TargetPrice = theData.TargetPrice
                    theOrder.BarDate = CurrentBarDate()
                    ' Here we add a position for the order to the Positions Object - this is tentative
                    ' as it has not been filled yet.
                    theOrder.AmountCommitted = Positions.AddPosition(grp, thePrice, theData, True)

                    ' All open orders are added to the list in the portfolio used for tracking them
                    mPortfolioOpenOrders.Add(theOrder)
                End If

                ' The group handler sees every order, exits included, although only entries and
                ' reversals go into mPortfolioOpenOrders.
                Return grp.tsNewOrder(theData)

            Catch ex As Exception
                pmError.PexErrorLog.Write("pcPortfolio.tsNewOrder requesting cancellation because of internal errors")
                pmError.PexErrorLog.Write("    Error Details: " & ex.Message)
                pmError.PexErrorLog.Write("    Stack: " & ex.StackTrace)
                bCancelRunning = True
            End Try
        End If
        Return False
    End Function
#End Region

#Region "pcPortfolio.tsOrderFilled"
    ''' <summary>
    ''' This function is called by the engine when an order has been filled.
    ''' </summary>
    ''' <param name="theData">The data passed to us specifying the characteristics of the filled order</param>
    ''' <returns>True if the order was handled and False if the engine should handle it</returns>
    ''' <remarks>The main part of this function keeps track of orders until a fill happens.  It
    ''' also calls into the handler of the strategy group if there is one.
    ''' </remarks>
    Private Function tsOrderFilled(ByRef theData As CTradeOrderEvent) As Boolean Handles mAnalysisEngine.OnOrderFilled
        Dim grp As pcGroup = GroupById(theData.GroupID)
        If Not grp Is Nothing Then
            Try
                ' Find the order in the open orders list, remove it and pass the data
                ' to the strategy group.
                RemoveOpenOrder(grp, theData)
                Return grp.tsOrderFilled(theData)
            Catch ex As Exception
                pmError.PexErrorLog.Write("pcPortfolio.tsOrderFilled requesting cancellation because of internal errors")
                pmError.PexErrorLog.Write("    Error Details: " & ex.Message)
                pmError.PexErrorLog.Write("    Stack: " & ex.StackTrace)
                bCancelRunning = True
            End Try
        End If
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Handles the bar start event from the engine
    ''' </summary>
    ''' <param name="theRuntimeEventData">A structure containing all information related to the bar start</param>
    ''' <returns>True if the bar start processing resulted in commands for
    ''' the engine to excute.  The commands can be things like order placement
    ''' changes.  Returning true will make the engine call the GetCommands method
    ''' of this class.</returns>
    ''' <remarks></remarks>
    Private Function tsBarStart(ByRef theRuntimeEventData As RuntimeEventData) As Boolean Handles mAnalysisEngine.OnBarStart
        ' i is used only by the debug ranking loop below.
        Dim i As Integer


        ' This routine is called for each group thus it will be called a lot of times
        ' for each bar. We need a method to determine when we start a new bar so
        ' we can perform some initialization that has to happend once per bar.
        ' This method is based on the assumption that groups are ordered in the same way for
        ' all bar start events and that the group ID for the first group is always the
        ' lowest available in the list. From my experience, the first assumption holds true
        ' as long as the portfolio does not change during an optimization. We take care
        ' of the portfolio changes that might happen during live.  The second assumption
        ' should always hold true.


        ' Here we are performing a short circuit check that in many cases
        ' can save us some processing time. We know what is the ending date
        ' of our processing interval thus we can block anything that is coming in
        ' after the end date. There is an assumption in the code that a steady flow
        ' of events is coming in from the engine. This assumption might break now that
        ' we short circuit the processing.


        If theRuntimeEventData.BarStart > mBacktestingRange.EndDate Then
            ' We are blocking any events beyond the enddate.
            Return False
        End If

        ' mCurrentBar is incremented only when a new bar starts, so the culture is set on every
        ' group event while it is 0 or 1, not just once.
        If mCurrentBar <= 1 Then
            ' We are using the locale settings configured for the application so that numbers and
            ' dates are formatted and parsed in a consistent way while the engine is running.
            Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo(pmDataSetProviders.tsiCustomization.Instance().UILocaleID)
            Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo(pmDataSetProviders.tsiCustomization.Instance().UILocaleID)
        End If

        ' This is the flag variable, indicating which performs commands on complete
        ' so that we communicate back to the engine.
        Dim isCommandFired As Boolean = False
        ' This is the actual bar we are currently processing
        Dim curDate As DateTime = CurrentBarDate()

        ' This stays empty unless this event starts a new bar, so the debug line then logs a blank
        ' progress column.
        Dim progressReportingStr As String = ""

        ' This runs on every group event, not once per bar. The only orders that survive are those
        ' whose instrument price is flagged missing.
        ClearOpenOrders()

        ' This is checked before the group lookup, so a cancellation requested in any order
        ' handler aborts on the next bar event, whichever group it is for.
        If bCancelRunning Then
            pmError.PexErrorLog.Write("pcPortoflio.tsBarStart - cancellation has been requested, passing into the engine")
            theRuntimeEventData.AddCmdAbortExecution()
            Return True
        End If

        ' Here an unknown group aborts the whole run, while tsBarEnd just returns False for one.
        Dim grp As pcGroup = GroupById(theRuntimeEventData.GroupID)
        If grp Is Nothing Then
            theRuntimeEventData.AddCmdAbortExecution()
            Return True
        End If

        Try

            ' Bars dated before the backtesting start only set mWFBlockSignals and return. No bar
            ' is added, so mCurrentBar counts only bars inside the range. Only the date part is
            ' compared, so every bar on the start date passes.
            If mIsWalkForwardOptimization Then
                If mBacktestingRange.StartDate > theRuntimeEventData.BarStart.Date Then
                    mWFBlockSignals = True
                    Return False
                Else
                    mWFBlockSignals = False
                End If
            End If

            WriteBacktestLog(" Start Bar for " & theRuntimeEventData.BarStart.ToString("yyyyMMdd HHmm") & " in group " & grp.Name)

            If mLogWFEvents Then
                pmError.PexErrorLog.WriteWFLog(" Start WF Bar for " & theRuntimeEventData.BarStart.ToString("yyyyMMdd HHmm") & " in group " & grp.Name, dspLogCfg.IsEnabledWalkForwardQALogs)
            End If

            ' Engine has been restarted
            If curDate > theRuntimeEventData.BarStart Then
                WriteBacktestLog("***************************************************************************")
                WriteBacktestLog("***************************************************************************")
                WriteBacktestLog("*****          The TradeStation Engine has restarted                  *****")
                WriteBacktestLog("***************************************************************************")
                WriteBacktestLog("***************************************************************************")
                ' We need this value to be cleared
                curDate = Nothing

                ' Let's reset current back test by deleting all bar and trade related information.
                ResetCurrentBacktest()

            End If

            ' Processing new bar here. Bar date is Nothing when processing first bar
            ' or is equal to current update date when we process a new bar that needs to 
            ' be processed.
            If curDate < theRuntimeEventData.BarStart Then
                ' Set current bar date to the bar that is coming in
                curDate = theRuntimeEventData.BarStart
                '  Increment bar count - this variable so far is used only  
                '  in the process of calculating analysis results.
                mCurrentBar += 1

                ' This runs once per new bar, before the groups, positions and equity are
                ' initialized for it.
                AddBar(curDate)

                ' While mNextTradePeriod is still its default, every bar satisfies curDate >=
                ' mNextTradePeriod, so the first bar takes the Nothing branch.
                If mMode = pmData.enumTradingMode.WalkForward AndAlso curDate >= mNextTradePeriod Then
                    If mNextTradePeriod = Nothing Then
                        ' Clear the WF Logs
                        pmError.PexErrorLog.ClearWFLog()
                        mWFBlockSignals = True
                        ' The first bar opens an in-sample window with signals blocked. With
                        ' mWFBacktestPeriod = 90 and a first bar on day D, signals stay blocked
                        ' until the first bar on or after D+90.
                        mNextTradePeriod = curDate.Date.AddDays(mWFBacktestPeriod)

                    Else
                        mWFBlockSignals = False
                        ' create a new back test range.
                        Dim wfBackTestRange As New pcBacktestHistoryRange(curDate.Date.AddDays(-1), 0, mWFBacktestPeriod, False)

                        ' Out-of-sample periods are numbered from 1. The number is stored with the
                        ' execution ID by AddExecWFSettings.
                        mWFPeriod += 1


                        mWFOptimizedParameters = PerformWalkForwardOptimization(wfBackTestRange, ProgressReporterOperationDetail)
                        ' ResetGroupInputsForWF runs only for events whose curDate equals this
                        ' date, so only the bar that triggered the optimization pushes the new
                        ' inputs.
                        mWFOptimizedParametersBarStartDate = curDate


                        ' With mWFTradePeriod = 30 and this bar on day D, the next optimization
                        ' happens on the first bar on or after D+30.
                        mNextTradePeriod = curDate.Date.AddDays(mWFTradePeriod)

                        Dim dspGeneticAlgoritm As New dspAnalysis
                        ' The stored period ends the day before the next trade period, e.g. D to
                        ' D+29 for 30 days, so consecutive periods do not overlap.
                        dspGeneticAlgoritm.AddExecWFSettings(Me.mExecutionID, mWFPeriod, curDate.Date, mNextTradePeriod.AddDays(-1), Me.ParameterSetAsString(mWFOptimizedParameters))
                    End If
                End If


                'Write new bar processing
                progressReportingStr = "*** New Bar " & curDate.ToString("yyyyMMdd HHmm")

                ' Call new group handler for all groups in the same order as they have been
                ' added to the portfolio.
                For Each grp_loopVariable As pcGroup In mGroups
                    Call grp_loopVariable.InitializeCurrentBar(curDate)
                Next

                ' Resets all positions for a new bar
                Positions.InitializePositionsForNewBar()

                'This updates the group asset list and adds/removes assets upon change
                'the positions
                Equity.InitializeGroupInstruments(curDate)

                ' Update equity series for all BOT instruments.  All others are
                ' updated when they are added to the positions object in tsOrderFilled
                Equity.Update(mCurrentBar, Positions, False)

                ' Here we are processing and initializing the portfolio stops going into a new bar.
                If IsPortStopsEnabled() Then
                    ' Update range parameters for portfolio stops where the value is based on
                    ' a range.  Also updates the adjusted stop value based on any previous
                    ' trailing stop logic.
                    Try
                        InitializePortfolioStopNewBar(curDate)
                        ' True selects bar-start evaluation. tsBarEnd passes False.
                        checkPortfolioStops(mCurrentBar, curDate, True)
                    Catch ex As Exception
                        pmError.PexErrorLog.Write("pcPortfolio.OnBarStart - Error in CheckPortfolioStops on bar " & mCurrentBar.ToString & " " & curDate.ToShortDateString & " " & curDate.ToShortTimeString)
                        ' Rethrown to the outer catch, which logs again and sends the abort
                        ' command.
                        Throw ex
                    End Try

                    If mPortfolioStopTradingBlock Then
                        If Positions.Count > 0 Then
                            ' Send a command to close all positions
                            Dim securities As List(Of SecurityID) = GetPositionsToExit()
                            ' GetPositionsToExit skips securities already in mPortStopExitList, so
                            ' each position gets at most one close command. An empty list means
                            ' every exit was already sent.
                            If securities.Count > 0 Then
                                theRuntimeEventData.AddCmdClosePositions(securities)
                                isCommandFired = True
                            End If
                        End If
                    End If
                End If

                'Raises BarComplete2 event to interested subscribers
                RaiseEvent BarComplete2(curDate)

                If Not IsNothing(mCurrentTask) Then
                    ' Progress is measured in days of the bar date, but ReportProgress reads it
                    ' from mMainTask, not mCurrentTask.
                    mCurrentTask.Current = dspConverter.ConvertDateToDays(curDate)
                    ReportProgress(Nothing)
                End If

            End If

            If mMode = pmData.enumTradingMode.WalkForward Then
                ' This sits outside the new-bar block, so each group's own bar-start event on the
                ' re-optimization bar resets that group's inputs. Later bars compare unequal and
                ' skip it.
                If Me.mWFOptimizedParametersBarStartDate = curDate Then
                    isCommandFired = ResetGroupInputsForWF(theRuntimeEventData, grp) Or isCommandFired
                End If
            End If


            ' Now let's calculate the ranking permutation and store it in the indexes.
            ' It is important that this happend only when there is a ranking method.
            ' If using the order of execution then no ranking is performed and we don not want to
            ' reorder the index array. For each group that is processed we need to initialize the flag
            ' that is used to determine if we ranked.
            Dim theRankingOrder As New List(Of SecurityID)
            ' PerformGroupRanking fills theRankingOrder. When it returns False, no order command
            ' is sent and the engine keeps its execution order.
            If grp.PerformGroupRanking(theRankingOrder, False) Then
                'Marker for WaterMark analysis Algorithm. Send command to change index order
                Dim sTest As String
                Dim rkOrder As Integer = 0

                If dspLogCfg.DebugLogsEnabled Then
                    Dim aTemp As List(Of String) = New List(Of String)
                    aTemp.Clear()
                    aTemp.Add("NewRanking")
                    'Add the new Ranking
                    For i = 0 To theRankingOrder.Count - 1
                        ' theRankingOrder supplies only the count here. The symbols and rank
                        ' indexes come from the group's own lists at the same position.
                        sTest = grp.TradeSymbolList(i)
                        rkOrder = grp.RankOrderdedInstruments(i)
                        If grp.RankBlockedInstruments.Contains(rkOrder) Then
                            sTest = sTest & "(X)"
                        End If
                        'Append to the ranking list
                        aTemp.Add(sTest)
                    Next
                    'Writes the new Ranking
                    WriteTabbedData(aTemp, "EventList.txt")
                End If
                ' Setting isCommandFired makes the engine call GetCommands so the new order is
                ' applied.
                theRuntimeEventData.AddCmdSetOrder(theRankingOrder)
                isCommandFired = True

            End If

        Catch ex As Exception
            pmError.PexErrorLog.Write("pcPortfolio.tsBarStart requesting cancellation because of internal errors")
            pmError.PexErrorLog.Write("    Error Details " & ex.Message)
            pmError.PexErrorLog.Write("    Stack" & ex.StackTrace)
            ' An exception in per-bar processing aborts directly instead of going through
            ' bCancelRunning.
            theRuntimeEventData.AddCmdAbortExecution()
            Return True
        End Try

        ' This is logged for every event that gets this far, including those that did not start a
        ' new bar. curDate then holds the last processed bar.
        If dspLogCfg.DebugLogsEnabled Then
            Dim aTemp2 As New List(Of String)
            aTemp2.Clear()
            aTemp2.Add("BarStart")
            aTemp2.Add(theRuntimeEventData.BarStart.ToString("MM/dd/yyyy"))
            aTemp2.Add(theRuntimeEventData.BarStart.ToString("HHmm"))
            aTemp2.Add(grp.GroupID.ToString)
            aTemp2.Add(grp.Name)
            aTemp2.Add(mCurrentBar.ToString())
            aTemp2.Add(curDate.ToString("MM/dd/yyyy"))
            aTemp2.Add(curDate.ToString("HHmm"))

            aTemp2.Add("")
            aTemp2.Add(progressReportingStr)
            aTemp2.Add("")
            aTemp2.Add("")
            aTemp2.Add("")
            aTemp2.Add("")
            aTemp2.Add("")
            WriteTabbedData(aTemp2, "EventList.txt")
        End If


        Return isCommandFired
    End Function

    ''' <summary>
    ''' Handles the bar end event from the engine
    ''' </summary>
    ''' <param name="theRuntimeEventData">A structure containing all information related to the bar end event</param>
    ''' <returns>True if the engine should call the GetCommands method
    ''' after processing of a bar end, False if not</returns>
    ''' <remarks></remarks>
    Private Function tsBarEnd(ByRef theRuntimeEventData As RuntimeEventData) As Boolean Handles mAnalysisEngine.OnBarEnd
        ' This is a short circiuting check.  If we are processing something beyond
        ' the end range, the we will not perform the end bar and simply return.
        If theRuntimeEventData.BarStart > mBacktestingRange.EndDate Then
            ' We are blocking any events beyond the enddate.
            Return False
        End If

        Dim grp As pcGroup = GroupById(theRuntimeEventData.GroupID)

        ' Here we are adding a flag to track if commands are send
        ' for the engine to process. This would simplify the decision
        ' to call or not the GetCommand Function of the engine.
        Dim blnCommandsAdded As Boolean = False


        ' Unlike tsBarStart, an unknown group here is ignored rather than aborting the run.
        If grp Is Nothing Then Return False

        Dim aux As DateTime = theRuntimeEventData.BarStart

        If mIsWalkForwardOptimization Then
            If mBacktestingRange.StartDate > theRuntimeEventData.BarStart.Date Then
                mWFBlockSignals = True
                Return False
            Else
                mWFBlockSignals = False
            End If
        End If

        If dspLogCfg.DebugLogsEnabled Then
            Dim aTemp As New List(Of String)
            aTemp.Clear()
            aTemp.Add("BarEnd")
            aTemp.Add(aux.ToString("MM/dd/yyyy"))
            aTemp.Add(aux.ToString("HHmm"))
            aTemp.Add(grp.GroupID.ToString)
            aTemp.Add(grp.Name)
            aTemp.Add(mCurrentBar.ToString())
            aTemp.Add("")
            aTemp.Add("")
            aTemp.Add("")
            aTemp.Add("")
            aTemp.Add("")
            aTemp.Add("")
            aTemp.Add("")
            aTemp.Add("")
            aTemp.Add("")
            WriteTabbedData(aTemp, "EventList.txt")
        End If

        ' mCurrentBar is not advanced at bar end, so this is the same number the matching bar
        ' start used.
        WriteBacktestLog(" End Bar ", mCurrentBar.ToString(), " for ", aux.ToString("yyyyMMdd HHmm"))

        If bCancelRunning Then
            pmError.PexErrorLog.Write("pcPortoflio.tsBarEnd - cancellation has been requested, passing into the engine")
            theRuntimeEventData.AddCmdAbortExecution()
            Return True
        End If

        ' This line of code resets the flag setting when a ranking has been performed for the current group.
        ' It is important as it needs to start with a predefined value.
        grp.ResetRankingFlag()

        ' We must reset the position pricing to no-op mode so that the update equity
        ' uses close price for all marking to market
        Try
            Positions.UseOpenPriceForValuation = False
            ' Passing True marks the end-of-bar valuation. tsBarStart passes False after the
            ' open-price update.
            Equity.Update(mCurrentBar, Positions, True)
        Catch ex As Exception
            Dim PosCount As Integer = 0
            If Not Positions Is Nothing Then
                PosCount = Positions.Count
            End If
            pmError.PexErrorLog.Write("pcPortfolio.tsEndBar Error in processing equity update on bar " & mCurrentBar.ToString & " " & aux.ToShortDateString & " " & aux.ToShortTimeString & " for " & Convert.ToString(PosCount) & " positions.")
            pmError.PexErrorLog.Write(ex)
            theRuntimeEventData.AddCmdAbortExecution()
            Return True
        End Try


        ' This runs only after equity has been updated successfully for this bar.
        Positions.UpdateHighLoDaysOut(mCurrentBar)

        ' Here we are processing and initializing the portfolio stops at the EOD.
        If IsPortStopsEnabled() Then
            Try
                ' Update range parameters for portfolio stops where the value is based on
                ' a range.  Also updates the adjusted stop value based on any previous
                ' trailing stop logic.
                InitializePortfolioStopNewBar(theRuntimeEventData.BarStart)
                ' Exits will always be market fills.  So, we use next open as trigger for the end bar
                ' processing.
                checkPortfolioStops(mCurrentBar, theRuntimeEventData.BarStart, False)
                ' Exits are sent as close-position commands. GetPositionsToExit keeps a security
                ' from being sent twice.
                If mPortfolioStopTradingBlock Then
                    If Positions.Count > 0 Then
                        ' Send a command to close all positions.
                        Dim securities As List(Of SecurityID) = GetPositionsToExit()

                        If securities.Count > 0 Then
                            theRuntimeEventData.AddCmdClosePositions(securities)
                            blnCommandsAdded = True
                        End If
                    End If
                End If
            Catch ex As Exception
                pmError.PexErrorLog.Write("pcPortfolio.tsEndBar Error in PortfolioStops on bar " & mCurrentBar.ToString & " " & aux.ToShortDateString & " " & aux.ToShortTimeString)
                pmError.PexErrorLog.Write("  Stack" & ex.StackTrace)
                theRuntimeEventData.AddCmdAbortExecution()
                Return True
            End Try
        End If

        Try
            ' Drawdown uses positions already marked at close above, so it must stay after
            ' Equity.Update.
            Equity.CalculateGroupInstrumentDrawdown(Positions, aux)
        Catch ex As Exception
            pmError.PexErrorLog.Write("pcPortfolio.tsEndBar Error in CalculateGroupInstrumentDrawdown on bar " & mCurrentBar.ToString & " " & aux.ToShortDateString & " " & aux.ToShortTimeString)
            pmError.PexErrorLog.Write("    Stack" & ex.StackTrace)
            theRuntimeEventData.AddCmdAbortExecution()
            Return True
        End Try

        ' This is True only when close-position commands were added in this call.
        Return blnCommandsAdded

    End Function

    ''' <summary>
    ''' Pushes the latest walk-forward parameters for one group. Strategy parameters become one
    ''' SetStrategyInputs command per strategy name, and all other types are applied at once through
    ''' SetPortfolioParameterValue. Returns True only if a command was added.
    ''' </summary>
    Private Function ResetGroupInputsForWF(ByRef theRuntimeEventData As RuntimeEventData, ByRef grp As pcGroup) As Boolean
        Dim retVal As Boolean = False

        ' mWFOptimizedParameters is Nothing until the first optimization has run, and then nothing
        ' is reset.
        If Not mWFOptimizedParameters Is Nothing Then

            Call pmError.PexErrorLog.WriteWFLog("Resetting parameters on affected strategies on bar " & Convert.ToString(theRuntimeEventData.BarStart) & " for GroupID = " & Convert.ToString(theRuntimeEventData.GroupID), dspLogCfg.IsEnabledWalkForwardQALogs)

            Dim grpID As Integer = grp.GroupID
            Dim dict As New Dictionary(Of String, List(Of CStrategyInput))
            Dim commandInputs As List(Of CStrategyInput) = Nothing
            For Each parameter In mWFOptimizedParameters
                ' Parameters are matched to the group by SystemGroupIDX against GroupID.
                ' Parameters for other groups wait for those groups' own events.
                If grpID = parameter.SystemGroupIDX Then

                    If parameter.PortParameterType = pmStruct.pmData.enumPortfolioParameterType.Strategy Then
                        'find the strategy name
                        Dim strategyName As String = grp.StrategyName(parameter.SystemGroupStrategyIDX)
                        Dim itm As New CStrategyInput
                        itm.Name = parameter.PName
                        itm.Value = Convert.ToString(parameter.CurrentValue)
                        Call pmError.PexErrorLog.WriteWFLog("  Strategy=" & strategyName & " Parm=" + itm.Name & " Value=" + itm.Value, dspLogCfg.IsEnabledWalkForwardQALogs)

                        ' Inputs are keyed by strategy name, so two strategy indexes with the same
                        ' name end up in one command.
                        If dict.ContainsKey(strategyName) = False Then
                            commandInputs = New List(Of CStrategyInput)
                            commandInputs.Add(itm)
                            dict.Add(strategyName, commandInputs)
                        Else
                            dict(strategyName).Add(itm)
                        End If

                    Else

                        ' This takes effect immediately, without an engine command, so it does not
                        ' affect the return value.
                        SetPortfolioParameterValue(parameter)

                    End If

                End If
            Next

            If dict.Count > 0 Then

                retVal = True

                For Each cmdSet As KeyValuePair(Of String, List(Of CStrategyInput)) In dict
                    theRuntimeEventData.AddCmdSetStrategyInputs(cmdSet.Key, cmdSet.Value)
                Next
            End If


            Call pmError.PexErrorLog.WriteWFLog("****************************************************", dspLogCfg.IsEnabledWalkForwardQALogs)
            Call pmError.PexErrorLog.WriteWFLog("****************************************************", dspLogCfg.IsEnabledWalkForwardQALogs)
            Call pmError.PexErrorLog.WriteWFLog("", dspLogCfg.IsEnabledWalkForwardQALogs)

        End If

        Return retVal

    End Function

#Region "OpenOrdersList"
    ''' <summary>
    ''' Walks backwards so RemoveAt does not shift entries not yet visited. Orders whose group or
    ''' price cannot be found are kept, and so are those whose price is missing.
    ''' </summary>
    Private Sub ClearOpenOrders()
        For i As Integer = mPortfolioOpenOrders.Count - 1 To 0 Step -1

            Dim grp As pcGroup = GroupById(mPortfolioOpenOrders(i).StrategyGroupID)
            If Not grp Is Nothing Then

                Dim price As pcPrice = grp.InstrumentPrices(mPortfolioOpenOrders(i).InstrumentID)
                If Not price Is Nothing Then
                    If price.IsMissing = False Then
                        mPortfolioOpenOrders.RemoveAt(i)
                    End If
                End If
            End If


        Next
    End Sub
    ''' <summary>
    ''' Builds a match key from the fill. At most one entry is removed, and a fill with no matching
    ''' open order changes nothing.
    ''' </summary>
    Private Sub RemoveOpenOrder(ByRef grp As pcGroup, ByRef theData As TSEngineWrapper.CTradeOrderEvent)
        Dim theOrder As PortfolioOpenOrder
        theOrder.StrategyGroupID = grp.GroupID
        Dim thePrice As pcPrice = grp.SecurityIDToPrice(theData.SecurityID)
        theOrder.InstrumentID = thePrice.InstrumentID
        theOrder.IsLong = theData.IsLongOrder
        theOrder.Quantity = theData.Quantity

        ' Scanning from the end removes the most recently added matching order first.
        For i = mPortfolioOpenOrders.Count - 1 To 0 Step -1
            If mPortfolioOpenOrders(i).StrategyGroupID = theOrder.StrategyGroupID And mPortfolioOpenOrders(i).InstrumentID = theOrder.InstrumentID And mPortfolioOpenOrders(i).IsLong = theOrder.IsLong And mPortfolioOpenOrders(i).Quantity = theOrder.Quantity Then
                mPortfolioOpenOrders.RemoveAt(i)
                Return
            End If
        Next
    End Sub

#End Region

#Region "Private Helper Methods"
    ''' <summary>
    ''' mPortStopExitList lasts across bars, so a security already exited by a portfolio stop is
    ''' never returned again. The trace line is written even when nothing new is exited.
    ''' </summary>
    Private Function GetPositionsToExit() As List(Of SecurityID)
        Dim retBTCollection As New List(Of SecurityID)

        If Positions.Count > 0 Then


            Dim tickerList As New StringBuilder()


            'If defined portfolio SL level is reached  generate a market order to each instrument (only once)
            Dim securityID As SecurityID
            For i As Integer = 0 To Positions.Count - 1
                If Not mPortStopExitList.Contains(Positions.Items(i).SecurityId) Then
                    securityID = New SecurityID(Positions.Items(i).SecurityId)
                    retBTCollection.Add(securityID)
                    mPortStopExitList.Add(Positions.Items(i).SecurityId)
                    tickerList.Append(Positions.Items(i).Symbol).Append(" ")
                End If
            Next
            AddTraceLog(CurrentBar(), 0, pmStruct.pmData.enumTraceLogType.meLogPS, "Exit positions " & tickerList.ToString)
        End If

        Return retBTCollection

    End Function
#End Region

    ''' <summary>
    ''' This does nothing unless both the main task and the reporter are set. Progress always comes
    ''' from mMainTask, so added activities such as holding period analysis count toward the total.
    ''' </summary>
    Private Sub ReportProgress(Optional ByVal theStatusMessage As String = Nothing)
        If IsNothing(mMainTask) = False AndAlso IsNothing(mProgressReporter) = False Then
            mProgressReporter.Update(mMainTask.GetProgress, theStatusMessage)
        End If
    End Sub

End Class
