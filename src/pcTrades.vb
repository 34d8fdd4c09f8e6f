' Collects the entry and exit trades of a back-test run, keeps running performance statistics and
' writes the trades out in batches. Every trade goes through the private AddTrade into the mTrades
' buffer, and AddTradeExit also folds each exit into the running totals, maxima and streak
' counters. The read-only properties turn those into averages and ratios. When the buffer reaches
' TRADE_CHUNK_SIZE, or on every trade when AutoFlushToDisk is set, FlushTradeRecords converts each
' Trade with MakeTradeRecord and saves it through a writer from the dspAnalysis object, plus a
' per-trade chart file when charting instruments are set. Trades still in the buffer reach the
' writer only when a later chunk fills or ClearTrades is called. The nested Trade class holds one
' fill and derives entry price and efficiencies from the price range an exit carries.
#Region "Imports"
Imports System.Math
Imports pmDataSetProviders
Imports pmError
Imports pmData = pmStruct.pmData
#End Region

Public Class pcTrades

    ''' <summary>
    ''' Supplies the trade writers, the trade reader and the DetailId and ExecutionId that name the
    ''' trade files; every flush, reader request and file clear goes through it.
    ''' </summary>
    Private mdspA As dspAnalysis = Nothing
    ''' <summary>
    ''' Counts every trade added, entries and exits alike, and is not lowered when the buffer is
    ''' flushed, so it can exceed the number of trades held in mTrades.
    ''' </summary>
    Private mTradeCount As Integer = 0
    ''' <summary>
    ''' Counts only trades added through AddTradeExit; most Average properties divide by it and
    ''' return zero while it is zero.
    ''' </summary>
    Private mExitCount As Integer = 0
    ''' <summary>
    ''' Passed both to the file-name helpers and to CreateTradesWriter, so this one flag decides
    ''' which trade and index files are cleared and which writer is opened.
    ''' </summary>
    Private mIsWalkForwardOptRun As Boolean = False

    Const TRADE_CHUNK_SIZE As Integer = 20000   'ensures bad reports with lots and lots of trades (end of year quotes has 200k+!)
    'save trades in this chunked list form to avoid wasting too much memory when garbage collection fails to keep up
    Private mAutoFlushToDisk As Boolean = False
    ''' <summary>
    ''' Trades not yet written; it is emptied after each flush, so it never holds more than
    ''' TRADE_CHUNK_SIZE trades.
    ''' </summary>
    Private mTrades As List(Of Trade) = Nothing

    ''' <summary>
    ''' Only AddTradeExit updates the totals below; entries leave them alone. Every exit lands in
    ''' either GrossProfit or GrossLoss, so NetProfit always equals GrossProfit plus GrossLoss.
    ''' </summary>
    Private mNetProfit As Double = 0.0
    Private mGrossProfit As Double = 0.0
    ''' <summary>
    ''' Sum of exits with profit zero or below, so it is zero or negative; a break-even exit adds
    ''' nothing here but still counts as a loser.
    ''' </summary>
    Private mGrossLoss As Double = 0.0
    Private mTotalTradeBars As Double = 0.0
    ''' <summary>
    ''' These totals are Long while TimeSpan.TotalSeconds is Double, so each addition is converted
    ''' back to whole seconds.
    ''' </summary>
    Private mTotalTradeTimeInSeconds As Long = 0.0
    Private mTotalWinTradeTimeInSeconds As Long = 0.0
    Private mTotalLoseTradeTimeInSeconds As Long = 0.0
    Private mTotalWinTrades As Integer = 0
    Private mTotalLoseTrades As Integer = 0
    Private mTotalPctProfit As Double = 0.0
    ''' <summary>
    ''' Current streak lengths; each exit lengthens one and resets the other to zero, and the Max
    ''' fields keep the longest streak seen.
    ''' </summary>
    Private mConsecutiveWinners As Integer = 0
    Private mConsecutiveLosers As Integer = 0
    Private mMaxConsecutiveWinners As Integer = 0
    Private mMaxConsecutiveLosers As Integer = 0
    ''' <summary>
    ''' Worst and best single-exit results; both start at zero, so MaxLoss stays zero when no exit
    ''' loses money and MaxWin stays zero when none makes any.
    ''' </summary>
    Private mMaxLoss As Double = 0.0
    Private mMaxWin As Double = 0.0
    Private mMaxLossPct As Double = 0.0
    Private mMaxWinPct As Double = 0.0
    ''' <summary>
    ''' The date moves only together with the value, and stays at its default until a runup above
    ''' zero arrives.
    ''' </summary>
    Private mMaxTradeRunnup As Double = 0.0
    Private mMaxTradeRunupDate As DateTime
    Private mMaxTradeRunupPct As Double = 0.0
    Private mMaxTradeRunupPctDate As DateTime
    ''' <summary>
    ''' Drawdowns are tracked as minimums from a start of zero, so only negative drawdown values
    ''' replace them.
    ''' </summary>
    Private mMaxTradeDrawdown As Double = 0.0
    Private mMaxTradeDrawdownDate As DateTime
    Private mMaxTradeDrawdownPct As Double = 0.0
    Private mMaxTradeDrawdownPctDate As DateTime
    ''' <summary>
    ''' Sums that the Average properties divide by mExitCount.
    ''' </summary>
    Private mTotalTradeRunup As Double = 0.0
    Private mTotalTradeRunupPct As Double = 0.0
    Private mTotalTradeDrawdown As Double = 0.0
    Private mTotalTradeDrawdownPct As Double = 0.0
    Private mTotalEfficiency As Double = 0.0
    Private mTotalEntryEfficiency As Double = 0.0
    Private mTotalExitEfficiency As Double = 0.0
    ''' <summary>
    ''' Keys are exit symbols and every value is True, so Count gives the number of distinct symbols
    ''' exited.
    ''' </summary>
    Private mInstrumentHash As New Hashtable()

    ''' <summary>
    ''' When non-empty, FlushTradeRecords also asks ChartingFilesEngine for a chart file for each
    ''' flushed trade.
    ''' </summary>
    Private mChartingInstruments As Integer() = Nothing
    Private mChartingInstrumentsEnabled As Boolean = False  'true if array is greater than 0 in length
    ''' <summary>
    ''' Must be set whenever ChartingInstruments is non-empty, because FlushTradeRecords calls it
    ''' for every flushed trade.
    ''' </summary>
    Private mChartingFilesEngine As pcChartData = Nothing

#Region "Constructors"

    ''' <summary>
    ''' Setting a non-empty array turns charting on and an empty one turns it off; assigning Nothing
    ''' leaves the flag as it was.
    ''' </summary>
    Public Property ChartingInstruments() As Integer()
        Get
            Return mChartingInstruments
        End Get
        Set(Value As Integer())
            mChartingInstruments = Value
            If Not mChartingInstruments Is Nothing Then
                mChartingInstrumentsEnabled = (mChartingInstruments.Length > 0)
            End If
        End Set
    End Property

    Public Property ChartingFilesEngine() As pcChartData
        Get
            Return mChartingFilesEngine
        End Get
        Set(Value As pcChartData)
            mChartingFilesEngine = Value
        End Set
    End Property

    'initialize trades collection
    Public Sub New(dspA As dspAnalysis, isWalkForwardOptRun As Boolean)

        mdspA = dspA
        mTradeCount = 0
        mExitCount = 0
        mTrades = New List(Of Trade)
        mIsWalkForwardOptRun = isWalkForwardOptRun
        ' Only walk-forward runs delete existing trade files on construction; other runs leave
        ' them until ResetTrades or ClearTradeFiles is called.
        If mIsWalkForwardOptRun Then
            ClearTradeFiles()
        End If
    End Sub

    ''' <summary>
    ''' Starts with the given trade and exit counts and leaves existing trade files in place, but
    ''' every running total starts at zero, so the averages stay 0 (zero totals over tExitCount)
    ''' until new exits arrive.
    ''' </summary>
    Public Sub New(dspA As dspAnalysis, tCount As Integer, tExitCount As Integer)

        mdspA = dspA
        mTradeCount = tCount
        mExitCount = tExitCount
        mTrades = New List(Of Trade)
        mIsWalkForwardOptRun = False
    End Sub
