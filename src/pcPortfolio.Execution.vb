Imports System.ComponentModel
Imports TSEngineWrapper
Imports rentevik.Interfaces
Imports pmStruct
Imports pmDataSetProviders
Imports System.Text

Partial Public Class pcPortfolio
    Implements TSEngineWrapper.IDataProviderPortfolio

#Region "Internal Variable Declarations"

#Region "User Specified Options"

#End Region

#Region "Operational Variables"
#End Region

#Region "Execution Variables"


#End Region

#End Region


#Region "Internal Methods to Reset Pricebars"
    Private Sub ResetPriceBars()
        If Not IsNothing(mCurrentTask) Then ' set granular position: data load takes about 30% of the execution time
            mCurrentTask.Current = 0
            ReportProgress(Nothing)
            mCurrentTask.MyMax = 0
            ' iterate through all single bar groups to find number of price bars

            For Each aGroup As pcGroup In mGroups
                ' The total counts every RankingPrices entry, even when RankingPricesDataSeries is
                ' 1 or less and those entries are never stepped through. The step counts can
                ' therefore fall short of MyMax.
                mCurrentTask.MyMax = mCurrentTask.MyMax + aGroup.Prices.Length + If(IsNothing(aGroup.RankingPrices), 0, aGroup.RankingPrices.Length)
            Next
        End If

        AnalysisEngineSession.RetrieveDataAccessIf(False)

        For Each aGroup As pcGroup In mGroups
            For lcv As Integer = 0 To aGroup.Prices.Length - 1
                ' Retrieve price data for each item in the group

                ' This will cause the underlying calls to graph the instrument
                '  into the objects
                Dim mySec As New TSEngineWrapper.SecurityID(aGroup.SetSymbolID(aGroup.Prices(lcv).PriceID, aGroup.PriceDataStream(aGroup.Prices(lcv).PriceID)))
                pmError.PexErrorLog.WriteArgs("Resetting price streams for ", aGroup.Prices(lcv).Instrument.Symbol, " (", mySec.Value.ToString, ")")
                Try
                    ' A failure is logged and the loop moves on to the next price stream.
                    aGroup.Prices(lcv).ResetPriceBars()
                Catch e As Exception
                    pmError.PexErrorLog.WriteArgs("Failed to reset price bar stream for ", aGroup.Prices(lcv).Instrument.Symbol, " (", mySec.Value.ToString, ")")
                    pmError.PexErrorLog.Write(e)
                End Try
                If Not IsNothing(mCurrentTask) Then ' set granular position: data load takes about 30% of the execution time
                    mCurrentTask.Current += 1
                    ReportProgress(Nothing)
                End If
            Next
            ' reset the ranking data if there is ranking data available.
            If aGroup.RankingPricesDataSeries > 1 Then
                Dim mySec As New TSEngineWrapper.SecurityID
                For lcv As Integer = 0 To aGroup.RankingPrices.Length - 1
                    ' Retrieve price data for each item in the group
                    Dim rankingID As Integer = aGroup.Prices(aGroup.TradingInstrumentIDX(lcv)).PriceID

                    mySec = New TSEngineWrapper.SecurityID(aGroup.SetSymbolID(rankingID, 1))
                    ' mMissingSymbols is created in LoadPrices, so LoadPrices must have run before
                    ' this. The lookup builds the key from the trading instrument on data stream
                    ' 1, so it matches only entries added for that stream.
                    If Not mMissingSymbols.Contains(mySec.Value) Then
                        If aGroup.RankingPrices(lcv) IsNot Nothing Then
                            Dim rankingSec As New TSEngineWrapper.SecurityID(aGroup.SetRankingSymbolID(aGroup.RankingPrices(lcv).PriceID))
                            Try
                                aGroup.RankingPrices(lcv).ResetPriceBars()
                            Catch e As Exception
                                pmError.PexErrorLog.WriteBTLog("There are no ranking prices available for " & aGroup.RankingPrices(lcv).Instrument.Symbol & " (" & aGroup.SecurityIDToPriceID(rankingSec.Value).ToString & ")", Nothing)
                                pmError.PexErrorLog.Write(e)
                            End Try
                        End If
                    End If
                    If Not IsNothing(mCurrentTask) Then ' set granular position: data load takes about 30% of the execution time
                        mCurrentTask.Current += 1
                        ReportProgress(Nothing)
                    End If
                Next
            End If
        Next
        If Not IsNothing(mCurrentTask) Then ' set granular position: data load takes about 30% of the execution time
            ' Forces the bar to 100% even when the per-item increments did not reach MyMax.
            mCurrentTask.Current = mCurrentTask.MyMax
            ReportProgress(Nothing)
        End If
    End Sub
