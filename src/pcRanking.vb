Option Strict On
Imports pmEngineWrapper
Imports pmStruct
Imports pmStruct.pmData
Imports pmDataSetProviders
Public Class pcRanking
#Region "member declarations"
    Private mSG As pcGroup = Nothing
    Private mRankingStrategy As pmData.RankingStrategy
    Private mRankingCalcObject As pmInterface.IpmRankingCalculation = Nothing
    Private mrankValues() As pmData.PriceRankRecord = Nothing
    Private mReRankTime As Date = Nothing
    Private mNewRanking As Boolean = False
    Private mRankedInstruments() As Integer = Nothing
    Private mRankedSymbols As New List(Of String)
    Private mRankOrderedInstruments As New List(Of Integer)
    Private mRankedInstrumentList As New List(Of UInteger)
    Private mRankedBlockedInstruments() As Integer = Nothing
    Private mRankedBlockedInsts As New List(Of Integer)
    Private mExitOnlyInstruments() As Integer = Nothing
    Private mpriceIDX() As Integer = Nothing
    Private mRankingBarsRequired As Integer
    Private mRankDescending As Boolean = True
    Private mTwoPassRanking As Boolean = False
    Private Const TWOPASSRANKINGPARM As String = "2PASSRANKING"

    ''' <summary>
    ''' Builds the ranker for a strategy group. With no trading instruments nothing is loaded and
    ''' mrankValues stays Nothing, so every later ranking call returns without doing anything.
    ''' </summary>
    Public Sub New(ByRef pcGrp As pcGroup, ByVal rankstrategy As pmData.RankingStrategy)
        mSG = pcGrp
        If mSG.TradingInstruments IsNot Nothing AndAlso mSG.TradingInstruments.Length <> 0 Then
            mpriceIDX = mSG.TradingInstruments
            ReDim mrankValues(mpriceIDX.Length - 1)
            mRankingStrategy = rankstrategy
            mTwoPassRanking = False
            InitializeDLL()
            VerifyReferenceData()
            InitializeRankValues(mrankValues)
            If mRankingStrategy.Parms IsNot Nothing Then
                For Each parm As pmData.ParameterRecord In mRankingStrategy.Parms
                    mRankingCalcObject.SetParameterValue(parm.Name, parm.Value.ToString)
                    CheckFor2PassRanking(parm.Name, parm.Value.ToString)
                Next
            End If
            ' Read only after all parameters are applied; SetParameterValue also re-reads it after
            ' every change.
            mRankingBarsRequired = mRankingCalcObject.BarsRequired
            ' mReRankTime is still the default Date here, so the Daily "not later than" check in
            ' GetRankingTime cannot trigger and the result is the end of the start day.
            mReRankTime = GetRankingTime(mRankingStrategy.Compression, mRankingStrategy.MinuteBars, pcGrp.Portfolio.BacktestingRange.StartDate)
            ' move the first re-rank time back one period so that ranking happens at the start of the range
            Select Case mRankingStrategy.Compression
                ' Minute and unlisted compressions are not stepped back, so minute ranking first
                ' fires MinuteBars minutes after the start date.
                Case conBarUnit.Daily
                    ' Daily becomes the end of the day before the start date, so the first bar of
                    ' the start day is due.
                    mReRankTime = mReRankTime.AddDays(-1)
                Case conBarUnit.Weekly
                    mReRankTime = mReRankTime.AddDays(-7)
                Case conBarUnit.MonthEnd
                    ' One month before the last second of the start month, which is always before
                    ' the start date.
                    mReRankTime = mReRankTime.AddMonths(-1)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the ranking once the portfolio's current bar date reaches mReRankTime; otherwise
    ''' the previous outputs stay. A final ranking skips that check and ranks as of the day after
    ''' the backtest end, at bar BarCount + 1.
    ''' </summary>
    Private Sub PerformRanking(Optional ByVal bFinalRanking As Boolean = False)
        If mrankValues Is Nothing Then
            Exit Sub
        End If

        ' we use group's ranking time to synchronize the group and portfolio
        ' if group's re-rank time has not come then dont recalc ranks and just use existing ones (to avoid incremental changes)
        Dim currentBarDate As Date = mSG.Portfolio.CurrentBarDate
        Dim currentBar As Integer = mSG.Portfolio.CurrentBar
        If bFinalRanking Then
            currentBarDate = mSG.Portfolio.BacktestingRange.EndDate.AddDays(1).Date
            currentBar = mSG.Portfolio.BarCount + 1
        Else
            If currentBarDate < mReRankTime Then
                Exit Sub
            End If
        End If

        Dim bLogEnabled As Boolean = False
        If mSG.RankingLog IsNot Nothing Then
            bLogEnabled = True
            ' initialize log for this ranking
            mSG.RankingLog.InitializeRanking(currentBar, currentBarDate)
        End If

        ' Rank every Price1 in Price collection irrespective of portfolio trading session date
        ' for current symbol (Price), create Bars object, if we have enough bars then process ranking
        ' at current bar for this symbol, otherwise skip the symbol and continue to next symbol
        InitializeRankValues(mrankValues)
        Dim bAtLeastOneNewRank As Boolean = CalculateRankingValues(mrankValues, currentBar, currentBarDate, bLogEnabled, bFinalRanking)

        ' The next due time advances even when no symbol got a valid rank. The previous outputs
        ' then stay in place until the next due time.
        mReRankTime = GetRankingTime(mRankingStrategy.Compression, mRankingStrategy.MinuteBars, currentBarDate)

        'if at least oneNewRank then perform ranking 
        If bAtLeastOneNewRank Then
            ' Set only here and cleared by ResetNewRankingFlag, so callers see it until they reset
            ' it.
            mNewRanking = True
            'sort newrank into ranking order

            SortAndRankValues(mrankValues, mRankedInstruments, mRankedInstrumentList, mRankOrderedInstruments, mRankedSymbols, mRankedBlockedInstruments, mRankedBlockedInsts, True, bLogEnabled)
            If dspLogCfg.DetailedRankingLogsEnabled Then
                Dim hdl As String = "******** Ranking results for bar " & currentBar.ToString & " on " & currentBarDate.ToString("MM/dd/yyyy HH:mm")
                pmError.PexErrorLog.Write(hdl, dspLogCfg.RankingLog(True, mSG.Name))
                ' Detailed log lines follow TradingInstruments order, not rank order.
                For i As Integer = 0 To mrankValues.Length - 1
                    Dim hdl2 As String = mSG.Prices(mSG.TradingInstruments(i)).Instrument.Symbol & "," & mrankValues(i).RankValue.ToString & "," & mrankValues(i).RankPercentile.ToString
                    pmError.PexErrorLog.Write(hdl2, dspLogCfg.RankingLog(True, mSG.Name))
                Next
                Dim hdl1 As String = "*****************************************************"
                pmError.PexErrorLog.Write(hdl1, dspLogCfg.RankingLog(True, mSG.Name))
            End If
            'log the ranked symbols
            Dim strRankList As String = ""
            Dim currentSymbol As String = ""
            ' mRankedInstruments holds indices into TradingInstruments for allowed symbols only,
            ' best first. Blocked symbols are not in this log line.
            For i As Integer = 0 To mRankedInstruments.Length - 1
                currentSymbol = mSG.Prices(mSG.TradingInstruments(mRankedInstruments(i))).Instrument.Symbol
                If i > 0 Then strRankList &= ","
                strRankList &= currentSymbol
            Next
            mSG.LogSymbolRanking(strRankList, currentBarDate)
        End If
    End Sub

    ''' <summary>
    ''' Copies one group's symbol performance into the calculation's record, tagged with sgID as the
    ''' group it came from.
    ''' </summary>
    Private Function ConvertToExSpr( _
        ByVal sgID As Integer, _
        ByRef sgpr As StrategyGroupSymbolPerformance) _
        As pmInterface.pmExData.exStrategyGroupSymbolPerformanceRecord

        Return New pmInterface.pmExData.exStrategyGroupSymbolPerformanceRecord With { _
            .StrategyGroupID = sgID, _
            .InstrumentID = sgpr.InstrumentID, _
            .Symbol = sgpr.Symbol, _
            .RealizedInvestment = sgpr.RealizedInvestment, _
            .RealizedReturn = sgpr.RealizedReturn, _
            .RealizedTradeCount = sgpr.RealizedTradeCount, _
            .RealizedQuantity = sgpr.RealizedQuantity, _
            .UnrealizedInvestment = sgpr.UnrealizedInvestment, _
            .UnrealizedReturn = sgpr.UnrealizedReturn, _
            .UnrealizedTradeCount = sgpr.UnrealizedTradeCount, _
            .UnrealizedQuantity = sgpr.UnrealizedQuantity _
        }
    End Function

    ''' <summary>
    ''' Calculates ranking values for each symbol
    ''' </summary>
    ''' <param name="rv"></param>
    ''' <returns>Returns True if at least one symbol in the price collection has a ranking value</returns>
    ''' <remarks></remarks>
    Private Function CalculateRankingValues( _
        ByRef rv() As pmData.PriceRankRecord, _
        ByVal currentBar As Integer, _
        ByVal currentBarDate As Date, _
        ByVal bLogEnabled As Boolean, _
        ByVal bFinalRanking As Boolean) _
        As Boolean

        Dim bAtLeastOneNewRank As Boolean = False
        Dim pr As pcPrice = Nothing

        ' Symbol performance is cleared and reloaded on every ranking event: own group first, then
        ' every other group, each record tagged with its group's ID.
        If mRankingCalcObject.PerformanceCalculationsEnabled Then
            Dim spDict As Dictionary(Of Integer, StrategyGroupSymbolPerformance)
            mRankingCalcObject.InitializeSymbolPerformance()

            'Get current symbol-level performance (for current symbol) for each Group
            spDict = mSG.TradeSymbolPerformance
            For Each kvp In spDict
                mRankingCalcObject.SetSymbolPerformance(ConvertToExSpr(mSG.GroupID, kvp.Value))
            Next

            'Get current symbol-level performance (for current symbol) for the other Groups in the Portfolio
            For idx As Integer = 0 To mSG.Portfolio.StrategyGroups.Count - 1
                Dim gid As Integer = mSG.Portfolio.Group(idx).GroupID
                If gid = mSG.GroupID Then Continue For
                spDict = mSG.Portfolio.Group(idx).TradeSymbolPerformance
                For Each kvp In spDict
                    mRankingCalcObject.SetSymbolPerformance(ConvertToExSpr(gid, kvp.Value))
                Next
            Next
        End If

        Dim rx As Integer = 0
        For i As Integer = 0 To mrankValues.Length - 1
            Try
                ' Try to get price
                pr = GetRankingPrice(i, bFinalRanking, currentBarDate, rx)
                ' get symbol object
                If pr IsNot Nothing Then
                    Dim sym As String = pr.Instrument.Symbol
                    If rx >= 0 Then
                        ' try to get the ranking price bars
                        Dim prBars As List(Of pmInterface.pmExData.exPriceBarRecord) = pr.GetRankingBars(mRankingBarsRequired)
                        ' When the price cannot supply the bars, the record keeps its reset values
                        ' (ValidRank False, RankValue 0) rather than the worst-end value from
                        ' SetSymbolRankInvalid.
                        If prBars IsNot Nothing Then

                            'copy bars to pmRanking bars
                            Dim prbars_p As List(Of pmInterface.pmExData.exPriceBarRecord) = prBars
                            mRankingCalcObject.SetRankingPriceBars(prbars_p, pr.InstrumentRecord, currentBar)

                            'Populate reference pricebars
                            Dim bRefBarsOK As Boolean = True
                            ' Every reference series must be available with enough bars. The first
                            ' missing one marks the symbol invalid and skips its calculation.
                            For Each iDat As Integer In DataSeriesList
                                Dim refBar As Integer = -1
                                Dim refpr As pcPrice = GetRankingReferencePrice(pr.Instrument.InstrumentID, iDat, currentBarDate, refBar)
                                If refpr Is Nothing Then
                                    bRefBarsOK = False
                                    SetSymbolRankInvalid(rv, i)
                                    Exit For
                                End If
                                mRankingCalcObject.SetReferencePriceBars(iDat, pr.Instrument.Symbol, refpr.PriceBars)
                            Next

                            If bRefBarsOK Then
                                'now call the rank calculation calculation
                                mRankingCalcObject.SetPortfolioVariables(mSG.Portfolio.mPortfolioVars)
                                mRankingCalcObject.SetSysGroupVariables(mSG.mSysGroupVars)
                                rv(i).RankValue = mRankingCalcObject.GetRankingValue
                                mSG.mSysGroupVars = mRankingCalcObject.GetSysGroupVariables
                                mSG.Portfolio.mPortfolioVars = mRankingCalcObject.GetPortfolioVariables
                                rv(i).AllowTrading = mRankingCalcObject.AllowTrading()
                                rv(i).ValidRank = True

                                'write ranking values to log if enabled
                                If bLogEnabled Then
                                    ' initialize log for this symbol
                                    mSG.RankingLog.InitializeSymbol(sym)
                                    ' Write values for StrategyGroup-Level Variables that were Traced
                                    Dim trval() As pmInterface.pmExData.exTraceValue = mRankingCalcObject.TraceValues
                                    If trval IsNot Nothing Then
                                        For Each tr As pmInterface.pmExData.exTraceValue In trval
                                            mSG.RankingLog.SetVariableValue(sym, tr.VarName, tr.VarValue)
                                        Next
                                    End If
                                End If
                                'indicate that there is atleast one rank for this ranking event
                                bAtLeastOneNewRank = True
                            End If
                        End If
                    Else
                        SetSymbolRankInvalid(rv, i)
                    End If
                Else
                    SetSymbolRankInvalid(rv, i)
                End If
            Catch ex As Exception
                ' The symbol is marked invalid and the exception rethrown, so the remaining
                ' symbols are not ranked and the whole ranking event ends with the exception.
                pmError.PexErrorLog.Write(" ***** Error getting ranking prices: " & ex.Message)
                SetSymbolRankInvalid(rv, i)
                Throw ex
            End Try
        Next

        'return if ranking should be performed or not
        Return bAtLeastOneNewRank
    End Function

    ''' <summary>
    ''' Uses the worst possible value for the calculation's direction so the record sorts to the end
    ''' of the best-first walk.
    ''' </summary>
    Private Sub SetSymbolRankInvalid(ByRef rv() As pmData.PriceRankRecord, ByVal iPriceIdx As Integer)
        rv(iPriceIdx).ValidRank = False
        If mRankingCalcObject.HighValuesAreBetter Then
            rv(iPriceIdx).RankValue = Double.MinValue
        Else
            rv(iPriceIdx).RankValue = Double.MaxValue
        End If

    End Sub


    ''' <summary>
    ''' Returns the series used to rank symbol i, or Nothing to skip it. RankingPrices, when
    ''' present, replaces the trading prices; a missing entry there skips the symbol with no
    ''' fallback.
    ''' </summary>
    Private Function GetRankingPrice(ByVal tradingInstrumentIDX As Integer, ByVal bFinalRanking As Boolean, ByRef currentDate As Date, ByRef currentRankingBar As Integer) As pcPrice
        ' check if we there are enough bars for the current symbol
        ' if not then skip this symbol
        Dim pr As pcPrice = Nothing
        ' With zero required bars, no symbol is ranked at all.
        If mRankingBarsRequired < 1 Then
            ' required bars is zero
            ' skip this symbol and continue with next symbol
            Return Nothing
        End If
        If mSG.RankingPrices Is Nothing Then
            pr = mSG.Prices(mSG.TradingInstruments(tradingInstrumentIDX))
        Else
            ' if we are using separate pricebars for ranking
            If mSG.RankingPrices(mSG.TradingInstruments(tradingInstrumentIDX)) Is Nothing Then
                ' skip this symbol, continue with next symbol
                Return Nothing
            Else
                pr = mSG.RankingPrices(mSG.TradingInstruments(tradingInstrumentIDX))
            End If
        End If

        ' The symbol needs a current ranking bar of at least mRankingBarsRequired: with 20
        ' required, bar 20 or later.
        currentRankingBar = pr.GetCurrentRankingBar(currentDate, bFinalRanking)
        ' check if we there are enough bars for the current symbol
        ' if not then skip this symbol
        If currentRankingBar < mRankingBarsRequired Then
            '   requires at least mRankingBarsRequired to perform Ranking calc
            '   skip this symbol and continue with next symbol
            pr = Nothing
            Return pr
        End If
        Return pr
    End Function

    Private Function GetRankingReferencePrice( _
        ByVal tradingInstID As Integer, _
        ByVal refID As Integer, _
        ByVal currentDate As Date, _
        ByRef currentRefBar As Integer) _
    As pcPrice
        ' currentRefBar stays -1 whenever no usable reference price is found.
        currentRefBar = -1
        If mRankingBarsRequired < 1 Then
            ' required bars is zero
            ' skip this symbol and continue with next symbol
            Return Nothing
        End If
        ' Get Reference Price
        Dim refPrice As pcPrice = mSG.RefInstPrices(refID, tradingInstID)
        If refPrice Is Nothing Then
            'skip this symbol, we didnt get reference pricebars for this ranking event
            Return Nothing
        End If
        'get current bar for reference price
        Dim refbardate As Date = Nothing
        currentRefBar = refPrice.GetEffectiveBarForDate(currentDate, True, refbardate)

        ' With 20 required bars the reference needs a current bar of at least 19, i.e. 20 bars
        ' counted from 0 up to and including the current one.
        If currentRefBar - mRankingBarsRequired + 1 < 0 Then
            '   requires at least mRankingBarsRequired to perform Ranking calc
            '   skip this symbol and continue with next symbol
            refPrice = Nothing
            Return refPrice
        End If

        Return refPrice
    End Function

    ''' <summary>
    ''' Always single-pass and ignores mReRankTime. Returns the allowed indices into
    ''' TradingInstruments, best first, or the previous result when no symbol could be ranked.
    ''' </summary>
    Public Function PerformFinalRanking() As Integer()
        PerformRanking(True)
        Return mRankedInstruments
    End Function

    ''' <summary>
    ''' Reading this property may run a ranking event and advance ReRankTime, so each read has side
    ''' effects.
    ''' </summary>
    Public ReadOnly Property Ranking() As Integer()
        Get
            If mTwoPassRanking Then
                PerformRanking2Passes(False)
            Else
                PerformRanking(False)
            End If

            Return mRankedInstruments
        End Get
    End Property

    ''' <summary>
    ''' Group symbol IDs from SetSymbolID for every record in rank order, blocked and invalid
    ''' included.
    ''' </summary>
    Public ReadOnly Property RankedInstrumentList() As List(Of UInteger)
        Get
            Return mRankedInstrumentList
        End Get
    End Property

    ''' <summary>
    ''' InstrumentIDs of every record in rank order, blocked and invalid included.
    ''' </summary>
    Public ReadOnly Property RankOrderedInstruments() As List(Of Integer)
        Get
            Return mRankOrderedInstruments
        End Get
    End Property

    ''' <summary>
    ''' Symbols of every record in rank order. The same list object is cleared and refilled by each
    ''' ranking.
    ''' </summary>
    Public ReadOnly Property RankedSymbols() As List(Of String)
        Get
            Return mRankedSymbols
        End Get
    End Property


    Public ReadOnly Property NewRanking() As Boolean
        Get
            Return mNewRanking
        End Get
    End Property

    Private mrankValues1() As pmData.PriceRankRecord = Nothing
    Private mrankValues2() As pmData.PriceRankRecord = Nothing

    ''' <summary>
    ''' Used instead of PerformRanking when two-pass ranking is on. This path never sets
    ''' mNewRanking, and PerformFinalRanking always takes the single-pass path.
    ''' </summary>
    Private Sub PerformRanking2Passes(Optional ByVal bForceRanking As Boolean = False)

        ' The rank value is the difference between the previous RankPercentile (first pass)
        ' and the current RankPercentile (second pass).
        ' On the first ranking event only the first pass values are stored.

        If mrankValues Is Nothing Then
            Exit Sub
        End If

        ' we use group's ranking time to synchronize the group and portfolio
        ' if group's re-rank time has not come then dont recalc ranks and just use existing ones (to avoid incremental changes)

        Dim currentBarDate As Date = mSG.Portfolio.CurrentBarDate
        Dim currentBar As Integer = mSG.Portfolio.CurrentBar

        If currentBarDate < mReRankTime Then
            Exit Sub
        End If

        Dim bLogEnabled As Boolean = False
        If mSG.RankingLog IsNot Nothing Then
            bLogEnabled = True
            ' initialize log for this ranking
            mSG.RankingLog.InitializeRanking(currentBar, currentBarDate)
        End If

        ' Rank every Price1 in Price collection irrespective of portfolio trading session date
        ' for current symbol (Price), create Bars object, if we have enough bars then process ranking
        ' at current bar for this symbol, otherwise skip the symbol and continue to next symbol
        InitializeRankValues(mrankValues)

        Dim bRankValues1Source1 As Boolean = False
        Dim bRankValues1Source2 As Boolean = False
        'On First Pass
        If mrankValues1 Is Nothing Then
            If mrankValues2 Is Nothing Then

                bRankValues1Source1 = True

                ReDim mrankValues2(mrankValues.Length - 1)

                mrankValues.CopyTo(mrankValues2, 0)
            Else
                bRankValues1Source2 = True
            End If
        End If


        InitializeRankValues(mrankValues2)
        Dim bAtLeastOneNewRank As Boolean = CalculateRankingValues(mrankValues2, currentBar, currentBarDate, bLogEnabled, False)

        mReRankTime = GetRankingTime(mRankingStrategy.Compression, mRankingStrategy.MinuteBars, currentBarDate)

        'if at least oneNewRank then perform ranking 
        If bAtLeastOneNewRank Then
            'sort newrank into ranking order
            Dim mRankedInstrumentstgt() As Integer = Nothing
            Dim mRankedSymboltgt As New List(Of String)
            Dim mRankedInstrumentListtgt As New List(Of UInteger)
            Dim mRankedBlockedInstrumentstgt() As Integer = Nothing
            Dim mRankOrderedInstrumenttgt As New List(Of Integer)
            Dim mRankedBlockedInststgt As New List(Of Integer)


            'Populate Values1 and Values2
            SortAndRankValues(mrankValues2, mRankedInstrumentstgt, mRankedInstrumentListtgt, mRankOrderedInstrumenttgt, mRankedSymboltgt, mRankedBlockedInstrumentstgt, mRankedBlockedInststgt, False, bLogEnabled)

            ' When no baseline existed before this event, the percentiles just computed become the
            ' baseline and the method returns without publishing a ranking. The first two-pass
            ' event therefore leaves mRankedInstruments and the other outputs unchanged and writes
            ' no symbol ranking log.
            If bRankValues1Source1 Or bRankValues1Source2 Then
                ReDim mrankValues1(mrankValues.Length - 1)
                mrankValues2.CopyTo(mrankValues1, 0)
                Exit Sub
            Else


                For i As Integer = 0 To mrankValues2.Length - 1
                    ' AllowTrading comes from the current pass only. Limits are applied afterwards
                    ' by the sort on the difference values.
                    mrankValues(i).AllowTrading = mrankValues2(i).AllowTrading
                    mrankValues(i).NewRanking = mrankValues2(i).NewRanking

                    If mrankValues2(i).ValidRank And mrankValues1(i).ValidRank Then
                        mrankValues(i).ValidRank = True
                    Else
                        mrankValues(i).ValidRank = False
                    End If
                    If mrankValues(i).ValidRank Then
                        ' The two-pass rank value is the change in percentile between consecutive
                        ' ranking events, e.g. 40 on the previous event and 75 now gives 35. It is
                        ' set only when the symbol was valid on both events; otherwise it is 0,
                        ' and the symbol gets no position or percentile.
                        mrankValues(i).RankValue = mrankValues2(i).RankPercentile - mrankValues1(i).RankPercentile
                    Else
                        mrankValues(i).RankValue = 0
                    End If
                Next

                'Sort and rank the values
                SortAndRankValues(mrankValues, mRankedInstruments, mRankedInstrumentList, mRankOrderedInstruments, mRankedSymbols, mRankedBlockedInstruments, mRankedBlockedInsts, True, False)
                'Overwrite the first slot with the second slot
                mrankValues2.CopyTo(mrankValues1, 0)

            End If
            'log the ranked symbols

            Dim strRankList As String = ""
            Dim currentSymbol As String = ""
            For i As Integer = 0 To mRankedInstruments.Length - 1
                currentSymbol = mSG.Prices(mSG.TradingInstruments(mRankedInstruments(i))).Instrument.Symbol
                If i > 0 Then strRankList &= ","
                strRankList &= currentSymbol
            Next
            mSG.LogSymbolRanking(strRankList)
        End If
    End Sub
    ''' <summary>
    ''' Builds a ranker for a calculation DLL without a strategy group: no compression, no filter
    ''' and zero bars required until Init is called. Rank values stay Nothing, so ranking calls do
    ''' nothing.
    ''' </summary>
    Public Sub New(ByVal componentID As Integer, _
                   ByVal dllClass As String, _
                   ByVal dllName As String)
        mSG = Nothing
        mrankValues = Nothing
        mRankingStrategy.ComponentID = componentID
        mRankingStrategy.DLLName = dllName
        mRankingStrategy.DLLClass = dllClass
        mRankingStrategy.Compression = pmData.conBarUnit.None
        mRankingStrategy.MinuteBars = 0
        mRankingStrategy.CalcCompression = pmData.conBarUnit.None
        mRankingStrategy.CalcMinuteBars = 0
        mRankingStrategy.FilterMethod = pmData.enumRankFilterMethod.None
        mRankingStrategy.FilterLimit = 0.0
        mRankingBarsRequired = 0
    End Sub

    ''' <summary>
    ''' Loads the DLL and replaces the stored settings and parameter list with the calculation's own
    ''' defaults. A parameter type other than boolean, double or non-negative integer throws
    ''' InvalidCastException.
    ''' </summary>
    Public Sub Init()
        InitializeDLL()
        mRankingStrategy.ComponentName = mRankingCalcObject.Name
        mRankingStrategy.ComponentDescr = mRankingCalcObject.Description
        mRankingStrategy.Compression = mRankingCalcObject.Compression
        mRankingStrategy.MinuteBars = mRankingCalcObject.MinuteBars
        mRankingStrategy.CalcCompression = mRankingCalcObject.CalcCompression
        mRankingStrategy.CalcMinuteBars = mRankingCalcObject.CalcMinuteBars
        mRankingStrategy.FilterMethod = mRankingCalcObject.FilterMethod
        mRankingStrategy.FilterLimit = mRankingCalcObject.FilterLimit
        If mRankingCalcObject.ParameterList IsNot Nothing Then
            Dim parmLength As Integer = mRankingCalcObject.ParameterList.Length
            ReDim mRankingStrategy.Parms(parmLength - 1)
            Dim i As Integer = 0
            For Each parmrec As pmInterface.pmExData.exParameterRecord In mRankingCalcObject.ParameterList
                mRankingStrategy.Parms(i).Name = parmrec.Name
                mRankingStrategy.Parms(i).Description = parmrec.Description
                mRankingStrategy.Parms(i).Value = parmrec.Value
                Select Case parmrec.PType
                    Case pmInterface.pmExData.exParamType.eptBooleanT
                        mRankingStrategy.Parms(i).Type = pmData.enumParamType.eptBooleanT
                    Case pmInterface.pmExData.exParamType.eptDouble
                        mRankingStrategy.Parms(i).Type = pmData.enumParamType.eptDouble
                    Case pmInterface.pmExData.exParamType.eptIntegerNonneg
                        mRankingStrategy.Parms(i).Type = pmData.enumParamType.eptIntegerNonneg
                    Case Else
                        Throw New InvalidCastException("ExParamType can't be converted into enumParamType")
                End Select
                i += 1
            Next
        End If
        mRankingBarsRequired = mRankingCalcObject.BarsRequired
    End Sub

    Private Function ConvertExParamTypeToParamType(ByVal x As pmInterface.pmExData.exParamType) As pmData.enumParamType
        Select Case x
            Case pmInterface.pmExData.exParamType.eptBooleanT
                Return pmData.enumParamType.eptBooleanT
            Case pmInterface.pmExData.exParamType.eptDouble
                Return pmData.enumParamType.eptDouble
            Case pmInterface.pmExData.exParamType.eptIntegerNonneg
                Return pmData.enumParamType.eptIntegerNonneg
            Case Else
                Throw New InvalidCastException("ExParamType can't be converted into enumParamType")
        End Select
    End Function

    Public Class DLLNameNotFoundException
        Inherits Exception
        Private dllFileName As String
        Public Sub New(ByVal dllName As String)
            dllFileName = dllName
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                Return String.Format(pmResources.Properties.Resources.ERROR_RANKING_STRATEGY_FILE_NOT_EXISTS, dllFileName)
            End Get
        End Property
    End Class

    Public Class DLLNameInvalidException
        Inherits Exception
        Private dllFileName As String
        Public Sub New(ByVal dllName As String)
            dllFileName = dllName
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                Return String.Format(pmResources.Properties.Resources.ERROR_RANKING_STRATEGY_INTERFACE_ERROR, dllFileName)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A missing file gives a separate not-found error. Every later failure, including a class name
    ''' CreateInstance cannot find (it returns Nothing), leaves mRankingCalcObject Nothing and
    ''' surfaces as DLLNameInvalidException.
    ''' </summary>
    Private Sub InitializeDLL()
        'load the ranking calculation dll
        Dim dllFile As New IO.FileInfo(mRankingStrategy.DLLName)
        If Not dllFile.Exists Then
            Throw New DLLNameNotFoundException(mRankingStrategy.DLLName)
        End If

        Dim assm As Reflection.Assembly = Nothing
        Try
            assm = Reflection.Assembly.LoadFrom(mRankingStrategy.DLLName)
            mRankingCalcObject = DirectCast(assm.CreateInstance(mRankingStrategy.DLLClass), pmInterface.IpmRankingCalculation)
            Dim groupID As Integer = 0
            ' Without a group the calculation is initialized with group 0 and no QA log is set up.
            If mSG IsNot Nothing Then groupID = mSG.GroupID
            mRankingCalcObject.Initialize(groupID)
            'get list of parameters the first time
            Dim dllParms() As pmInterface.pmExData.exParameterRecord = mRankingCalcObject.ParameterList
            If mRankingStrategy.Parms IsNot Nothing Then
                For Each parm As pmData.ParameterRecord In mRankingStrategy.Parms
                    For Each dllParmRec As pmInterface.pmExData.exParameterRecord In dllParms
                        ' Stored names match the DLL's list case-insensitively and are set under
                        ' the DLL's spelling.
                        If String.Compare(dllParmRec.Name, parm.Name, True) = 0 Then
                            mRankingCalcObject.SetParameterValue(dllParmRec.Name, parm.Value.ToString)
                        End If
                    Next
                    mRankingCalcObject.SetParameterValue(parm.Name, parm.Value.ToString)
                    CheckFor2PassRanking(parm.Name, parm.Value.ToString)
                Next
            End If
            If dspLogCfg.DetailedRankingLogsEnabled Then
                If mSG IsNot Nothing Then
                    Dim hdl As String = dspLogCfg.RankingLog(False, mSG.Name)
                    ' The group's ranking log is cleared each time the DLL is loaded for a group.
                    pmError.PexErrorLog.ClearLog(Nothing, hdl)
                    mRankingCalcObject.EnableQALog(dspLogCfg.RankingLog(True, mSG.Name))
                End If
            End If
        Catch ex As Exception
            mRankingCalcObject = Nothing
            Throw New DLLNameInvalidException(mRankingStrategy.DLLName)
        End Try
    End Sub

    ''' <summary>
    ''' Resets every record before a calculation. ID is the record's index in TradingInstruments,
    ''' which SortAndRankValues uses to write results back. AllowTrading starts False, so an
    ''' unranked symbol is blocked unless the calculation allows it.
    ''' </summary>
    Private Sub InitializeRankValues(ByRef rv() As pmData.PriceRankRecord)
        For i As Integer = 0 To rv.Length - 1
            rv(i).ID = i
            rv(i).RankValue = 0.0
            rv(i).RankPosition = 0
            rv(i).RankPercentile = 0.0
            rv(i).AllowTrading = False
            rv(i).NewRanking = True
            rv(i).ValidRank = False
        Next
    End Sub

    ''' <summary>
    ''' Fails construction, after logging, when any data series the calculation references has no
    ''' reference instrument defined in the group.
    ''' </summary>
    Private Sub VerifyReferenceData()
        'throw an error here if there is a reference symbol data series missing
        For Each ds As Integer In DataSeriesList
            If Not mSG.RefInstrumentIsDefined(ds) Then
                Dim sMsg As String = String.Format(pmResources.Properties.Resources.ERROR_UNDEFINED_DATA_SERIES, ds, mRankingStrategy.ComponentName, mSG)
                pmError.PexErrorLog.Write(sMsg)
                Throw New Exception(sMsg)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Setting 2PASSRANKING also sets the two-pass flag, which is True only for the value TRUE.
    ''' </summary>
    Public Sub SetParameterValue(ByVal name As String, ByVal val As String)
        mRankingCalcObject.SetParameterValue(name, val)
        CheckFor2PassRanking(name, val)
        mRankingBarsRequired = mRankingCalcObject.BarsRequired
    End Sub

    Private Sub CheckFor2PassRanking(ByVal name As String, ByVal val As String)
        ' Only the 2PASSRANKING parameter changes the flag; it is True when its value is TRUE,
        ' both compared case-insensitively.
        If String.Compare(name, TWOPASSRANKINGPARM, True) = 0 Then
            mTwoPassRanking = (String.Compare(val, "TRUE", True) = 0)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing, not an empty list, when the calculation has no parameters.
    ''' </summary>
    Public ReadOnly Property Parameters() As List(Of pcParameter)
        Get
            Dim parms() As pmInterface.pmExData.exParameterRecord = mRankingCalcObject.ParameterList
            If parms Is Nothing OrElse parms.Length = 0 Then
                Return Nothing
            End If
            Dim plist As New List(Of pcParameter)(parms.Length)
            For i As Integer = 0 To parms.Length - 1
                With parms(i)
                    plist.Add(New pcParameter(.Name, .Description, ConvertExParamTypeToParamType(.PType), .Value, False, False))
                End With
            Next
            Return plist
        End Get
    End Property

    Public ReadOnly Property StrategyValues() As pmData.RankingStrategy
        Get
            Return mRankingStrategy
        End Get
    End Property

    Public ReadOnly Property RankingBarsRequired() As Integer
        Get
            Return mRankingBarsRequired
        End Get
    End Property

    ''' <summary>
    ''' only valid and allowed instruments are ranked
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RankedInstruments() As Integer()
        Get
            ' Indices into TradingInstruments, not InstrumentIDs. Nothing until the first ranking
            ' that produced a valid symbol.
            Return mRankedInstruments
        End Get
    End Property

    ''' <summary>
    ''' InstrumentIDs of blocked records in rank order. The same list object is refilled by each
    ''' ranking.
    ''' </summary>
    Public ReadOnly Property RankedBlockedInstruments() As List(Of Integer)
        Get
            Return mRankedBlockedInsts
        End Get
    End Property

    ''' <summary>
    ''' Indices into TradingInstruments of blocked records, in rank order.
    ''' </summary>
    Public ReadOnly Property RankBlocked() As Integer()
        Get
            Return mRankedBlockedInstruments
        End Get
    End Property

    ''' <summary>
    ''' Empty before the calculation is loaded, so loops over it run zero times.
    ''' </summary>
    Public ReadOnly Property DataSeriesList() As List(Of Integer)
        Get
            If mRankingCalcObject Is Nothing Then
                Return New List(Of Integer)
            Else
                Return mRankingCalcObject.RefDataSeriesList
            End If
        End Get
    End Property

    ''' <summary>
    ''' Records in TradingInstruments order, not rank order. In two-pass mode RankValue holds the
    ''' percentile difference.
    ''' </summary>
    Public ReadOnly Property RankValues() As pmData.PriceRankRecord()
        Get
            Return mrankValues
        End Get
    End Property

    ''' <summary>
    ''' Clears the flag on the ranker and on every record. The next ranking with a valid symbol sets
    ''' them again.
    ''' </summary>
    Public Sub ResetNewRankingFlag()
        mNewRanking = False
        If mrankValues IsNot Nothing Then
            For i As Integer = 0 To mrankValues.Length - 1
                mrankValues(i).NewRanking = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Setting an earlier value makes the next read of Ranking recompute.
    ''' </summary>
    Public Property ReRankTime() As Date
        Get
            Return mReRankTime
        End Get
        Set(ByVal value As Date)
            mReRankTime = value
        End Set
    End Property

    ''' <summary>
    ''' Orders records by RankValue ascending. Equal values compare as 0, and ArrayList.Sort is not
    ''' stable, so tied symbols may come out in any order.
    ''' </summary>
    Public Class RankComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, _
               ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim rx As PriceRankRecord = CType(x, PriceRankRecord)
            Dim ry As PriceRankRecord = CType(y, PriceRankRecord)
            If rx.RankValue = ry.RankValue Then
                Return 0
            ElseIf rx.RankValue > ry.RankValue Then
                Return 1
            Else
                Return -1
            End If

        End Function
    End Class

    ''' <summary>
    ''' Sorts values in new rank and then assigns rank based on index of value in the sorted array, this is then stored in Rank Collection for later use 
    ''' </summary>
    ''' <param name="rvx"></param>
    ''' <remarks></remarks>
    Private Sub SortAndRankValues(ByRef rvx() As pmData.PriceRankRecord, _
            ByRef iRankedInstruments() As Integer, _
            ByRef iRankedInstrumentList As List(Of UInteger), _
            ByRef iRankOrderedInstruments As List(Of Integer), _
            ByRef sRankedSymbols As List(Of String), _
            ByRef iRankedBlockedInstruments() As Integer, _
            ByRef rRankBlockedInstIDS As List(Of Integer), _
            ByVal bApplyLimits As Boolean, _
            ByVal bLogEnabled As Boolean)


        ' Records are sorted in a separate ArrayList so rvx keeps TradingInstruments order. Each
        ' record's ID is its index in rvx and is used to write results back.
        Dim sortedRank As New System.Collections.ArrayList


        ' get total number of valid symbols in the group
        ' Just count valid rank symbols
        Dim totalTradeable As Integer = 0
        Dim idx As Integer = 0
        For idx = 0 To rvx.Length - 1
            sortedRank.Add(rvx(idx))
            If rvx(idx).ValidRank Then
                totalTradeable += 1
            End If
        Next

        ' now sort it by rank value
        sortedRank.Sort(New pcRanking.RankComparer)
        ' sRankedSymbols and rRankBlockedInstIDS are cleared and refilled in place, so a caller
        ' holding those lists sees them change. The other outputs are replaced with new objects.
        sRankedSymbols.Clear()

        'rank it according to sorted order, assign relative rank positions and percentile to cross-sectional symbols
        Dim currentSymbolIDX As Integer = 0
        Dim currentRank As Integer = 0
        Dim iRankList As New List(Of Integer)
        Dim iBlockedRankList As New List(Of Integer)
        Dim iRankedInstrumentList1 As New List(Of UInteger)
        Dim iRankOrderedInstruments1 As New List(Of Integer)

        'rank blocked existing trades get a null rank and do NOT stay on favored lists
        'set bApplyLimits to true only when stratgroup is about to plan trades
        'so block list and the rank list only get incremented when applying rules
        rRankBlockedInstIDS.Clear()


        Dim startIdx As Integer = 0
        Dim rankIncr As Integer = 0
        Dim startRankIdx As Integer = 0
        Dim rvxElement As Object
        Dim prRankRecord As PriceRankRecord
        Dim currSID As Integer

        'Ranking has to be done in reverse order (beginning with lowest value) if HighValuesAreBetter = False
        mRankDescending = mRankingCalcObject.HighValuesAreBetter
        If mRankDescending Then
            ' it means the higher values are better (Rank Value) higher Rank positions
            startIdx = rvx.Length - 1
            startRankIdx = 0
            rankIncr = -1
        Else
            ' lower values are better give lower ranks
            startIdx = 0
            startRankIdx = rvx.Length - 1
            rankIncr = 1
        End If
        Dim i As Integer
        ' Walking the ascending sort from the high end when high values are better, or from the
        ' low end otherwise, visits the best symbol first. Records marked by SetSymbolRankInvalid
        ' come last.
        For i = startIdx To startRankIdx Step rankIncr
            rvxElement = sortedRank(i)
            If rvxElement Is Nothing Then
                prRankRecord = New PriceRankRecord
            Else
                prRankRecord = CType(rvxElement, PriceRankRecord)
            End If

            currentSymbolIDX = prRankRecord.ID

            If prRankRecord.ValidRank Then
                If (totalTradeable > 0) Then
                    ' The percentile counts the valid symbols ranked ahead of this one, taken
                    ' before currentRank is incremented. With 4 valid symbols the best gets
                    ' (4-0)/4*100 = 100, then 75, 50 and 25. Invalid records keep position and
                    ' percentile 0 and do not advance the count.
                    rvx(currentSymbolIDX).RankPercentile = (totalTradeable - currentRank) / totalTradeable * 100
                End If

                currentRank += 1
                rvx(currentSymbolIDX).RankPosition = currentRank

                ' if rule[5] is in force here, apply exit test
                'if member of blocked entry rank it then move on ! They were added by Entry rules
                If rvx(currentSymbolIDX).AllowTrading And bApplyLimits Then
                    ' currently rule 5 specifies a reason to prevent a symbol from trading...
                    If mRankingStrategy.FilterMethod = pmData.enumRankFilterMethod.Percentile Then
                        'if rank is below limit pctage then block it
                        If mRankingStrategy.FilterLimit > rvx(currentSymbolIDX).RankPercentile Then
                            ' Only symbols the calculation allowed reach this test, and only when
                            ' bApplyLimits is set, so the filter can block but never re-enable a
                            ' symbol. Percentile method: with limit 50 over 4 valid symbols, only
                            ' the one at 25 is blocked.
                            rvx(currentSymbolIDX).AllowTrading = False
                        End If
                    Else
                        'if rank is below limit pos then block
                        If (mRankingStrategy.FilterLimit < rvx(currentSymbolIDX).RankPosition) Then
                            ' Every FilterMethod other than Percentile, None included, treats
                            ' FilterLimit as the last permitted position. Limit 3 keeps positions
                            ' 1 to 3, and a limit of 0 blocks every valid symbol.
                            rvx(currentSymbolIDX).AllowTrading = False
                        End If
                    End If
                End If

            End If

            'Save allowed tradable, ranking ordered instruments
            currSID = mSG.Prices(mSG.TradingInstruments(currentSymbolIDX)).InstrumentID
            iRankOrderedInstruments1.Add(currSID)

            ' Membership follows AllowTrading alone, not ValidRank. Allowed entries are indices
            ' into TradingInstruments; blocked ones are kept both as index and as InstrumentID.
            If rvx(currentSymbolIDX).AllowTrading Then
                iRankList.Add(currentSymbolIDX)
            Else
                iBlockedRankList.Add(currentSymbolIDX)
                rRankBlockedInstIDS.Add(currSID)
            End If
            Dim currentSymbol As String = mSG.Prices(mSG.TradingInstruments(currentSymbolIDX)).Instrument.Symbol
            Dim groupSymbolID As Integer = mSG.SetSymbolID(mSG.Prices(mSG.TradingInstruments(currentSymbolIDX)).PriceID, 1)
            iRankedInstrumentList1.Add(CType(groupSymbolID, UInteger))

            sRankedSymbols.Add(currentSymbol)
            If bLogEnabled Then
                ' write to log file only if enabled
                ' initialize log for this symbol
                Try
                    ' Exceptions from the ranking log are discarded so logging cannot abort the
                    ' sort.
                    mSG.RankingLog.InitializeSymbol(currentSymbol)
                    mSG.RankingLog.SetRankValueValue("RankValue", rvx(currentSymbolIDX).RankValue.ToString)
                    mSG.RankingLog.SetRankValueValue("RankPosition", rvx(currentSymbolIDX).RankPosition.ToString)
                    mSG.RankingLog.SetRankValueValue("RankPercentile", rvx(currentSymbolIDX).RankPercentile.ToString)
                    mSG.RankingLog.SetRankValueValue("AllowTrading", rvx(currentSymbolIDX).AllowTrading.ToString)
                    mSG.RankingLog.SetRankValueValue("ValidRank", rvx(currentSymbolIDX).ValidRank.ToString)
                    mSG.RankingLog.WriteRankValueLog()
                Catch ex As Exception
                    'eat the exceptions
                End Try
            End If
        Next

        ' return ranked Instruments - only those that are allowed, and in ranked order
        If iRankList Is Nothing Then
            iRankedInstruments = Nothing
        Else
            iRankedInstruments = iRankList.ToArray
        End If

        'return Blocked instruments
        If iBlockedRankList Is Nothing Then
            iRankedBlockedInstruments = Nothing
        Else
            iRankedBlockedInstruments = iBlockedRankList.ToArray
        End If

        If iRankedInstrumentList1 Is Nothing Then
            iRankedInstrumentList = Nothing
        Else
            iRankedInstrumentList = iRankedInstrumentList1
        End If

        If iRankOrderedInstruments1 Is Nothing Then
            iRankOrderedInstruments = Nothing
        Else
            iRankOrderedInstruments = iRankOrderedInstruments1
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Returns when the next ranking is due; a ranking runs once a bar's date reaches it.
    ''' Compressions not listed return currentBarDate itself, so every later call is due.
    ''' </summary>
    Private Function GetRankingTime(ByVal freq As Integer, ByVal interval As Integer, ByVal currentBarDate As Date) As Date
        Dim nexttime As Date = currentBarDate
        Select Case freq
            Case conBarUnit.Minute
                ' Measured from the bar that triggered the ranking, not from the previous due
                ' time.
                nexttime = currentBarDate.AddMinutes(interval)
            Case conBarUnit.Daily
                ' Daily gives the end of the bar's day. If that is not later than the current
                ' mReRankTime, the bar time plus one day is used instead, e.g. a bar at 10:00
                ' gives 10:00 the next day.
                nexttime = New Date(currentBarDate.Year, currentBarDate.Month, currentBarDate.Day, 23, 59, 59)
                If nexttime <= mReRankTime Then
                    nexttime = currentBarDate.AddDays(1)
                End If
            Case conBarUnit.Weekly
                ' DayOfWeek counts Sunday as 0 and Saturday as 6, so diff is 0 to 6. A Wednesday
                ' bar adds 3 days and a Saturday bar keeps its day; the week ends Saturday
                ' 23:59:59.
                Dim diff As Integer = DayOfWeek.Saturday - currentBarDate.DayOfWeek
                nexttime = currentBarDate.AddDays(diff)
                nexttime = New Date(nexttime.Year, nexttime.Month, nexttime.Day, 23, 59, 59)
            Case conBarUnit.MonthEnd
                ' Midnight on the first of the following month minus one second is the last second
                ' of the bar's month, e.g. any bar in a 30-day month gives day 30 at 23:59:59.
                nexttime = currentBarDate.AddMonths(1)
                nexttime = New Date(nexttime.Year, nexttime.Month, 1, 0, 0, 0)
                nexttime = nexttime.AddSeconds(-1)
        End Select
        Return nexttime
    End Function
End Class