#End Region

    ''' <summary>
    ''' Returns the object to its freshly built state: the buffer is replaced, the trade files are
    ''' deleted and every counter, total, maximum and date is cleared. Trades still buffered are
    ''' dropped, not flushed. AutoFlushToDisk, the walk-forward flag and the charting settings are
    ''' kept.
    ''' </summary>
    Public Sub ResetTrades()
        'reset member variables
        mTradeCount = 0
        mExitCount = 0
        mTrades = New List(Of Trade)
        ClearTradeFiles()
        mNetProfit = 0.0
        mGrossProfit = 0.0
        mGrossLoss = 0.0
        mTotalTradeBars = 0.0
        mTotalTradeTimeInSeconds = 0.0
        mTotalWinTradeTimeInSeconds = 0
        mTotalLoseTradeTimeInSeconds = 0
        mTotalWinTrades = 0
        mTotalLoseTrades = 0
        mTotalPctProfit = 0.0
        mConsecutiveWinners = 0
        mConsecutiveLosers = 0
        mMaxConsecutiveWinners = 0
        mMaxConsecutiveLosers = 0
        mMaxLoss = 0.0
        mMaxWin = 0.0
        mMaxLossPct = 0.0
        mMaxWinPct = 0.0
        mMaxTradeRunnup = 0.0
        ' Date.MinValue is the same value an unset DateTime field holds at construction, so reset
        ' and new objects look alike.
        mMaxTradeRunupDate = Date.MinValue
        mMaxTradeRunupPct = 0.0
        mMaxTradeRunupPctDate = Date.MinValue
        mMaxTradeDrawdown = 0.0
        mMaxTradeDrawdownDate = Date.MinValue
        mMaxTradeDrawdownPct = 0.0
        mMaxTradeDrawdownPctDate = Date.MinValue
        mTotalTradeRunup = 0.0
        mTotalTradeRunupPct = 0.0
        mTotalTradeDrawdown = 0.0
        mTotalTradeDrawdownPct = 0.0
        mTotalEfficiency = 0.0
        mTotalEntryEfficiency = 0.0
        mTotalExitEfficiency = 0.0
        mInstrumentHash.Clear()
    End Sub

    Public ReadOnly Property AverageTrade() As Double
        Get
            ' Mean profit per exit, with entries not counted: exits of +300, -100 and -50 give
            ' NetProfit 150 over 3 exits, so 50.
            If mExitCount <> 0 Then Return Me.mNetProfit / Me.mExitCount
            Return 0.0
        End Get
    End Property

    Public ReadOnly Property ProfitFactor() As Double
        Get
            ' GrossLoss is zero or negative, so Abs keeps the ratio positive: 300 over -150 gives
            ' 2. With no loss at all it returns 0 rather than infinity.
            If mGrossLoss <> 0 Then Return Abs(Me.mGrossProfit / Me.mGrossLoss)
            Return 0.0
        End Get
    End Property

    Public ReadOnly Property AverageTradeBars() As Double
        Get
            Dim audRet As Double = 0.0
            If mExitCount <> 0 Then audRet = Me.mTotalTradeBars / Me.mExitCount
            Return audRet
        End Get
    End Property

    Public ReadOnly Property AverageTradeTime() As TimeSpan
        Get
            Dim audRet As TimeSpan = New TimeSpan(0, 0, 0)
            ' The mean is rounded to whole seconds by CInt, which rounds halves to even; 3 exits
            ' totalling 100 seconds give 33 seconds.
            If mExitCount <> 0 Then audRet = New TimeSpan(0, 0, CInt(Me.mTotalTradeTimeInSeconds / mExitCount))
            Return audRet
        End Get
    End Property
    Public ReadOnly Property AverageWinTradeTime() As TimeSpan
        Get
            Dim audRet As TimeSpan = New TimeSpan(0, 0, 0)
            ' Only exits with profit above zero are averaged here; break-even exits count toward
            ' AverageLoseTradeTime.
            If mTotalWinTrades <> 0 Then audRet = New TimeSpan(0, 0, CInt(Me.mTotalWinTradeTimeInSeconds / mTotalWinTrades))
            Return audRet
        End Get
    End Property
    Public ReadOnly Property AverageLoseTradeTime() As TimeSpan
        Get
            Dim audRet As TimeSpan = New TimeSpan(0, 0, 0)
            If mTotalLoseTrades <> 0 Then audRet = New TimeSpan(0, 0, CInt(Me.mTotalLoseTradeTimeInSeconds / mTotalLoseTrades))
            Return audRet
        End Get
    End Property


    Public ReadOnly Property AverageTradePercent() As Double
        Get
            Dim audRet As Double = 0.0
            ' Plain mean of the per-exit percent values, not a return compounded across trades.
            If mExitCount <> 0 Then audRet = Me.mTotalPctProfit / Me.mExitCount
            Return audRet
        End Get
    End Property

    Public ReadOnly Property MaxConsecutiveLosers() As Integer
        Get
            Return Me.mMaxConsecutiveLosers
        End Get
    End Property

    Public ReadOnly Property MaxConsecutiveWinners() As Integer
        Get
            Return Me.mMaxConsecutiveWinners
        End Get
    End Property

    Public ReadOnly Property NumLosingTrades() As Integer
        Get
            Return Me.mTotalLoseTrades
        End Get
    End Property

    Public ReadOnly Property NumWinningTrades() As Integer
        Get
            Return mTotalWinTrades
        End Get
    End Property

    Public ReadOnly Property MaxLoss() As Double
        Get
            Return mMaxLoss
        End Get
    End Property

    Public ReadOnly Property MaxWin() As Double
        Get
            Return mMaxWin
        End Get
    End Property

    Public ReadOnly Property MaxWinPct() As Double
        Get
            Return mMaxWinPct
        End Get
    End Property

    Public ReadOnly Property MaxLossPct() As Double
        Get
            Return mMaxLossPct
        End Get
    End Property

    Public ReadOnly Property NetProfit() As Double
        Get
            Return Me.mNetProfit
        End Get
    End Property

    Public ReadOnly Property PercentProfitable() As Double
        Get
            Dim dPL As Double = 0.0
            ' Returns a fraction from 0 to 1, not a percentage: 3 winners among 4 exits give 0.75.
            If mExitCount <> 0 Then dPL = Me.mTotalWinTrades / Me.mExitCount
            Return dPL
        End Get
    End Property

    Public ReadOnly Property GrossLoss() As Double
        Get
            Return Me.mGrossLoss
        End Get
    End Property

    Public ReadOnly Property GrossProfit() As Double
        Get
            Return Me.mGrossProfit
        End Get
    End Property

    Public ReadOnly Property WinLossRatio() As Double
        Get
            Dim audRet As Double = 0.0
            ' A count ratio, not an amount ratio: 3 winners and 1 loser give 3. With no losing
            ' exits it returns 0.
            If mTotalLoseTrades <> 0 Then audRet = Me.mTotalWinTrades / Me.mTotalLoseTrades
            Return audRet
        End Get
    End Property

    Public ReadOnly Property MaxTradeRunup() As Double
        Get
            Return Me.mMaxTradeRunnup
        End Get
    End Property

    Public ReadOnly Property MaxTradeRunupDate() As Date
        Get
            Return Me.mMaxTradeRunupDate
        End Get
    End Property

    Public ReadOnly Property MaxTradeRunupPct() As Double
        Get
            Return Me.mMaxTradeRunupPct
        End Get
    End Property

    Public ReadOnly Property MaxTradeRunupPctDate() As Date
        Get
            Return Me.mMaxTradeRunupPctDate
        End Get
    End Property

    Public ReadOnly Property MaxTradeDrawdown() As Double
        Get
            Return Me.mMaxTradeDrawdown
        End Get
    End Property

    Public ReadOnly Property MaxTradeDrawdownDate() As Date
        Get
            Return Me.mMaxTradeDrawdownDate
        End Get
    End Property

    Public ReadOnly Property MaxTradeDrawdownPct() As Double
        Get
            Return Me.mMaxTradeDrawdownPct
        End Get
    End Property

    Public ReadOnly Property MaxTradeDrawdownPctDate() As Date
        Get
            Return Me.mMaxTradeDrawdownPctDate
        End Get
    End Property

    Public ReadOnly Property AverageTradeRunup() As Double
        Get
            If mExitCount <> 0 Then Return Me.mTotalTradeRunup / Me.mExitCount
            Return 0.0
        End Get
    End Property

    Public ReadOnly Property AverageTradeRunupPct() As Double
        Get
            If mExitCount <> 0 Then Return Me.mTotalTradeRunupPct / Me.mExitCount
            Return 0.0
        End Get
    End Property

    Public ReadOnly Property AverageTradeDrawdown() As Double
        Get
            ' Drawdowns are averaged with the sign they were stored with, so negative drawdowns
            ' give a negative average.
            If mExitCount <> 0 Then Return Me.mTotalTradeDrawdown / Me.mExitCount
            Return 0.0
        End Get
    End Property

    Public ReadOnly Property AverageTradeDrawdownPct() As Double
        Get
            If mExitCount <> 0 Then Return Me.mTotalTradeDrawdownPct / Me.mExitCount
            Return 0.0
        End Get
    End Property


    Public ReadOnly Property AverageTotalEfficiency() As Double
        Get
            ' Any exit whose high equals its low adds NaN to the total, and from then on this
            ' average is NaN.
            If mExitCount <> 0 Then Return Me.mTotalEfficiency / Me.mExitCount
            Return 0.0
        End Get
    End Property

    Public ReadOnly Property AverageEntryEfficiency() As Double
        Get
            If mExitCount <> 0 Then Return Me.mTotalEntryEfficiency / Me.mExitCount
            Return 0.0
        End Get
    End Property

    Public ReadOnly Property AverageExitEfficiency() As Double
        Get
            If mExitCount <> 0 Then Return Me.mTotalExitEfficiency / Me.mExitCount
            Return 0.0
        End Get
    End Property


    Public ReadOnly Property NumSymbolsTraded() As Integer
        Get
            ' Counts distinct symbols among exits only; a symbol that was only entered is not
            ' included.
            Return Me.mInstrumentHash.Count
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            ' Includes entries and exits, and trades already flushed out of the buffer.
            Return mTradeCount
        End Get
    End Property

    Public ReadOnly Property ExitCount() As Integer
        Get
            Return mExitCount
        End Get
    End Property

    ''' <summary>
    ''' When set, the private AddTrade flushes after every single trade, opening a new writer each
    ''' time, instead of waiting for TRADE_CHUNK_SIZE trades.
    ''' </summary>
    Public WriteOnly Property AutoFlushToDisk() As Boolean
        Set(value As Boolean)
            mAutoFlushToDisk = value
        End Set
    End Property


    ''' <summary>
    ''' Buffers a trade given without exit details, such as an entry; it raises Count but leaves
    ''' every statistic unchanged.
    ''' </summary>
    Public Sub AddTrade(ByRef positionID As Integer, ByRef instrumentId As Integer, ByRef symbol As String, ByRef currencyCode As String, ByRef instCat As Integer, ByRef assetCls As Integer, ByRef displayType As Integer, ByRef pointval As Double, ByRef tradeDate As DateTime, ByVal tradeBar As Integer, ByVal signaldt As DateTime, ByRef tradeType As pmData.TradeType, ByRef contracts As Double, ByRef tradePrice As Double, ByRef commission As Double, ByVal groupIndex As Integer, ByRef strategyIndex As Integer, ByVal StrategyName As String, ByRef subStrategy As String, ByVal MMInfo As String, ByVal ConstraintInfo As String)
        AddTrade(New Trade(positionID, instrumentId, symbol, currencyCode, instCat, assetCls, displayType, pointval, tradeDate, tradeBar, signaldt, tradeType, contracts, tradePrice, commission, groupIndex, strategyIndex, StrategyName, subStrategy, MMInfo, ConstraintInfo))
    End Sub

    ''' <summary>
    ''' Records a closing trade and folds it into all running statistics. tradeType must be
    ''' LONG_EXIT or SHORT_EXIT: CalculateEfficiency throws pcException for any other type, and by
    ''' then the trade is already buffered and several totals already updated.
    ''' </summary>
    Public Sub AddTradeExit(ByRef positionId As Integer, ByVal instrumentId As Integer, ByVal symbol As String, ByVal currencyCode As String, ByVal instCat As Integer, ByVal assetCls As Integer, ByRef displayType As Integer, ByRef pointval As Double, ByRef tradeDate As DateTime, ByVal tradeBarIdx As Integer, ByVal signaldt As DateTime, ByRef tradeType As pmData.TradeType, ByRef contracts As Double, ByRef tradePrice As Double, ByRef commmission As Double, ByRef profit As Double, ByRef percentProfit As Double, ByVal groupIdx As Integer, ByRef strategyIndex As Integer, ByVal StrategyName As String, ByRef subStrategy As String, ByVal openPrice As Double, ByVal highPrice As Double, ByVal lowPrice As Double, ByVal priceRunup As Double, ByVal priceDrawdn As Double, ByVal priceSprd As Double, ByVal priceRunupPct As Double, ByVal priceDrawdownPct As Double, ByVal priceRunupBar As Date, ByVal priceRunupPctBar As Date, ByVal priceDrawdownBar As Date, ByVal priceDrawdownPctBar As Date, ByVal entryDate As Date, ByVal entryBarIdx As Integer, ByVal barsInTrade As Integer, rollamt As Double, Optional MMInfo As String = Nothing)

        Dim trdx As Trade = Nothing
        ' MMInfo is passed before rollamt because the exit constructor of Trade takes them in that
        ' order.
        trdx = New Trade(positionId, instrumentId, symbol, currencyCode, instCat, assetCls, displayType, pointval, tradeDate, tradeBarIdx, signaldt, tradeType, contracts, tradePrice, commmission, profit, percentProfit, groupIdx, strategyIndex, StrategyName, subStrategy, openPrice, highPrice, lowPrice, priceRunup, priceDrawdn, priceSprd, priceRunupPct, priceDrawdownPct, priceRunupBar, priceRunupPctBar, priceDrawdownBar, priceDrawdownPctBar, entryDate, entryBarIdx, barsInTrade, MMInfo, rollamt)
        ' Buffered first, so a flush triggered here runs before this exit's statistics are added;
        ' the flush needs only the Trade itself.
        AddTrade(trdx)
        'total up interesting and expensive info
        mExitCount += 1
        mNetProfit += trdx.Profit
        mTotalTradeBars += trdx.BarsInTrade
        ' TimeInTrade is tradeDate minus entryDate, so an exit whose tradeDate equals its
        ' entryDate adds zero seconds.
        mTotalTradeTimeInSeconds += trdx.TimeInTrade.TotalSeconds
        mTotalPctProfit += trdx.PercentProfit
        ' Maxima start at zero, so only a negative profit can replace MaxLoss and only a positive
        ' one MaxWin: exits of -40, +25 and -10 leave MaxLoss -40 and MaxWin 25.
        If trdx.Profit < mMaxLoss Then mMaxLoss = trdx.Profit
        If trdx.Profit > mMaxWin Then mMaxWin = trdx.Profit
        If trdx.PercentProfit < mMaxLossPct Then mMaxLossPct = trdx.PercentProfit
        If trdx.PercentProfit > mMaxWinPct Then mMaxWinPct = trdx.PercentProfit
        ' Strict comparisons keep the first date on ties; a later exit with an equal runup does
        ' not move the date.
        If trdx.Runup > mMaxTradeRunnup Then
            mMaxTradeRunnup = trdx.Runup
            mMaxTradeRunupDate = trdx.RunupDate
        End If
        If trdx.RunupPct > mMaxTradeRunupPct Then
            mMaxTradeRunupPct = trdx.RunupPct
            mMaxTradeRunupPctDate = trdx.RunupPctDate
        End If
        If trdx.Drawdown < mMaxTradeDrawdown Then
            mMaxTradeDrawdown = trdx.Drawdown
            mMaxTradeDrawdownDate = trdx.DrawdownDate
        End If
        If trdx.DrawdownPct < mMaxTradeDrawdownPct Then
            mMaxTradeDrawdownPct = trdx.DrawdownPct
            mMaxTradeDrawdownPctDate = trdx.DrawdownPctDate
        End If
        mTotalTradeRunup += trdx.Runup
        mTotalTradeRunupPct += trdx.RunupPct
        mTotalTradeDrawdown += trdx.Drawdown
        mTotalTradeDrawdownPct += trdx.DrawdownPct
        ' Total efficiency uses the spread over the high-low range, entry and exit efficiency use
        ' the range with the entry and exit prices; each is NaN when the range is zero.
        mTotalEfficiency += trdx.CalculateEfficiency()
        mTotalEntryEfficiency += trdx.EntryEfficiency
        mTotalExitEfficiency += trdx.ExitEfficiency
        'total up fun but relatively cheap info
        If Not Me.mInstrumentHash.ContainsKey(trdx.Symbol) Then Me.mInstrumentHash.Add(trdx.Symbol, True)

        ' Only a profit above zero is a win; a break-even exit takes the losing branch, adds zero
        ' to GrossLoss and lengthens the losing streak.
        If trdx.Profit > 0.0 Then
            'log winning ticket
            mGrossProfit += trdx.Profit
            mTotalWinTradeTimeInSeconds += trdx.TimeInTrade.TotalSeconds
            mTotalWinTrades += 1
            mConsecutiveWinners += 1
            mConsecutiveLosers = 0
        Else
            'log loosing ticket
            mGrossLoss += trdx.Profit
            mTotalLoseTradeTimeInSeconds += trdx.TimeInTrade.TotalSeconds
            mTotalLoseTrades += 1
            mConsecutiveLosers += 1
            mConsecutiveWinners = 0
        End If
        ' Updated after every exit from the current streaks: profits +10, +5, -3, 0, +8 give
        ' streaks W1, W2, L1, L2, W1 and maxima of 2 winners and 2 losers.
        If mConsecutiveLosers > mMaxConsecutiveLosers Then mMaxConsecutiveLosers = mConsecutiveLosers
        If mConsecutiveWinners > mMaxConsecutiveWinners Then mMaxConsecutiveWinners = mConsecutiveWinners
    End Sub

    'trades will be saved in binary format until consumer requests trade reader to read trades
    Public Function GetTradeReader() As dspTradesReader
        ' The reader is created without access to mTrades; buffered trades reach the writer only
        ' through ClearTrades or the next full chunk.
        Return mdspA.CreateTradesReader()
    End Function

    ''' <summary>
    ''' Deletes the trade data file and its index file for this detail, execution and walk-forward
    ''' flag. File.Delete does nothing for a missing file; an IOException is logged and not
    ''' rethrown, so the run continues, while other exceptions such as UnauthorizedAccessException
    ''' still propagate.
    ''' </summary>
    Public Sub ClearTradeFiles()

        Dim sTradesFileName As String = Nothing
        Dim sIndexFileName As String = Nothing

        sTradesFileName = dspAnalysisCfgHelper.GenerateDataStreamName(mdspA.DetailId, mdspA.ExecutionId, mIsWalkForwardOptRun, dspAnalysisCfgHelper.FileFormat.DTAS)
        sIndexFileName = dspAnalysisCfgHelper.GenerateIndexStreamName(mdspA.DetailId, mdspA.ExecutionId, mIsWalkForwardOptRun, dspAnalysisCfgHelper.FileFormat.DTAS)

        Try
            ' Both deletes share one Try, so if the data file delete throws, the index file delete
            ' is skipped.
            IO.File.Delete(sTradesFileName)
            IO.File.Delete(sIndexFileName)

        Catch ex As IO.IOException
            PexErrorLog.Write("Error while deleting file(s) : " & sTradesFileName & " / " & sIndexFileName)
            PexErrorLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flattens a Trade into the record that the writers save. Entries get zero or empty values in
    ''' every exit-only field, so an entry record never carries profit, efficiency or price-range
    ''' values.
    ''' </summary>
    Private Function MakeTradeRecord(t As Trade) As pmData.TradeRecord
        Dim tRec As pmData.TradeRecord = Nothing

        tRec.TradeDate = t.TradeDate
        tRec.SignalDate = t.SignalDate
        tRec.Symbol = t.Symbol
        tRec.InstrumentCat = t.InstrumentCategory
        tRec.AssetClass = t.AssetClass
        tRec.Type = t.Type
        ' Stays False except for the two exit types; a type outside the four listed keeps False
        ' and gets no TradeTypeDesc.
        tRec.IsExit = False
        Select Case t.Type
            Case pmStruct.pmData.TradeType.LONG_ENTRY
                tRec.TradeTypeDesc = pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_ENTRY
            Case pmStruct.pmData.TradeType.LONG_EXIT
                tRec.TradeTypeDesc = pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_EXIT
                tRec.IsExit = True
            Case pmStruct.pmData.TradeType.SHORT_ENTRY
                tRec.TradeTypeDesc = pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_SHORT_ENTRY
            Case pmStruct.pmData.TradeType.SHORT_EXIT
                tRec.TradeTypeDesc = pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_SHORT_EXIT
                tRec.IsExit = True
        End Select

        tRec.Price = t.Price
        tRec.Contracts = t.Contracts
        tRec.Commissions = t.Commissions

        If t.Type = pmData.TradeType.LONG_EXIT Or t.Type = pmData.TradeType.SHORT_EXIT Then
            tRec.Profit = t.Profit
            tRec.PercentProfit = t.PercentProfit
            tRec.BarsInTrade = t.BarsInTrade
            ' Marks the sign of profit: 12.5 gives W, -3 gives L and exactly 0 gives the character
            ' 0, although the running statistics count that break-even exit as a loser.
            If t.Profit > 0.0 Then
                tRec.WinLoss = "W"
            ElseIf t.Profit < 0.0 Then
                tRec.WinLoss = "L"
            ElseIf t.Profit = 0.0 Then
                tRec.WinLoss = "0"
            End If
            ' Called only in the exit branch because CalculateEfficiency throws for entry types.
            tRec.Efficiency = t.CalculateEfficiency()

            tRec.EntryEfficiency = t.EntryEfficiency
            tRec.ExitEfficiency = t.ExitEfficiency

            tRec.DrawDown = t.Drawdown
            tRec.DrawdownDate = t.DrawdownDate
            tRec.DrawdownPct = t.DrawdownPct
            tRec.DrawdownPctDate = t.DrawdownPctDate
            tRec.Runup = t.Runup
            tRec.RunupDate = t.RunupDate
            tRec.RunupPct = t.RunupPct
            tRec.RunupPctDate = t.RunupPctDate
            tRec.HighPrice = t.HighPrice
            tRec.LowPrice = t.LowPrice
            tRec.OpenPrice = t.OpenPrice
            tRec.TimeInTrade = t.TimeInTrade
            tRec.RollAmount = t.RollAmount
        Else
            tRec.Profit = 0.0
            tRec.PercentProfit = 0.0
            tRec.BarsInTrade = 0
            tRec.WinLoss = ""
            tRec.Efficiency = 0.0
            tRec.EntryEfficiency = 0.0
            tRec.ExitEfficiency = 0.0

            tRec.DrawDown = 0.0
            ' Nothing assigned to a Date gives its default, Date.MinValue.
            tRec.DrawdownDate = Nothing
            tRec.DrawdownPct = 0.0
            tRec.DrawdownPctDate = Nothing
            tRec.Runup = 0.0
            tRec.RunupDate = Nothing
            tRec.RunupPct = 0.0
            tRec.RunupPctDate = Nothing
            tRec.HighPrice = 0.0
            tRec.LowPrice = 0.0
            tRec.OpenPrice = 0.0
            tRec.TimeInTrade = New TimeSpan
        End If
        tRec.PositionID = t.PositionID
        ' PositionID is held as a Double in Trade; CInt converts it back, rounding any fraction to
        ' the nearest even integer.
        tRec.TradeNumber = CInt(t.PositionID)
        tRec.GroupIndex = t.GroupIndex
        tRec.StrategyIndex = t.StrategyIndex
        ' StrVal turns Nothing or whitespace-only text into an empty string, so these record
        ' fields never hold Nothing.
        tRec.StrategyName = StrVal(t.Strategy)
        tRec.SubStrategy = StrVal(t.SubStrategy)
        tRec.InstrumentID = t.InstrumentID

        tRec.MoneyManagement = StrVal(t.MoneyManagementString)
        tRec.MoneyManagementType = StrVal(t.MoneyManagementType)
        tRec.Constraint = StrVal(t.ConstraintString)
        Return tRec
    End Function

    ''' <summary>
    ''' Normalises Nothing, empty or whitespace-only text to String.Empty and returns anything else
    ''' unchanged and untrimmed: two spaces give an empty string, while a padded A keeps its spaces.
    ''' </summary>
    Private Function StrVal(sVal As String) As String
        If String.IsNullOrWhiteSpace(sVal) Then
            Return String.Empty
        End If
        Return sVal
    End Function

    ''' <summary>
    ''' Every trade, entry or exit, comes through here. The size check runs after the add, so a
    ''' triggered flush includes this trade; VB's Or evaluates both sides, and both are plain reads.
    ''' </summary>
    Private Sub AddTrade(ByVal t As Trade)
        mTrades.Add(t)
        mTradeCount += 1
        If mTrades.Count >= TRADE_CHUNK_SIZE Or mAutoFlushToDisk Then ClearTrades()
    End Sub

    ''' <summary>
    ''' Writes every buffered trade and then empties the buffer, which is how the last partial chunk
    ''' gets out; counters and statistics are untouched.
    ''' </summary>
    Public Sub ClearTrades()
        FlushTradeRecords()
        ' Cleared only after the flush returns, so if writing throws the trades stay buffered.
        mTrades.Clear()
    End Sub

    Private Sub FlushTradeRecords()
        PexErrorLog.WriteArgs("pcTrades.FlushTradeRecord - Flushing records ", mTrades.Count)

        ' A new writer is opened for each flush and disposed when it ends, so each chunk is
        ' written through its own writer.
        Using tradesWriter As dspTradesWriter = mdspA.CreateTradesWriter(mIsWalkForwardOptRun) ' allow usage of result

            For Each trd As Trade In mTrades

                Dim tRec As pmData.TradeRecord = MakeTradeRecord(trd)

                tradesWriter.SaveTrade(tRec, True)

                ' Charting
                If mChartingInstrumentsEnabled Then

                    ' Get the file name for this trade, may be nothing
                    Dim sChartingFileName As String = mChartingFilesEngine.getTradeFileName(trd)

                    ' In VB a Nothing string compares equal to an empty string, so both skip the
                    ' chart write for this trade.
                    If sChartingFileName <> Nothing Then

                        ' Get a writer and write the chart file
                        Using chartWriter As dspTradesWriter = mdspA.CreateTradesWriter(sChartingFileName)

                            ' A chart writer is opened and disposed for every charted trade rather
                            ' than once per flush.
                            chartWriter.SaveTrade(tRec, False)
                        End Using

                    End If

                End If

            Next

        End Using

    End Sub