#End Region

    Private Sub LoadPrices()
        Dim MarketData As New Cache

        mMissingSymbols = New List(Of UInt32)
        Dim theDataAccess As TSEngineWrapper.IDataAccess


        If Not IsNothing(mCurrentTask) Then ' set granular position: data load takes about 30% of the execution time
            mCurrentTask.Current = 0
            ReportProgress(Nothing)
            mCurrentTask.MyMax = 0
            ' iterate through all single bar groups to find number of price bars

            For Each aGroup As pcGroup In mGroups
                mCurrentTask.MyMax = mCurrentTask.MyMax + aGroup.Prices.Length + If(IsNothing(aGroup.RankingPrices), 0, aGroup.RankingPrices.Length)
            Next
        End If

        theDataAccess = AnalysisEngineSession.RetrieveDataAccessIf(False)

        For Each aGroup As pcGroup In mGroups
            ' Only raises the stored maximum and never lowers it.
            If aGroup.BarsRequired > aGroup.MaxBarsRequiredForOptimization Then
                ReportProgress(pmResources.Properties.Resources.DISPLAY_PROGRESS_LOADING_PRICES)
                aGroup.MaxBarsRequiredForOptimization = aGroup.BarsRequired
            End If
            For lcv As Integer = 0 To aGroup.Prices.Length - 1
                ' Retrieve price data for each item in the group

                ' This will cause the underlying calls to graph the instrument
                '  into the objects
                Dim mySec As New TSEngineWrapper.SecurityID(aGroup.SetSymbolID(aGroup.Prices(lcv).PriceID, aGroup.PriceDataStream(aGroup.Prices(lcv).PriceID)))

                Dim mysymbol As String = aGroup.SecurityIDToSymbol(mySec.Value)
                Dim thePriceSeries = New rentevik.DataManagement.PriceSeries(mySec, theDataAccess, mExecutionID)
                pmError.PexErrorLog.WriteArgs("Retrieving price streams for ", aGroup.Prices(lcv).Instrument.Symbol, " (", mySec.Value.ToString, ")")
                Try
                    MarketData.GetPriceBar(thePriceSeries, aGroup, aGroup.Prices(lcv), RequestType.Normal)
                    ' mFirstDate and mLastDate are only widened here and never reset. They must
                    ' already hold a late and an early date for this range to reflect the loaded
                    ' bars.
                    If aGroup.Prices(lcv).FirstDate < mFirstDate Then
                        mFirstDate = aGroup.Prices(lcv).FirstDate
                    End If
                    If aGroup.Prices(lcv).LastDate > mLastDate Then
                        mLastDate = aGroup.Prices(lcv).LastDate
                    End If
                    pmError.PexErrorLog.WriteArgs("-- First Bar Date ", mFirstDate.ToShortDateString(), " ", mFirstDate.ToShortTimeString(), " Last Bar Date ", mLastDate.ToShortDateString(), " ", mLastDate.ToShortTimeString())
                    ' Sessions are fetched only when the series has none, so sessions that are
                    ' already set are kept.
                    If aGroup.Prices(lcv).Sessions.Count = 0 Then
                        aGroup.Prices(lcv).SetSession(MarketData.GetSession(AddressOf thePriceSeries.GetSessions, mySec))
                    End If
                    If aGroup.LookInsideBarEnabled() Then
                        ' Look-inside-bar data is a second request on the same price series. It
                        ' runs only after the normal bars loaded without throwing.
                        MarketData.GetPriceBar(thePriceSeries, aGroup, aGroup.Prices(lcv), RequestType.LookingInsideBar)
                    End If
                Catch e As Exception
                    ' A failed instrument is recorded by SecurityID value and skipped. The loop
                    ' continues, so one bad symbol does not stop the rest from loading.
                    mMissingSymbols.Add(mySec.Value)
                    pmError.PexErrorLog.WriteArgs("Failed to load price bar stream for ", aGroup.Prices(lcv).Instrument.Symbol, " (", mySec.Value.ToString, ")")
                    pmError.PexErrorLog.Write(e)
                End Try
                If Not IsNothing(mCurrentTask) Then ' set granular position: data load takes about 30% of the execution time
                    mCurrentTask.Current += 1
                    ReportProgress(Nothing)
                End If
            Next
            ' load the ranking data if there is ranking data available.
            If aGroup.RankingPricesDataSeries > 1 Then
                Dim mySec As New TSEngineWrapper.SecurityID
                For lcv As Integer = 0 To aGroup.RankingPrices.Length - 1
                    ' Retrieve price data for each item in the group
                    Dim rankingID As Integer = aGroup.Prices(aGroup.TradingInstrumentIDX(lcv)).PriceID

                    mySec = New TSEngineWrapper.SecurityID(aGroup.SetSymbolID(rankingID, 1))
                    ' A trading instrument whose own prices failed to load above gets no ranking
                    ' request.
                    If Not mMissingSymbols.Contains(mySec.Value) Then
                        If aGroup.RankingPrices(lcv) IsNot Nothing Then
                            Dim rankingSec As New TSEngineWrapper.SecurityID(aGroup.SetRankingSymbolID(aGroup.RankingPrices(lcv).PriceID))
                            Try
                                Dim thePriceSeries = New rentevik.DataManagement.PriceSeries(rankingSec, theDataAccess, mExecutionID)
                                MarketData.GetPriceBar(thePriceSeries, aGroup, aGroup.RankingPrices(lcv), RequestType.AdditionalData)
                            Catch e As Exception
                                pmError.PexErrorLog.WriteBTLog("There are no ranking prices available for " & aGroup.RankingPrices(lcv).Instrument.Symbol & " (" & aGroup.SecurityIDToPriceID(rankingSec.Value).ToString & ")", Nothing)
                                pmError.PexErrorLog.Write(e)
                            End Try
                        End If
                    End If
                    If Not IsNothing(mCurrentTask) Then ' set granular position: data load takes about 30% of the execution time
                        mCurrentTask.Current += 1
                        ReportProgress(Nothing)
                    End If
                Next
            End If
        Next
        If Not IsNothing(mCurrentTask) Then ' set granular position: data load takes about 30% of the execution time
            ' Forces the bar to 100% even when the per-item increments did not reach MyMax.
            mCurrentTask.Current = mCurrentTask.MyMax
            ReportProgress(Nothing)
        End If
    End Sub