#Region "Trade"

    ''' <summary>
    ''' Holds one fill, either an entry or an exit. Entries come from the shorter constructor and
    ''' carry no profit, range or time-in-trade data; exits carry the price range, runup and
    ''' drawdown figures that the efficiency properties are derived from.
    ''' </summary>
    Public Class Trade

        Public Sub New(ByRef posId As Integer, ByRef instId As Integer, ByRef symbol As String, ByRef currencyCode As String, ByRef instCat As Integer, ByRef assetCls As Integer, ByRef displayType As Integer, ByRef pointval As Double, ByRef trdDate As DateTime, ByRef priceBarIDX As Integer, ByRef signaldt As DateTime, ByRef typ As pmData.TradeType, ByRef contrcts As Double, ByRef prc As Double, ByRef commiss As Double, ByRef grp As Integer, ByRef strat As Integer, ByVal stratname As String, ByVal substrat As String, ByRef MoneyMgmtInfo As String, ByRef constraintInfo As String)

            ' A trade built here keeps zero for profit, range, runup, drawdown and roll amount, a
            ' zero TimeInTrade and Date.MinValue for the runup and drawdown dates.
            mPositionID = posId
            mInstrumentID = instId
            mSymbol = symbol
            mInstrumentCat = instCat
            mAssetClass = assetCls
            mPointVal = pointval
            mDate = trdDate
            mSignalDate = signaldt ' 20080521 This should be the close of the [right] prior bar
            mBarIndex = priceBarIDX
            mType = typ
            mContracts = contrcts
            mPrice = prc
            mCommissions = commiss
            mGroupIndex = grp
            mStrategyIndex = strat
            mStrategyName = stratname
            mSubStrategy = substrat
            ' The money management text is split into type and value, while the constraint text is
            ' stored whole.
            SetMoneyManagement(MoneyMgmtInfo)
            mConstraint = constraintInfo
        End Sub

        Public Sub New(ByRef posId As Integer, ByRef instId As Integer, ByRef symbol As String, ByRef currencyCode As String, ByRef instCat As Integer, ByRef assetCls As Integer, ByRef displayType As Integer, ByRef pointval As Double, ByRef trdDate As DateTime, ByRef priceBarIDX As Integer, ByRef signaldt As DateTime, ByRef typ As pmData.TradeType, ByRef contrcts As Double, ByRef prc As Double, ByRef commiss As Double, ByRef pft As Double, ByRef pctpft As Double, ByRef grpID As Integer, ByRef stratID As Integer, ByRef stratname As String, ByRef substrat As String, ByRef open As Double, ByRef h As Double, ByRef l As Double, ByRef priceRU As Double, ByRef priceDD As Double, ByRef priceSpread As Double, ByRef priceRUPct As Double, ByRef priceDDPct As Double, ByRef priceRunupBar As DateTime, ByRef priceRunupPctBar As DateTime, ByRef priceDrawdownBar As DateTime, ByRef priceDrawdownPctBar As DateTime, ByRef entryDate As Date, ByRef entryPriceBarIDX As Integer, ByRef barsInTrade As Integer, ByRef MoneyMgmtInfo As String, ByRef rollAmt As Double)

            ' Exit constructor: it leaves the constraint text Nothing, which MakeTradeRecord turns
            ' into an empty string.
            mPositionID = posId
            mInstrumentID = instId
            mSymbol = symbol
            mInstrumentCat = instCat
            mAssetClass = assetCls
            mPointVal = pointval
            mDate = trdDate
            mSignalDate = signaldt
            mBarIndex = priceBarIDX
            mType = typ
            mContracts = contrcts
            mPrice = prc
            mCommissions = commiss
            mGroupIndex = grpID
            mStrategyIndex = stratID
            mStrategyName = stratname
            mSubStrategy = substrat
            mProfit = pft
            mPercentProfit = pctpft
            mBarsInTrade = barsInTrade
            ' An entry at 09:30 and an exit at 15:45 on the same day give 6 hours 15 minutes; an
            ' entryDate after the exit date gives a negative span.
            mTimeInTrade = trdDate.Subtract(entryDate)
            mRollAmount = rollAmt
            'formerly CalculatePotentials ....
            mHighPrice = h
            mLowPrice = l
            mRunup = priceRU
            mDrawDown = priceDD
            ' EntryPrice and CalculateEfficiency both depend on this value.
            mSpread = priceSpread
            mRunupPct = priceRUPct
            mDrawdownPct = priceDDPct
            mRunupDate = priceRunupBar
            mRunupPctDate = priceRunupPctBar
            mDrawdownDate = priceDrawdownBar
            mDrawdownPctDate = priceDrawdownPctBar
            mOpenPrice = open
            SetMoneyManagement(MoneyMgmtInfo)
        End Sub

        ''' <summary>
        ''' Splits at the first colon: Fixed:100 gives type Fixed and value 100, A:B:C gives A and
        ''' B:C, text without a colon gives an empty type with the whole text as value, and Nothing
        ''' gives two empty strings.
        ''' </summary>
        Private Sub SetMoneyManagement(ByVal sMMInfo As String)
            If sMMInfo Is Nothing Then ' Avoid crash for Reports runied
                mMoneyManagementType = String.Empty
                mMoneyManagement = String.Empty
                Exit Sub
            End If
            Dim colonIndex As Integer = 0
            colonIndex = sMMInfo.IndexOf(":")
            If colonIndex < 0 Then
                mMoneyManagementType = String.Empty
                mMoneyManagement = sMMInfo
                Exit Sub
            End If
            mMoneyManagementType = sMMInfo.Substring(0, colonIndex)
            mMoneyManagement = sMMInfo.Substring(colonIndex + 1)
        End Sub

        Public ReadOnly Property MoneyManagementString() As String
            Get
                Return mMoneyManagement
            End Get
        End Property

        Public ReadOnly Property ConstraintString() As String
            Get
                Return mConstraint
            End Get
        End Property

        Public ReadOnly Property MoneyManagementType() As String
            Get
                Return mMoneyManagementType
            End Get
        End Property

        ''' <summary>
        ''' Held as a Double though both constructors take an Integer; MakeTradeRecord converts it
        ''' back with CInt.
        ''' </summary>
        Private mPositionID As Double
        Private mInstrumentID As Integer
        Private mSymbol As String
        Private mInstrumentCat As Integer
        Private mAssetClass As Integer
        Private mPointVal As Double
        Private mBarIndex As Integer
        Private mDate As DateTime
        Private mSignalDate As DateTime
        Private mType As pmData.TradeType
        Private mPrice As Double
        Private mContracts As Double
        Private mCommissions As Double
        Private mProfit As Double
        Private mPercentProfit As Double
        Private mBarsInTrade As Integer
        Private mTimeInTrade As TimeSpan
        Private mGroupIndex As Integer
        Private mStrategyIndex As Integer
        Private mStrategyName As String
        Private mSubStrategy As String
        'The following fields are used for filtered .mget filters, etc...
        Private mRunup As Double
        Private mDrawDown As Double
        Private mRunupPct As Double
        Private mDrawdownPct As Double
        Private mSpread As Double  'exit price - entry price!
        Private mOpenPrice As Double
        Private mHighPrice As Double
        Private mLowPrice As Double
        Private mRunupDate As DateTime
        Private mRunupPctDate As DateTime
        Private mDrawdownDate As DateTime
        Private mDrawdownPctDate As DateTime

        Private mMoneyManagement As String
        Private mMoneyManagementType As String
        Private mConstraint As String = Nothing
        Private mRollAmount As Double = 0

        Public ReadOnly Property PositionID() As Double
            Get
                Return mPositionID
            End Get
        End Property

        Public ReadOnly Property InstrumentID() As Integer
            Get
                Return mInstrumentID
            End Get
        End Property

        Public ReadOnly Property Symbol() As String
            Get
                Return mSymbol
            End Get
        End Property

        Public ReadOnly Property InstrumentCategory() As Integer
            Get
                Return mInstrumentCat
            End Get
        End Property

        Public ReadOnly Property AssetClass() As Integer
            Get
                Return mAssetClass
            End Get
        End Property

        Public ReadOnly Property BarIndex() As Integer
            Get
                Return mBarIndex
            End Get
        End Property

        Public ReadOnly Property TradeDate() As Date
            Get
                Return Me.mDate
            End Get
        End Property

        Public ReadOnly Property SignalDate() As Date
            Get
                Return Me.mSignalDate
            End Get
        End Property

        Public ReadOnly Property Type() As pmData.TradeType
            Get
                Return Me.mType
            End Get
        End Property

        Public ReadOnly Property Price() As Double
            Get
                Return Me.mPrice
            End Get
        End Property

        Public ReadOnly Property Contracts() As Double
            Get
                Return Me.mContracts
            End Get
        End Property

        Public ReadOnly Property Commissions() As Double
            Get
                Return Me.mCommissions
            End Get
        End Property

        Public ReadOnly Property Profit() As Double
            Get
                Return Me.mProfit
            End Get
        End Property

        Public ReadOnly Property RollAmount() As Double
            Get
                Return Me.mRollAmount
            End Get
        End Property

        Public ReadOnly Property PercentProfit() As Double
            Get
                Return Me.mPercentProfit
            End Get
        End Property

        Public ReadOnly Property BarsInTrade() As Integer
            Get
                Return Me.mBarsInTrade
            End Get
        End Property

        Public ReadOnly Property TimeInTrade() As TimeSpan
            Get
                Return Me.mTimeInTrade
            End Get
        End Property

        Public ReadOnly Property GroupIndex() As Integer
            Get
                Return Me.mGroupIndex
            End Get
        End Property

        Public ReadOnly Property StrategyIndex() As Integer
            Get
                Return Me.mStrategyIndex
            End Get
        End Property

        Public ReadOnly Property Strategy() As String
            Get
                Return Me.mStrategyName
            End Get
        End Property

        Public ReadOnly Property SubStrategy() As String
            Get
                Return Me.mSubStrategy
            End Get
        End Property

        'this property is used for filtered .mget filters, etc...
        Public ReadOnly Property HighPrice() As Double
            Get
                Return Me.mHighPrice
            End Get
        End Property

        Public ReadOnly Property LowPrice() As Double
            Get
                Return Me.mLowPrice
            End Get
        End Property

        Public ReadOnly Property OpenPrice() As Double
            Get
                Return Me.mOpenPrice
            End Get
        End Property

        ''' <summary>
        ''' Returns the high-low range for either exit type and throws pcException for entries.
        ''' </summary>
        Private ReadOnly Property PotentialPriceChange() As Double
            Get
                Select Case Me.Type
                    Case pmData.TradeType.LONG_EXIT
                        Return mHighPrice - mLowPrice
                    Case pmData.TradeType.SHORT_EXIT
                        Return mHighPrice - mLowPrice
                    Case Else
                        Throw New pcException("May only calculate potentials on trade exit")
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Ratio of the captured move mSpread to the range. Long: entry 100, exit 104, high 105,
        ''' low 99 gives 4 over 6 = 0.667. Short divides by low minus high, so a short from 100 to
        ''' 96 in the same range gives -4 over -6 = 0.667. A zero range gives NaN; entry types throw
        ''' pcException.
        ''' </summary>
        Public Function CalculateEfficiency() As Double
            Dim audRet As Double
            Dim audPotentialMovement As Double = 0.0
            Select Case Me.Type
                Case pmData.TradeType.LONG_EXIT
                    audPotentialMovement = (mHighPrice - mLowPrice)
                Case pmData.TradeType.SHORT_EXIT
                    audPotentialMovement = (mLowPrice - mHighPrice)
                Case Else
                    Throw New pcException("Efficiency may only be calculated on trade exits")
            End Select
            If audPotentialMovement = 0.0 Then
                audRet = Double.NaN
            Else
                audRet = mSpread / audPotentialMovement
            End If
            Return audRet
        End Function
        ''' <summary>
        ''' Entries return their own price; exits recover the entry price as exit price minus
        ''' spread, so an exit at 104 with spread 4 gives 100.
        ''' </summary>
        Public ReadOnly Property EntryPrice() As Double
            Get
                Select Case Me.Type
                    Case pmData.TradeType.LONG_ENTRY, pmData.TradeType.SHORT_ENTRY
                        Return Me.Price
                    Case Else
                        Return Me.Price - Me.mSpread
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Share of the range above the entry for longs, below it for shorts: long entry 100 with
        ''' high 105 and low 99 gives 5/6 = 0.833. Zero range gives NaN, which includes entry trades
        ''' whose high and low stay zero; a non-exit type with a nonzero range gives 0.
        ''' </summary>
        Public ReadOnly Property EntryEfficiency() As Double
            Get
                Dim audRange As Double = Me.HighPrice - Me.LowPrice
                If audRange = 0.0 Then
                    Return Double.NaN
                Else
                    Select Case Me.Type
                        Case pmData.TradeType.LONG_EXIT
                            Return (Me.HighPrice - Me.EntryPrice) / audRange
                        Case pmData.TradeType.SHORT_EXIT
                            Return (Me.EntryPrice - Me.LowPrice) / audRange
                        Case Else
                            Return 0.0
                    End Select
                End If
            End Get
        End Property
        ''' <summary>
        ''' Share of the range below the exit for longs, above it for shorts: long exit 104 with
        ''' high 105 and low 99 gives 5/6 = 0.833, and a short exit at 96 with high 101 and low 95
        ''' also gives 5/6.
        ''' </summary>
        Public ReadOnly Property ExitEfficiency() As Double
            Get
                Dim audRange As Double = Me.HighPrice - Me.LowPrice
                If audRange = 0.0 Then
                    Return Double.NaN
                Else
                    Select Case Me.Type
                        Case pmData.TradeType.LONG_EXIT
                            Return (Me.Price - mLowPrice) / audRange
                        Case pmData.TradeType.SHORT_EXIT
                            Return (Me.HighPrice - Me.Price) / audRange
                        Case Else
                            Return 0.0
                    End Select
                End If
            End Get
        End Property

        Public ReadOnly Property Drawdown() As Double
            Get
                Return mDrawDown
            End Get
        End Property

        Public ReadOnly Property DrawdownPct() As Double
            Get
                Return mDrawdownPct
            End Get
        End Property

        Public ReadOnly Property Runup() As Double
            Get
                Return mRunup
            End Get
        End Property

        Public ReadOnly Property RunupPct() As Double
            Get
                Return mRunupPct
            End Get
        End Property

        Public ReadOnly Property RunupDate() As DateTime
            Get
                Return mRunupDate
            End Get
        End Property

        Public ReadOnly Property RunupPctDate() As DateTime
            Get
                Return mRunupPctDate
            End Get
        End Property

        Public ReadOnly Property DrawdownDate() As DateTime
            Get
                Return mDrawdownDate
            End Get
        End Property

        Public ReadOnly Property DrawdownPctDate() As DateTime
            Get
                Return mDrawdownPctDate
            End Get
        End Property
        ''' <summary>
        ''' Same exit test that MakeTradeRecord uses to choose its exit branch.
        ''' </summary>
        Public ReadOnly Property IsExit() As Boolean
            Get
                Return (Me.Type = pmData.TradeType.LONG_EXIT) Or (Me.Type = pmData.TradeType.SHORT_EXIT)
            End Get
        End Property

    End Class

#End Region

End Class