#Region "Public Methods for Other Distributed Code"
    Public Function GetTradingInstruments() As List(Of Integer)
        ' Provides a list of Instrument ID's that have been defined as 
        '  trading instruments for this portfolio.  This is intended to 
        '  be used to provide a list to UI components
        Dim myList As New List(Of Integer)

        Dim TheID As Integer = 0
        ' The IDs come out in mInstruments order, keeping only those that some group marks as
        ' trading.
        For Each instrument As pcInstrument In mInstruments
            TheID = instrument.InstrumentID
            If IsTradingInstrument(TheID) Then
                myList.Add(TheID)
            End If
        Next
        Return myList

    End Function

    Public Function GetTradingSymbols() As IList(Of String)
        ' Provides a list of symbols that have been defined as 
        '  trading instruments for this portfolio.  This is intended to 
        '  be used to provide a list to UI components
        Dim myList As New List(Of String)

        Dim TheID As Integer = 0
        For Each instrument As pcInstrument In mInstruments
            TheID = instrument.InstrumentID
            If IsTradingInstrument(TheID) Then
                myList.Add(instrument.Symbol)
            End If
        Next
        Return myList

    End Function

    Private Function QtyRoundDown(qty As Double, roundToQty As Integer) As Double

        ' Double.MaxValue is passed through untouched rather than rounded.
        If qty = Double.MaxValue Then
            Return qty
        Else
            ' A lot size of 0 would divide by zero, so it is treated as 1, which just floors qty.
            If roundToQty = 0 Then roundToQty = 1
            ' Floors to a whole multiple of roundToQty. Example: 1234.7 with 100 gives
            ' floor(12.347) * 100 = 1200. Floor moves toward negative infinity, so -150 with 100
            ' gives -200.
            Return Math.Floor(qty / roundToQty) * roundToQty
        End If

    End Function

    Public Function GetTotalTradingSymbolCount() As Integer
        ' returns a count of all of the trading instruments in all of the groups.
        Dim myCnt As Integer = 0
        For Each lGroup As pcGroup In mGroups
            If lGroup.TradingInstruments IsNot Nothing Then
                myCnt += lGroup.TradingInstruments.Length
            End If
        Next
        Return myCnt
    End Function
    Public Function GetAllTradingSymbols() As List(Of String)
        ' returns a list of all of the trading symbols in all of the groups.
        Dim myListOfSymbols As New List(Of String)
        For Each lGroup As pcGroup In mGroups
            ' Only TradingInstruments is checked for Nothing here, but the loop reads
            ' TradingSymbols.
            If lGroup.TradingInstruments IsNot Nothing Then
                For Each lsymbol As String In lGroup.TradingSymbols
                    ' Duplicates are removed ignoring case, and symbols are returned in upper
                    ' case.
                    If Not myListOfSymbols.Contains(lsymbol.ToUpper) Then
                        myListOfSymbols.Add(lsymbol.ToUpper)
                    End If
                Next
            End If
        Next
        Return myListOfSymbols
    End Function

    Public Function TradingSymbolInstrumentID(sSymbol As String) As Integer
        Dim t As Integer = 0

        For Each lGroup As pcGroup In mGroups
            t = lGroup.TradingInstrumentIDFromSymbol(sSymbol)
            ' 0 means not found, and the first group that returns a non-zero ID wins.
            If t <> 0 Then
                Return t
            End If
        Next
        Return 0

    End Function

    Public Function BarDate(barIndex As Integer) As Date
        ' return the date associated with that index.
        Return mBarDates(barIndex)
    End Function

    Public Function EffectiveBarForDate(bDate As Date, Optional usePriorOnNoMatch As Boolean = True) As Integer
        ' uses the mBarDates array to determine what the effective date for the bar is...
        '  if it does not match a date in the system then the usePriorOnNoMatch determines how to return data.
        '   when true it will return the prior actual bar.
        '   when false it will return the next actual bar.

        Dim iresults As Integer

        ' Array.BinarySearch needs mBarDates sorted ascending. On an exact match it returns that
        ' index, which may be 0. Otherwise it returns the bitwise complement of the index of the
        ' next later element.
        iresults = Array.BinarySearch(mBarDates, bDate)
        If iresults < 0 Then
            ' iresults is negative, so we need to convert it to the bar
            '  that is before or after the positive date
            If usePriorOnNoMatch Then
                ' For a miss, -r - 1 is the index of the next later bar, so -r - 2 is the prior
                ' bar. Example: with dates between bar 1 and bar 2, BinarySearch returns -3, so
                ' prior = 3 - 2 = 1.
                iresults = (iresults * -1) - 2
            Else
                ' Same example, next bar = 3 - 1 = 2.
                iresults = (iresults * -1) - 1
            End If
            ' A date before the first entry gives -1 (prior) or 0 (next), and both become 1. So
            ' index 0 comes back only on an exact match.
            If iresults < 1 Then iresults = 1    ' dont return negative numbers...     
        End If

        Return iresults

    End Function

    Public Function IsTradingInstrument(iInstID As Integer) As Boolean
        Return mGroups.Any(Function(x) x.isTradingInstrument(iInstID))
    End Function

#End Region

    Sub ClearTraceLog()
        ' Remove the files... 
        Dim lFileName As String
        lFileName = getTempLogFileName(1)
        ' Dir returns "" when the file does not exist. Delete failures are swallowed so that
        ' clearing never throws.
        If Dir(lFileName) <> "" Then
            Try
                Kill(lFileName)
            Catch e As Exception

            End Try
        End If
        lFileName = getTempLogFileName(2)
        If Dir(lFileName) <> "" Then
            Try
                Kill(lFileName)
            Catch e As Exception

            End Try
        End If
        lFileName = getTempLogFileName(3)
        If Dir(lFileName) <> "" Then
            Try
                Kill(lFileName)
            Catch e As Exception

            End Try
        End If
        lFileName = getTempLogFileName(4)
        If Dir(lFileName) <> "" Then
            Try
                Kill(lFileName)
            Catch e As Exception

            End Try
        End If
    End Sub

    Private Sub ClearBacktestLog()
        ' reset the logfile ...
        pmError.PexErrorLog.ClearBTLog(Nothing, Nothing)
    End Sub

    Private Sub WriteBacktestLog(ParamArray list() As String)

        ' In walk-forward optimisation nothing reaches the backtest log.
        If mIsWalkForwardOptimization Then Return       ' no logging for walkforward optimization
        ' A single argument is written as is. Several arguments are joined with a space after
        ' each, including the last one.
        If list.Length = 1 Then
            pmError.PexErrorLog.WriteBTLog(list(0), Nothing)
        Else
            Dim sb As New StringBuilder(256)
            For lcv As Integer = 0 To list.Length - 1
                sb.Append(list(lcv)).Append(" ")
            Next
            pmError.PexErrorLog.WriteBTLog(sb.ToString, Nothing)
        End If

    End Sub

    Private Function InitializeBacktestEnv(iIteration As Integer, totalIterations As Integer, ByRef sAnalysisName As String, Optional isWalkForwardOptRun As Boolean = False) As Integer

        pmError.PexErrorLog.WriteArgs("pcPortfolio.InitializeBacktestEnv for iteration ", Convert.ToString(iIteration), " out of ", Convert.ToString(totalIterations))

        ' With no groups there is nothing to trade, so initialisation fails before any analysis
        ' record is created.
        If mGroups.Count = 0 Then
            Throw New pcException("Must have at least one group to trade")
        End If

        Dim iAnalysisID As Integer = -1

        Dim analysisName As String = mDescription

        ' Bar state is reset before the new analysis record exists, so each iteration starts at
        ' bar 0 with an empty date table.
        ClearTradingBars()

        If totalIterations > 1 Then
            ' if there is more than one iteration required then need to add the iteration to the name...
            Dim reqMask As String = ""
            ' Pads the iteration to a fixed width set by the total. Example: iteration 7 of 250
            ' gives ".007". Totals of 10000 or more use six digits.
            If totalIterations < 10 Then
                reqMask = "0"
            ElseIf totalIterations < 100 Then
                reqMask = "00"
            ElseIf totalIterations < 1000 Then
                reqMask = "000"
            ElseIf totalIterations < 10000 Then
                reqMask = "0000"
            Else
                reqMask = "000000"
            End If
            analysisName &= "." & iIteration.ToString(reqMask)

        End If
        ' Initialize the members
        sAnalysisName = analysisName

        ' Note that the Analysis subsystem also manages all trades, positions, ...
        Dim myAnalysis As New pmDataSetProviders.dspAnalysis
        myAnalysis.AddNew(mExecutionID, analysisName, InitialCapital, IntradayTrading, BaseCurrency, CurrencySymbol, CurrencyFormat, "", "")
        iAnalysisID = myAnalysis.DetailId

        ' create the iteration analysis record and set up the trades and equity ids for the iterations analysis record
        mEquity = New pcEquity(myAnalysis, Me)

        mTrades = New pcTrades(myAnalysis, isWalkForwardOptRun)
        mPositions = New pcPositions(Me)

        ' Trace buffers are replaced for each iteration, so unflushed records from the previous
        ' iteration are dropped.
        mTraceLogMM = New ArrayList
        mTraceLogConst = New ArrayList
        mTraceLogRank = New ArrayList
        mTraceLogPS = New ArrayList
        For Each lGroup As pcGroup In mGroups
            For lcv As Integer = 0 To lGroup.StrategyCount - 1
                ' Strategies are re-marked as uninitialised so that the same strategy objects can
                ' run again in the next iteration.
                lGroup.Strategy(lcv).Initialized = False ' so that we can run many iterations of the same strategy (Like Optimization)
            Next
        Next

        Return iAnalysisID

    End Function

    Sub ClearTradingBars()
        pmError.PexErrorLog.Write("ClearTradingBars")
        mCurrentBar = 0
        mBarCount = 0
        ' This allocates 5001 entries (0 to 5000), each holding the default Date.
        ReDim mBarDates(5000)
        ' Nothing for a Date is Date.MinValue.
        mLastPriceBarDate = Nothing

    End Sub

    Sub StopExecutionWithError(ByRef sMsg As String)
        ' The message is stored before cancelling so that it is already set when the run stops.
        mCancelMessage = sMsg
        pmError.PexErrorLog.Write("pcPortfolio stop Execution requested: " & sMsg)
        Me.CancelExecution()
    End Sub

    Public Sub CancelExecution()
        bCancelRunning = True
        pmError.PexErrorLog.Write("pcPortfolio Cancel Execution requested")
        If Not IsNothing(AnalysisEngineSession) Then
            ' The flag is set even when there is no engine session to stop.
            AnalysisEngineSession.Stop()
        End If
    End Sub

    Public Property SaveStoppedExecution() As Boolean
        Get
            Return mbSaveIterations
        End Get
        Set(ByVal value As Boolean)
            mbSaveIterations = value
        End Set
    End Property

    Private Sub FinalizeStoppedExecution(analysisID As Integer)
        Dim bcanceledExec As New pmDataSetProviders.dspAnalysis()
        ' Deletes the analysis record for the stopped run.
        bcanceledExec.removeAnalysis(analysisID)
    End Sub

#Region "Trace Log Storage Support"


    Private Sub FlushTraceLog(ltype As Integer)

        Dim filename As String = ""

        ' Unknown log types fall through and write nothing.
        Select Case CType(ltype, pmStruct.pmData.enumTraceLogType)
            Case pmStruct.pmData.enumTraceLogType.meLogMM
                filename = getTempLogFileName(ltype)
                pmDataSetProviders.dspAnalysis.saveTempLog(mTraceLogMM, filename, mExecutionID)
                mTraceLogMM.Clear()
            Case pmStruct.pmData.enumTraceLogType.meLogPE
                filename = getTempLogFileName(ltype)
                pmDataSetProviders.dspAnalysis.saveTempLog(mTraceLogConst, filename, mExecutionID)
                mTraceLogConst.Clear()
            Case pmStruct.pmData.enumTraceLogType.meLogRank
                filename = getTempLogFileName(ltype)
                pmDataSetProviders.dspAnalysis.saveTempLog(mTraceLogRank, filename, mExecutionID)
                mTraceLogRank.Clear()
            Case pmStruct.pmData.enumTraceLogType.meLogPS
                filename = getTempLogFileName(ltype)
                pmDataSetProviders.dspAnalysis.saveTempLog(mTraceLogPS, filename, mExecutionID)
                mTraceLogPS.Clear()
        End Select

    End Sub

    Private Function getTempLogFileName(ltype As Integer) As String
        Dim directory As String = pmDataSetProviders.dspDirectoryMapper.Instance().TempDir
        If Not System.IO.Directory.Exists(directory) Then
            System.IO.Directory.CreateDirectory(directory)
        End If
        ' Example: execution 42, type 3 gives "42_3_0.tmp" in the temp directory. The same name is
        ' used by ClearTraceLog and FlushTraceLog.
        Return System.IO.Path.Combine(directory, mExecutionID.ToString + "_" + ltype.ToString + "_0.tmp")
    End Function

    Public Sub AddTraceLog(LogContextID As Integer, LogContext2ID As Integer, LType As Integer, logString As String)
        ' LogContextID is passed to BarDate as a bar index, so it must fall inside mBarDates or
        ' this throws.
        AddTraceLog(LogContextID, LogContext2ID, BarDate(LogContextID), LType, logString)
    End Sub
    Public Sub AddTraceLog(LogContextID As Integer, LogContext2ID As Integer, bDate As Date, LType As Integer, logString As String)
        ' LogContextID Is the pcGroup object ID For the args
        ' LogContext2ID Is the barID in the bars As encoded with the EncodeContext2ID

        Dim myRec As pmStruct.pmData.TraceLogRecord
        myRec.ContextID = LogContextID
        myRec.Context2ID = LogContext2ID
        myRec.BarDate = bDate
        myRec.LogString = logString

        Select Case CType(LType, pmStruct.pmData.enumTraceLogType)
            Case pmStruct.pmData.enumTraceLogType.meLogMM
                mTraceLogMM.Add(myRec)
                ' Each list holds at most TRACELOG_CHUNK_SIZE records in memory before they are
                ' written to the temp file and cleared.
                If mTraceLogMM.Count >= TRACELOG_CHUNK_SIZE Then
                    FlushTraceLog(LType)
                End If
            Case pmStruct.pmData.enumTraceLogType.meLogPE
                mTraceLogConst.Add(myRec)
                If mTraceLogConst.Count >= TRACELOG_CHUNK_SIZE Then
                    FlushTraceLog(LType)
                End If
            Case pmStruct.pmData.enumTraceLogType.meLogRank
                mTraceLogRank.Add(myRec)
                If mTraceLogRank.Count >= TRACELOG_CHUNK_SIZE Then
                    FlushTraceLog(LType)
                End If
            Case pmStruct.pmData.enumTraceLogType.meLogPS
                mTraceLogPS.Add(myRec)
                If mTraceLogPS.Count >= TRACELOG_CHUNK_SIZE Then
                    FlushTraceLog(LType)
                End If
        End Select

    End Sub

#End Region


#Region "Pricing Information Methods"
    Public Function GetLastPriceBarDate() As Date
        Return mLastPriceBarDate
    End Function


#End Region

#Region "Public Properties for External Development"
    ' define a bar property which will set or retrieve the current bar setting in the portfolio
    ' object.
    Property BarID As Integer
        Set(ByVal value As Integer)
            ' Clamps the bar to the range 0 to mBarCount inclusive.
            If value < 0 Then
                mCurrentBar = 0

            ElseIf value > mBarCount Then

                mCurrentBar = mBarCount
            Else
                mCurrentBar = value
            End If
        End Set
        Get
            ' An out-of-range bar reads as 0 rather than throwing.
            If mCurrentBar > mBarCount Or mCurrentBar < 0 Then
                Return 0
            Else
                Return mCurrentBar
            End If

        End Get
    End Property
    ' This property sets the current strategy in the portfolio object so that the
    '  trades can be properly logged in the portfolio object.
    WriteOnly Property CurrentStrategy As String
        Set(ByVal value As String)
            mCurrentStrategy = value
        End Set
    End Property
    ' This property sets the current symbol setting in the portfolio object so that the
    '  trades can be properly logged in the portfolio object.
    Property CurrentSymbol As String
        Set(ByVal value As String)
            mCurrentSymbol = value
        End Set
        Get
            Return mCurrentSymbol
        End Get
    End Property
    Public Function CurrentBar() As Integer
        Return mCurrentBar
    End Function
    Public Function MaxBar() As Integer
        Return mBarCount
    End Function
    Public Function CurrentBarDate() As Date
        ' return the date associated with that index.

        If mBarCount = 0 Then
            Return Nothing
        ElseIf mCurrentBar > mBarCount Or mCurrentBar < 0 Then
            Return Nothing
        Else
            Return mBarDates(mCurrentBar)
        End If
    End Function


    Public ReadOnly Property ForceReversal() As Boolean
        Get
            Return mForceReversal
        End Get

    End Property

    Public ReadOnly Property BacktestMode As Boolean
        Get
            Return CurrentTradingMode() = pmStruct.pmData.enumTradingMode.meBacktesting
        End Get
    End Property

    Public Property CurrentTradingMode As pmStruct.pmData.enumTradingMode
        Set(value As pmStruct.pmData.enumTradingMode)
            mMode = value
        End Set
        Get
            Return mMode
        End Get
    End Property
    Public ReadOnly Property ForceTimeOfDay() As Boolean
        Get
            ' Always True, whatever SetForcedTimeOfDay set.
            Return True
        End Get
    End Property
    Public ReadOnly Property ForcedDailyTimeOfDay As TimeSpan
        Get
            Return mForceTimeOfDay
        End Get
    End Property
    Public Sub SetForcedTimeOfDay(hrs As Integer, Optional mins As Integer = 0, Optional secs As Integer = 0)
        ' Example: hrs 16 gives 16:00:00. Values past their range carry over, so hrs 25 gives one
        ' day and one hour.
        mForceTimeOfDay = New TimeSpan(hrs, mins, secs)
    End Sub
#End Region

    Public Overloads Function TraceLog(tl As pmStruct.pmData.enumTraceLogType) As ArrayList
        ' The flush writes the records to the temp file and clears the list. The list returned
        ' below is therefore empty, and the records are in the file.
        FlushTraceLog(tl)
        Select Case tl
            Case pmStruct.pmData.enumTraceLogType.meLogMM
                Return mTraceLogMM
            Case pmStruct.pmData.enumTraceLogType.meLogPE
                Return mTraceLogConst
            Case pmStruct.pmData.enumTraceLogType.meLogRank
                Return mTraceLogRank
            Case pmStruct.pmData.enumTraceLogType.meLogPS
                Return mTraceLogPS
        End Select
        ' Unknown types return Nothing.
        Return Nothing
    End Function

    Public Function Instrument(InstID As Integer) As pcInstrument
        ' Returns Nothing before the instrument list is built and when no ID matches.
        If mInstruments Is Nothing Then
            Return Nothing
        End If

        For Each aVal As pcInstrument In mInstruments
            If aVal.InstrumentID = InstID Then
                Return aVal
            End If
        Next

        Return Nothing
    End Function
    Public Function Group(index As Integer) As pcGroup
        Try
            Return mGroups(index)
        Catch e As Exception
            ' Rethrows unchanged, so a bad index still raises ArgumentOutOfRangeException.
            Throw
        End Try
    End Function
    Public Function GroupById(id As UInt32) As pcGroup
        ' Returns Nothing when no group has this ID.
        Return mGroups.FirstOrDefault(Function(x) x.GroupID = id)
    End Function
    Public Function GroupByIdx(idx As UInt32) As pcGroup
        ' Convert.ToInt32 throws OverflowException for values above Int32.MaxValue.
        Return mGroups(Convert.ToInt32(idx))
    End Function


    Public Function PerformBacktest(theProgressReported As IProgressReporter) As List(Of Integer)

        ' Clears any earlier cancel flag and message, so a previous cancel does not end this run;
        ' a user cancel that came before the engine started still does.
        bCancelRunning = bUserCancelled
        mCancelMessage = ""
        WriteBacktestLog("Perform Backtest")

        ' if we decide to optimize with GA then that is an iterative controller over this process.
        ' in this case we will create an array of portfolio objects to run theresults.
        If CType(Me.CurrentTradingMode, pmStruct.pmData.enumTradingMode) = pmData.enumTradingMode.meGAOptimization Then
            Return PerformGABacktest(theProgressReported)
        Else
            Return ProcessBacktest(theProgressReported)
        End If

    End Function

    Private Sub LogEvent(ByVal theEventType As String, ByVal theSecurity As String, ByRef theData As TSEngineWrapper.CTradeOrderEvent)
        Dim sb As StringBuilder = New StringBuilder(" -- ")
        ' theEventType is appended with no separator after it, so it should carry its own trailing
        ' space.
        sb.Append(theEventType)
        If theData.IsLongOrder Then
            sb.Append("Long ")
        Else
            sb.Append("Short ")
        End If
        If theData.IsEntryOrder Then
            sb.Append("Entry ")
        Else
            sb.Append("Exit ")
        End If
        sb.Append("Order for ").Append(theSecurity)
        WriteBacktestLog(sb.ToString)
    End Sub

    Private Function tsPreNewOrder(ByRef theData As TSEngineWrapper.CTradeOrderEvent) As Boolean Handles mAnalysisEngine.OnPreNewOrder


        Dim mygroup As pcGroup = GroupById(theData.GroupID)
        If Not IsNothing(mygroup) Then
            Try
                Return mygroup.tsPreNewOrder(theData)
            Catch e As Exception
                pmError.PexErrorLog.Write("pcPortfolio.tsPreNewOrder requesting cancellation because of internal errors")
                pmError.PexErrorLog.Write("    Error Details: " + e.Message)
                pmError.PexErrorLog.Write("    Stack: " + e.StackTrace)
                ' Only the flag is set here. Unlike CancelExecution, this does not stop the engine
                ' session.
                bCancelRunning = True
            End Try
        End If

        ' Returns False for an unknown group ID or after the group's handler threw.
        Return False


    End Function

End Class
