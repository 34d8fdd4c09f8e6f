Imports TSEngineWrapper
Imports pmStruct.pmData
Imports rentevik.pcPositions.Position

Public Class pcPositions
    Dim mItems As List(Of Position)
    Dim HistoricalPosits As pcHistoricalPositions = Nothing
    Private Portfolio As pcPortfolio
    Private Const MAX_BARS_OUT As Integer = 10
    ''' <summary>
    ''' Ten slots, indexes 0 to 9. SpreadNDaysOut hands out this array itself, so writes by a caller
    ''' change it here.
    ''' </summary>
    Private PriceSpreadNDaysOut As Double() = New Double(MAX_BARS_OUT - 1) {}
    Private NumTradesNDaysOut As Integer() = New Integer(MAX_BARS_OUT - 1) {}
    'When generating a report, a bar is processed later than it is on screen.
    'This means that when generating a report the open price for the valuation
    'is going to be different from the close price for the valuation on screen
    'or saved to the database.
    'This switch will set the open price to be used for valuation while generating
    'a report.
    Private mbUseOpenPriceForValuation As Boolean = False
    Dim mNumberOfLongPositions As Integer = 0
    Dim mNumberOfShortPositions As Integer = 0
    'Track # of positions per group
    Dim mGroupNumberOfPositions As Dictionary(Of Integer, Integer)
    'Track # of LongPositions per group
    Dim mGroupNumberOfLongPositions As Dictionary(Of Integer, Integer)
    'Track # of ShortPositions per group
    Dim mGroupNumberOfShortPositions As Dictionary(Of Integer, Integer)


    Private mNextPositionId As Integer = 1

    'Make all the below thread safe (part of the sequential Optimization)
    Public Sub New(ByVal port As pcPortfolio)
        Portfolio = port
        mItems = New List(Of Position)
        InitializeGroupPositionCounts()
    End Sub

    ''' <summary>
    ''' Clears open positions, counters and the cached closed list. The files on disk and
    ''' mNextPositionId are left as they are.
    ''' </summary>
    Public Sub ResetPositions()

        mItems = New List(Of Position)
        HistoricalPosits = Nothing
        mNumberOfLongPositions = 0
        mNumberOfShortPositions = 0
        InitializeGroupPositionCounts()
    End Sub

    ''' <summary>
    ''' One zero counter per group id. A repeated GroupID makes Dictionary.Add throw.
    ''' </summary>
    Private Sub InitializeGroupPositionCounts()

        mGroupNumberOfPositions = New Dictionary(Of Integer, Integer)
        mGroupNumberOfLongPositions = New Dictionary(Of Integer, Integer)
        mGroupNumberOfShortPositions = New Dictionary(Of Integer, Integer)

        Dim GrpID As Integer = 0

        For g As Integer = 0 To Portfolio.StrategyGroups.Count - 1
            GrpID = Portfolio.Group(g).GroupID
            mGroupNumberOfPositions.Add(GrpID, 0)
            mGroupNumberOfLongPositions.Add(GrpID, 0)
            mGroupNumberOfShortPositions.Add(GrpID, 0)
        Next

    End Sub
    Public Function Items(ByVal i As Integer) As Position
        Return CType(mItems.Item(i), Position)
    End Function
    ''' <summary>
    ''' Setting this propagates to the positions open now; positions created afterwards do not take
    ''' it.
    ''' </summary>
    Public Property UseOpenPriceForValuation() As Boolean
        Get
            Return mbUseOpenPriceForValuation
        End Get
        Set(ByVal Value As Boolean)
            mbUseOpenPriceForValuation = Value
            For Each p As Position In mItems
                p.UseOpenPriceForValuation = mbUseOpenPriceForValuation
            Next
        End Set
    End Property
    Public ReadOnly Property SpreadNDaysOut() As Double()
        Get
            Return PriceSpreadNDaysOut
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return mItems.Count
        End Get
    End Property

    Public ReadOnly Property NumberOfLongPositions() As Integer
        Get
            Return mNumberOfLongPositions
        End Get
    End Property

    Public ReadOnly Property NumberOfShortPositions() As Integer
        Get
            Return mNumberOfShortPositions
        End Get
    End Property
    Public Function Item(ByVal index As Integer) As Position

        Return CType(mItems.Item(index), Position)
    End Function

    ''' <summary>
    ''' Throws for group ids that were not known at construction or at the last reset.
    ''' </summary>
    Public Function GroupCount(ByRef grpid As Integer) As Integer

        If Not mGroupNumberOfPositions.ContainsKey(grpid) Then
            Throw New Exception("Invalid Strategy Group accessing Position Count: " & grpid.ToString)
        End If
        Return mGroupNumberOfPositions(grpid)

    End Function

    Public Function GroupNumberOfLongPositions(ByRef grpid As Integer) As Integer

        If Not mGroupNumberOfLongPositions.ContainsKey(grpid) Then
            Throw New Exception("Invalid Strategy Group accessing Long Position Count: " & grpid.ToString)
        End If
        Return mGroupNumberOfLongPositions(grpid)

    End Function
    Public Function GroupNumberOfShortPositions(ByRef grpid As Integer) As Integer

        If Not mGroupNumberOfShortPositions.ContainsKey(grpid) Then
            Throw New Exception("Invalid Strategy Group accessing Short Position Count: " & grpid.ToString)
        End If
        Return mGroupNumberOfShortPositions(grpid)

    End Function
    ''' <summary>
    ''' Called once per new bar. It switches every open position to open-price valuation, then, for
    ''' positions with a price on this bar, counts the bar and charges forex roll. Positions added
    ''' later in the bar start with close valuation, because the constructor leaves the flag False.
    ''' </summary>
    Public Sub InitializePositionsForNewBar()

        mbUseOpenPriceForValuation = True
        For Each p As Position In mItems
            p.UseOpenPriceForValuation = True
            If Not p.PriceObj.IsMissing Then
                p.IncrementBarsInPosition()
                CalculateExchangeRoll(p)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Open positions are filtered by group and instrument only; closed ones are also filtered by
    ''' StrategyID. Returns Nothing when both sets are empty; otherwise the result is sorted by
    ''' PositionID.
    ''' </summary>
    Public Function GetAllPositions(ByVal Group As pcGroup, ByVal StrategyID As Integer, ByVal InstrumentID As Integer, Optional ByVal ExcludeOpenPositions As Boolean = False,
                           Optional ByVal ExcludeClosedPositions As Boolean = False) As pmStruct.pmData.HistoricalPosition()

        Dim PositionList As ArrayList = New ArrayList()
        Dim NewPosition As New pmStruct.pmData.HistoricalPosition()
        Dim GroupID As Integer = Group.GroupID
        If Not ExcludeOpenPositions Then

            For Each p As Position In mItems
                Dim bPositionStatus As Boolean = True

                If p.Group.GroupID = GroupID And bPositionStatus And p.InstrumentId = InstrumentID Then
                    NewPosition.PositionID = p.PositionId
                    NewPosition.PositionType = p.Type
                    NewPosition.Contracts = p.Contracts
                    NewPosition.Price = p.Price
                    NewPosition.Commission = p.Commission
                    NewPosition.StrategyName = p.StrategyName
                    NewPosition.SubStrategy = p.SubStrategy
                    NewPosition.IsOpen = p.IsOpen
                    NewPosition.EntryGrpPriceBar = p.EntryGrpPriceBar
                    NewPosition.EntryDate = p.EntryDate
                    NewPosition.ExitGrpPriceBar = p.ExitGrpPriceBar
                    NewPosition.ExitDate = p.ExitDate
                    NewPosition.Price = p.Price
                    PositionList.Add(NewPosition)

                End If
            Next

        End If
        If Not ExcludeClosedPositions Then
            ' The count call loads or switches the cached closed list that HistoricalPosition
            ' reads.
            For i As Integer = 0 To HistoricalPositionCount(Group, StrategyID, InstrumentID) - 1
                PositionList.Add(HistoricalPosition(i))
            Next
        End If

        If PositionList.Count = 0 Then Return Nothing

        PositionList.Sort(New HistoricalPositionComparer())
        Return DirectCast(PositionList.ToArray(GetType(pmStruct.pmData.HistoricalPosition)),
            pmStruct.pmData.HistoricalPosition())

    End Function

    ''' <summary>
    ''' Reads the cache that HistoricalPositionCount fills, so call that first for the same key.
    ''' With no cache this fails.
    ''' </summary>
    Public Function HistoricalPosition(ByVal index As Integer) As pmStruct.pmData.HistoricalPosition

        Return HistoricalPosits.Position(index)

    End Function

    ''' <summary>
    ''' The file is read once per group, strategy and instrument key. A call with the same key
    ''' reuses the cache, which addHistoricalPosition refreshes after each write.
    ''' </summary>
    Public Function HistoricalPositionCount(ByVal Group As pcGroup, ByVal StrategyID As Integer, ByVal InstrumentID As Integer) As Integer

        If HistoricalPosits Is Nothing Then
            HistoricalPosits = New pcHistoricalPositions(Group.GroupID, StrategyID, InstrumentID, Portfolio)
            HistoricalPosits.Reload()
        ElseIf HistoricalPosits.GroupID <> Group.GroupID OrElse HistoricalPosits.StrategyID <> StrategyID OrElse HistoricalPosits.InstrumentID <> InstrumentID Then
            HistoricalPosits.Reload(Group.GroupID, StrategyID, InstrumentID)
        End If

        Return HistoricalPosits.PositionsCount

    End Function

    Public Function PositionById(id As Integer) As Position
        Return mItems.Find(Function(p) p.PositionId = id)
    End Function
    Public Function FindPositionsForInstrument(theInstrumentID As Integer) As IEnumerable(Of Position)

        Return mItems.FindAll(Function(p) p.InstrumentId = theInstrumentID)

    End Function

    Public Function CurrentPositions(ByVal theGroupID As Integer, ByVal theInstrumentID As Integer) As Position()

        Dim PositionList As New ArrayList()


        For Each p As Position In mItems

            If p.InstrumentId = theInstrumentID AndAlso p.Group.GroupID = theGroupID Then
                PositionList.Add(p)
            End If
        Next

        If PositionList.Count = 0 Then Return Nothing

        Return DirectCast(PositionList.ToArray(GetType(Position)),
            Position())

    End Function

    ''' <summary>
    ''' Net contracts per upper-cased symbol across all groups, with shorts negative. Example: long
    ''' 5 and short 3 of the same symbol give 2. CInt rounds fractional contracts.
    ''' </summary>
    Public Function PositionTradeList() As Dictionary(Of String, Integer)


        Dim PositionTrades As New Dictionary(Of String, Integer)
        Dim iContractAmt As Integer = 0
        Dim strKey As String
        For Each p As Position In mItems

            strKey = p.Symbol.ToUpper()

            If p.IsShortPosition Then
                iContractAmt = CInt(p.Contracts * -1)
            Else
                iContractAmt = CInt(p.Contracts)
            End If
            If PositionTrades.ContainsKey(strKey) Then
                PositionTrades(strKey) += iContractAmt
            Else
                PositionTrades.Add(strKey, iContractAmt)
            End If
        Next

        Return PositionTrades

    End Function

    ''' <summary>
    ''' Appends one record for this exit to the file for its own key. The cached list is refreshed
    ''' only when it holds that same key.
    ''' </summary>
    Private Sub addHistoricalPosition(ByVal p As Position, ByVal exitContracts As Double, ByVal exitPrice As Double, ByVal profit As Double,
                                      ByVal commissionOut As Double, ByVal ExitPriceBar As Integer)

        Dim HistoricalPos As New pcHistoricalPositions(p.Group.GroupID, p.StrategyID, p.InstrumentId, Portfolio)

        HistoricalPos.addHistoricalPosition(p, exitContracts, exitPrice, ExitPriceBar, profit, commissionOut)


        'If there's a list of historical positions in memory for this group/strategy/instrument combination, reload it
        If Not HistoricalPosits Is Nothing Then
            If HistoricalPosits.GroupID = HistoricalPos.GroupID AndAlso
              HistoricalPosits.StrategyID = HistoricalPos.StrategyID AndAlso
              HistoricalPosits.InstrumentID = HistoricalPos.InstrumentID Then
                HistoricalPosits.Reload()
            End If
        End If

    End Sub
    ''' <summary>
    ''' The group must have existed when the counters were last built; any other id throws
    ''' KeyNotFoundException here.
    ''' </summary>
    Private Sub AddPosition(ByVal p As Position)

        mItems.Add(p)

        'Add to number of positions per group
        mGroupNumberOfPositions(p.Group.GroupID) += 1

        If p.IsShortPosition Then
            mNumberOfShortPositions += 1
            'Add to number of group short positions
            mGroupNumberOfShortPositions(p.Group.GroupID) += 1
        Else
            mNumberOfLongPositions += 1
            'Add to number of group long positions
            mGroupNumberOfLongPositions(p.Group.GroupID) += 1
        End If

    End Sub

    Public Function AddPosition(ByRef grp As pcGroup, ByRef prc As pcPrice, ByRef ord As CTradeOrderEvent, Optional bCalcAmountOnly As Boolean = False) As Double

        'NOTE: This function only handles entries.  So if this
        'order is not an entry, just return
        If Not ord.IsEntryOrder() Then Return 0

        'Add the position to List of open positions or return amount if just calculating amount
        'based on number of contracts or amount to invest
        '
        Dim inst As pcInstrument = prc.Instrument
        Dim ptype As PositionType = PositionType.ShortPosition
        Dim trdType As TradeType = TradeType.SellToOpen
        Dim pointsSign As Double = -1.0
        ' This ends up True for short orders and False for long ones (see 324). It is passed where
        ' other ExchangeRate calls pass IsShortPosition.
        Dim [long] As Boolean = True
        Dim instID As Integer = inst.InstrumentID
        Dim contracts As Double = ord.Quantity
        ' Positions take the first strategy of the group.
        Dim stratID As Integer = grp.Strategy(0).StrategyId
        Dim sEntrysignalName As String = CStr(ord.SignalName)
        Dim dFillType As Integer = CInt(ord.OrderFillType)

        If ord.IsLongOrder() Then
            ptype = PositionType.LongPosition
            trdType = TradeType.BuyToOpen
            [long] = False
            pointsSign = 1.0
        End If

        Dim subStrategy As String = String.Empty
        Dim cSignalType As String = String.Empty
        Dim commOneSide As Double = 0.0
        Dim dSlippageOnePosition As Double = 0.0
        Dim portbar As Integer = Portfolio.CurrentBar()
        Dim dTradeDate As Date = Portfolio.CurrentBarDate()
        Dim price As Double = ord.AveragePrice
        Dim exchg As Double = 0.0
        Dim dPointValue As Double = 0.0
        Dim dUnitsTraded As Double = 0.0
        Dim dTotalCommission As Double = 0.0
        Dim dCommissionsOnePosition As Double = 0.0
        Dim dPosition As Position = Nothing

        Try

            If bCalcAmountOnly Then
                ' A sizing call with no target price values the order at the bar close.
                If ord.TargetPrice = 0 Then
                    price = prc.Close()

                Else
                    price = ord.TargetPrice
                End If
            End If

            'Round prices to max 6 decimal place to compare prices for accuracy.  Max value is 999,999.999999 so
            'the 6th decimal place value should be enough
            price = Math.Round(price, 6)

            'Get position price bar date (if day bar, could be part of prior weekly/monthly interval during daily analysis)
            If grp.LookInsideBarEnabled And grp.IsDaily Then
                prc.GetLIBTradePriceDate(dTradeDate, price)
            Else
                dTradeDate = AdjustWeeklyMonthlyDate(Portfolio.CurrentBarDate(), prc.BarDate(1), ord.OrderFillType, grp.DataCompression)
            End If

            'Get exchange rate for current bar date
            exchg = Portfolio.ExchangeRates.ExchangeRate(inst.ConversionRateID, grp.IsDaily, 0, [long], dTradeDate)
            dPointValue = inst.PointValue
            ' Notional is signed, negative for shorts. Example: long 10 at 50, rate 1, point value
            ' 100, commission 20 and slippage 5 gives 10 × 50 × 100 + 20 + 5 = 50,025. The same
            ' trade as a short gives -50,000 + 25 = -49,975.
            dUnitsTraded = contracts * price * pointsSign
            dTotalCommission = dUnitsTraded * exchg
            commOneSide = grp.CommissionOneSide(contracts, dUnitsTraded)
            dTotalCommission *= dPointValue
            dCommissionsOnePosition = commOneSide * exchg
            dTotalCommission += dCommissionsOnePosition
            ' Slippage is added unconverted and stored in the position as it is. ClosePosition
            ' converts the stored value with the entry rate.
            dSlippageOnePosition = grp.SlippageAmount(contracts, inst.MinMove)
            dTotalCommission += dSlippageOnePosition
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in AddPosition - calc commission and tradeamt: " & ex.Message)
            Throw
        End Try

        ' Sizing calls return here, before a position id is used or any state changes.
        If bCalcAmountOnly Then
            Return dTotalCommission
        End If


        Try
            dPosition = New Position(Portfolio, grp, prc, ptype, portbar,
                          dTradeDate, contracts, price, exchg,
                          commOneSide, dSlippageOnePosition, stratID, sEntrysignalName, mNextPositionId, ord.EntrySignalID, inst.InvestmentType, dTotalCommission, dFillType)
            ' The id advances only after the constructor succeeds, so a failed construction does
            ' not use up an id. ResetPositions does not rewind it, so ids stay unique for this
            ' instance.
            Threading.Interlocked.Increment(mNextPositionId)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in AddPosition - create new position: " & ex.Message)
            Throw
        End Try

        Try
            AddPosition(dPosition)

        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in AddPosition - add the position (" & mNextPositionId.ToString() & ": " & ex.Message)
            Throw
        End Try

        Try
            Portfolio.Trades.AddTrade(dPosition.PositionId, dPosition.InstrumentId, inst.Symbol, inst.CurrencyCode, inst.CategoryId,
                                      inst.AssetClass, inst.DisplayType, dPointValue, dPosition.EntryDate, portbar, ord.BarStartTime,
                                      trdType, dPosition.Contracts, dPosition.Price, dCommissionsOnePosition, dPosition.Group.GroupID,
                                      dPosition.StrategyID, dPosition.Group.Name, dPosition.SubStrategy, subStrategy, cSignalType)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in AddPosition - add trade: " & ex.Message)
            Throw
        End Try

        Try
            ' Currency positions pay only the one-side commission from cash. Other instruments pay
            ' the full signed amount, so a short adds its proceeds less costs. Example: the short
            ' of 10 at 50 above adds 49,975.
            If inst.AssetClass = InstrumentType.Currency Then
                Portfolio.Equity.AdjustCashOnHand(portbar, commOneSide * -1)
            Else
                Portfolio.Equity.AdjustCashOnHand(portbar, dTotalCommission * -1)
            End If
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in AddPosition - adjust case on hand: " & ex.Message)
            Throw
        End Try

        Return dTotalCommission


    End Function

    Public Sub ClosePosition(ByRef grp As pcGroup, ByRef prc As pcPrice, ByRef ord As CTradeOrderEvent)

        'NOTE: This function only handles exits.
        'So if the order is not an exit, just return
        If ord.IsEntryOrder() Then Return

        Dim outstandingContracts As Integer = ord.Quantity
        Dim closeContracts As Integer = 0
        Dim grpId As Integer = grp.GroupID
        Dim pos As Position
        Dim instID As Integer = prc.InstrumentID
        Dim stratID As Integer = grp.Strategy(0).StrategyId

        Dim matchingPositions As ArrayList = New ArrayList()
        Dim pricesProcessed As List(Of Double) = New List(Of Double)

        Dim portbar As Integer = Portfolio.CurrentBar()
        Dim currDate As Date = Portfolio.CurrentBarDate()

        Dim MoneyMgmtInfo As String = ""
        Dim ActualCommissions As Double = -1
        Dim signal As String = CStr(ord.SignalName)
        Dim exitPriceDate As Date

        Dim exitSignalType As Integer = CInt(ord.OrderFillType)
        Dim exitLong As Boolean = ord.IsLongOrder()

        ' For a reversal the side comes from the order direction: a sell sets exitLong True,
        ' anything else sets it False.
        If ord.OrderFillType = OrderFillTypeEnum.ofReversal Then
            signal = "Reversal"
            If ord.OrderDirection = OrderDirectionEnum.odSell Then
                exitLong = True
            Else
                exitLong = False
            End If
        End If

        'Flip portfolio stop signals for use in close position processing
        If Portfolio.IsPortStopsEnabled Then

            If (signal = "GLOBAL_BUY") Then signal = "Portfolio Stop Short"
            If (signal = "GLOBAL_SELL") Then signal = "Portfolio Stop Long"

        End If

        For i As Integer = 0 To Me.Count - 1

            pos = Me.Items(i)

            ' A position matches when instrument, group and entry signal id agree and its side
            ' fits exitLong. True keeps only long positions, False only short ones.
            If pos.InstrumentId = instID AndAlso pos.Group.GroupID = grp.GroupID Then

                'Get trade direction of each position, and consider reversals, which are both a buy and sell order with the same name,
                Dim posMatchOK As Object = True

                If ord.EntrySignalID <> pos.EntrySignalId Then
                    posMatchOK = False
                End If

                'Dont match if trade direction is different
                If exitLong Then
                    If pos.Type = PositionType.ShortPosition Then posMatchOK = False
                ElseIf pos.Type = PositionType.LongPosition Then
                    posMatchOK = False
                End If

                If posMatchOK = True Then
                    matchingPositions.Add(pos)
                End If

            End If

        Next

        ' Rounded to 6 places to match the rounding applied to entry prices.
        Dim exitPrice As Double = Math.Round(ord.AveragePrice, 6)

        ' Matches are closed in the order they sit in mItems, which is the order they were opened,
        ' so the oldest goes first. Example: an order for 15 against positions of 10 and 8 closes
        ' the 10 fully and 5 of the 8. Looping over this separate list keeps removals from mItems
        ' from disturbing the loop.
        For p As Integer = 0 To matchingPositions.Count - 1

            If outstandingContracts > matchingPositions.Item(p).Contracts Then

                closeContracts = CInt(matchingPositions.Item(p).Contracts)
                outstandingContracts = CInt(outstandingContracts - matchingPositions.Item(p).contracts)

            Else
                closeContracts = outstandingContracts
                outstandingContracts = 0

            End If

            ' Stops once nothing is left to close, including when the order quantity is 0.
            If (closeContracts = 0) Then Exit For

            exitPriceDate = Portfolio.CurrentBarDate()
            If grp.LookInsideBarEnabled And grp.IsDaily Then
                ' On the entry bar the entry price, rounded to 6 places like the exit price, is
                ' passed as well.
                If portbar = matchingPositions.Item(p).EntryGrpPriceBar Then
                    prc.GetLIBTradePriceDate(exitPriceDate, exitPrice, Math.Round(matchingPositions.Item(p).Price, 6), True)
                Else
                    prc.GetLIBTradePriceDate(exitPriceDate, exitPrice)
                End If
            Else
                'Get bar date for trades (for weekly and monthly bars )
                exitPriceDate = AdjustWeeklyMonthlyDate(Portfolio.CurrentBarDate(), prc.BarDate(1), ord.OrderFillType, grp.DataCompression)
            End If

            ClosePosition(matchingPositions.Item(p).PositionId, closeContracts, exitPrice, pricesProcessed,
                          exitPrice, stratID, signal, currDate, exitPriceDate,
                          portbar, exitSignalType, MoneyMgmtInfo, ActualCommissions)

            If outstandingContracts = 0 Then Exit For

        Next p

    End Sub

    Public Sub ClosePosition(ByVal positionId As Integer, ByVal contracts As Double, ByRef exitPrice As Double, ByVal pricesProcessed As List(Of Double),
                             ByVal segmentStartprice As Double, ByVal strategyIndex As Integer, ByVal subStrategy As String, ByVal signaldt As Date, ByVal exitdate As Date,
                             ByVal exitPriceBar As Integer, ByVal exitSignalType As Integer, Optional ByVal MoneyMgmtInfo As String = Nothing, Optional ByVal ActualCommissions As Double = -1)

        Dim fullExit As Boolean = False

        ' positionId must belong to an open position. PositionById returns Nothing otherwise, and
        ' the next line fails.
        Dim pos As Position = PositionById(positionId)
        Dim inst As pcInstrument = pos.PriceObj.Instrument
        Dim grpId As Integer = pos.Group.GroupID
        Dim ptype As TradeType
        Dim pointsSign As Double = 1.0
        Dim exitContracts As Double = 0.0
        Dim exitLong As Boolean = False

        Try
            If pos.Type = PositionType.ShortPosition Then
                exitLong = True
                ptype = TradeType.BuyToClose
                pointsSign = -1.0
            ElseIf pos.Type = PositionType.LongPosition Then
                ptype = TradeType.SellToClose
            End If

            exitContracts = contracts
            ' A request of -1, or of at least the held quantity, is a full exit and is clamped to
            ' the held quantity. Example: holding 8 and asking for 10 closes 8.
            If exitContracts >= pos.Contracts Or exitContracts = -1.0 Then
                exitContracts = pos.Contracts
                fullExit = True
            End If

        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in ClosePosition - Contracts=" & pos.Contracts.ToString & ", exitPrice=" & exitPrice.ToString & ": " & ex.Message)
            Throw New Exception(("Error in ClosePosition - Contracts=" & pos.Contracts.ToString & ", exitPrice=" & exitPrice.ToString & ": " & ex.Message))
        End Try
        pos.ExitSignaltype = exitSignalType

        ' This must run before the profit, CalcRunupDrawdown and PartialExit. That way the
        ' exit-bar prices are valued with the full contract count, and the extremes include this
        ' bar when they are scaled.
        UpdateRunupDrawdownOnClosingBar(pos, exitPrice, exitPriceBar, exitContracts)

        Dim entryPrice As Double = pos.Price
        Dim pointValue As Double = 0.0
        Dim dOneSideCommissions As Double = 0.0
        Dim unitsTraded As Double = 0.0
        Dim invest As Double = 0.0
        Dim incomeFromSale As Double = 0.0
        Dim dSlippageOnePosition As Double = 0.0

        'Exit commissions and price slippage are calculated using the grp.CommissionOneSide and
        'grp.Slippage.  In the future these amounts could be based directly on some other value
        Try
            pointValue = inst.PointValue
            pos.ExitExchangeRate = Portfolio.ExchangeRates.ExchangeRate(inst.ConversionRateID, pos.Group.IsDaily, pos.CurrentProfit, pos.IsShortPosition, signaldt)
            ' The signed entry amount stored at open, negative for shorts.
            invest = pos.InitialInvestmentBaseCur
            unitsTraded = exitContracts * exitPrice * pointsSign
            incomeFromSale = unitsTraded * pos.ExitExchangeRate
            ' A non-negative ActualCommissions replaces the group's schedule. It is multiplied by
            ' the exit rate below just like the computed value, so it must be given in instrument
            ' currency.
            If ActualCommissions < 0.0 Then
                dOneSideCommissions = pos.Group.CommissionOneSide(exitContracts, unitsTraded)
            Else
                dOneSideCommissions = ActualCommissions
            End If

            incomeFromSale *= pointValue
            dSlippageOnePosition = pos.Group.SlippageAmount(exitContracts, inst.MinMove)

        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in ClosePosition - Calc commission=" & dOneSideCommissions.ToString & ", incomefromsale=" & incomeFromSale.ToString & ": " & ex.Message)
            Throw
        End Try

        'Convert commission to basecurrency
        dOneSideCommissions *= pos.ExitExchangeRate
        dSlippageOnePosition *= pos.ExitExchangeRate

        Dim TradeProfit As Double
        Try

            If pos.Contracts = 0 Then
                TradeProfit = 0.0
            Else
                TradeProfit = pos.ProfitAtPrice(signaldt, exitPrice, CInt(exitContracts))
                ' Entry commission and slippage are stored in instrument currency and convert at
                ' the entry rate. The exit costs were converted at the exit rate above. Example:
                ' gross 1,000, entry commission 20 and slippage 5 at rate 1, and exit commission
                ' 20 and slippage 5, give 950.
                TradeProfit = (TradeProfit - (pos.Commission * pos.EntryExchangeRate) - dOneSideCommissions - (pos.Slippage * pos.EntryExchangeRate) - dSlippageOnePosition)

            End If


        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in ClosePosition - TradeProfit=" & TradeProfit.ToString & ": " & ex.Message)
            Throw
        End Try

        ' This is the raw price change per contract, not signed for direction.
        Dim profitPerContract As Double = (exitPrice - pos.Price)
        Dim pointsProfit As Double = 0.0

        If exitPrice <> 0.0 Then
            ' This is a fractional return signed for direction. Example: entry 50 and exit 55 give
            ' 0.10 for a long and -0.10 for a short. A zero exit price gives 0.
            pointsProfit = ((exitPrice / entryPrice) - 1.0) * pointsSign
        Else
            pointsProfit = 0.0
        End If

        pos.CalcRunupDrawdown(CInt(exitContracts), dOneSideCommissions)
        Try

            Portfolio.Trades.AddTradeExit(pos.PositionId, pos.InstrumentId, inst.Symbol, inst.CurrencyCode, inst.CategoryId, inst.AssetClass,
              inst.DisplayType, pointValue, exitdate, exitPriceBar, signaldt, ptype, exitContracts, exitPrice, dOneSideCommissions,
              TradeProfit, pointsProfit, grpId, strategyIndex, pos.Group.Name, subStrategy, pos.Price, pos.HighPrice, pos.LowPrice, pos.Runup, pos.Drawdown,
              profitPerContract, pos.RunupPct, pos.DrawdownPct, pos.RunupDate, pos.RunupPctDate,
              pos.DrawdownDate, pos.DrawdownPctDate, pos.EntryDate, pos.EntryGrpPriceBar, pos.BarsInPosition,
              pos.RollAmt, MoneyMgmtInfo)


            'Add the realized gain to the PositionStatistics
            'Note that this adjustment is for historical purposes only.  It is not used to reflect current
            'cash on hand.
            pos.Group.AddRealizedPerformance(pos.InstrumentId, invest, TradeProfit, CInt(exitContracts))


        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in ClosePosition - AddTradeExit: " & ex.Message)
            Throw
        End Try


        'Update Cash On Hand here
        Try
            ' Currency positions move cash only by profit plus entry commission. Other instruments
            ' receive the signed sale value less the exit commission. Example: closing a short of
            ' 10 at 45 with point value 100 and rate 1 gives -45,000 - 20, so cash falls by
            ' 45,020.
            If inst.AssetClass = InstrumentType.Currency Then
                Portfolio.Equity.AdjustCashOnHand(exitPriceBar, TradeProfit + pos.Commission)
            Else
                Portfolio.Equity.AdjustCashOnHand(exitPriceBar, incomeFromSale - dOneSideCommissions)
            End If
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in ClosePosition - AdjustCashOnHand: " & ex.Message)
            Throw
        End Try


        'Adjust the realized gain in the shared equity object
        Try
            Portfolio.Equity.AdjustRealizedGain(exitPriceBar, TradeProfit, exitLong, grpId)
            'Adjust the realized gain in the instrument equity object
            Portfolio.Equity.AdjustInstrumentRealizedGain(pos, exitPriceBar, TradeProfit, CInt(exitContracts))
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in ClosePosition - Adjust Gain: " & ex.Message)
            Throw
        End Try

        'Add the historical position
        If Portfolio.UsesHistoricalPositions Then
            ' The record is written before the position is deleted or reduced, since it reads the
            ' position's fields.
            addHistoricalPosition(pos, exitContracts, exitPrice, TradeProfit, dOneSideCommissions, exitPriceBar)
        End If

        ' Group and side counters change only on a full exit. A partial exit keeps the position
        ' and its count.
        If fullExit Then
            Try
                DeletePosition(positionId)
                mGroupNumberOfPositions(grpId) -= 1 'One less position for this group
                If pos.Type = PositionType.ShortPosition Then
                    mNumberOfShortPositions -= 1 'One less short position for the portfolio
                    mGroupNumberOfShortPositions(grpId) -= 1 'One less short position for this group

                Else
                    mNumberOfLongPositions -= 1 'One less long position for the portfolio
                    mGroupNumberOfLongPositions(grpId) -= 1 'One less long position for this group

                End If

            Catch ex As Exception
                pmError.PexErrorLog.Write("Error in ClosePosition - DeletePosition: " & ex.Message)
                Throw
            End Try
        Else
            Try
                pos.PartialExit(exitContracts)
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error in ClosePosition - partial exit: " & ex.Message)
                Throw
            End Try
        End If

        Try
            'Update the Equity object to get the realized and unrealized gain calculated
            'Do this after deleting the position to get the Equity right for the next calcs
            Portfolio.Equity.Update(Portfolio.CurrentBar, Portfolio.Positions, False)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error in ClosePosition - Update Equity: " & ex.Message)
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' For weekly or monthly bars the trade date becomes the day after the previous bar's date;
    ''' other compressions keep dte. Example: a previous weekly bar dated Friday gives Saturday.
    ''' </summary>
    Private Function AdjustWeeklyMonthlyDate(ByRef dte As Date, ByRef prevDte As Date, ByRef iSignalType As Integer, ByRef barInterval As Integer) As Date

        Dim res As Date

        res = dte
        Select Case barInterval
            Case DataCompressionTypeEnum.cdDcWeekly, DataCompressionTypeEnum.cdDcMonthly

                'Alternative based in setting entry time on daily bars.
                'Put at beginning of next trading day
                res = prevDte.AddDays(1)
        End Select

        Return res

    End Function
    Private Sub UpdateRunupDrawdownOnClosingBar(ByRef pos As Position, ByRef dExitPrice As Double, ByRef exitPriceBar As Integer, ByRef exitcontracts As Double)

        Dim O, H, L, C As Double

        'Note that the exit price may not be the close for stops or acheivable limit orders
        'So in that case you need to do some extra processing
        'example:  You bought at the close.  The next day the stock opens at 38, rallies to 40 and closes the day at 39.
        'You are using a Stop order to limit your losses to 35 and take profits at 40.
        'On this the stop is hit.  The exit price will be 38, the open price.
        'To calc the high and low profit for this day, you must process the additional prices from the open to the exit
        'price 40 -> 38 then to the close at 39.

        If pos.PriceObj.IsMissing Then Return

        ' Adding 1e-8 before rounding to 6 places pushes a value sitting on a half step, or a hair
        ' below it from floating-point error, upward instead of letting it round to even. Entry
        ' prices are rounded to 6 places as well, so comparisons with pos.Price line up.
        O = Math.Round(pos.PriceObj.Open + 0.00000001, 6)
        H = Math.Round(pos.PriceObj.High + 0.00000001, 6)
        L = Math.Round(pos.PriceObj.Low + 0.00000001, 6)
        C = Math.Round(pos.PriceObj.Close + 0.00000001, 6)
        Dim dt As Date = pos.PriceObj.BarDate

        'If the exit occured at the open of the same bar it was entered, then the only price used is the entry price
        If (exitPriceBar = pos.EntryGrpPriceBar) And (pos.EntrySignalType <> SignalType.ExitOnOpen) Then

            ' This branch handles an exit on the entry bar, unless the entry was ExitOnOpen. Only
            ' the part of the bar after the entry is walked. An Immediate entry adds no prices at
            ' all here, not even the exit.
            If pos.EntrySignalType <> SignalType.Immediate Then

                Dim AdditionalPricesToProcess As New List(Of Double)

                ' The entry price heads the path so the first segment starts from it. The loops
                ' below start at index 1, so it is never re-added. The path depends on
                ' ProcessOHLC. When True, an entry below the open goes entry, low, close;
                ' otherwise it goes entry, high, low, close. When False the same applies with high
                ' and low swapped.
                AdditionalPricesToProcess.Add(pos.Price)

                'Are these larger than the entry bar or just simple entry price bar

                'Get the other prices to process
                If (pos.PriceObj.ProcessOHLC(0, pos.IsShortPosition)) Then
                    'start with low
                    If pos.Price < O Then
                        AdditionalPricesToProcess.Add(L)
                        AdditionalPricesToProcess.Add(C)
                    Else
                        AdditionalPricesToProcess.Add(H)
                        AdditionalPricesToProcess.Add(L)
                        AdditionalPricesToProcess.Add(C)
                    End If
                Else
                    'start with the high
                    If pos.Price > O Then
                        AdditionalPricesToProcess.Add(H)
                        AdditionalPricesToProcess.Add(C)
                    Else
                        AdditionalPricesToProcess.Add(L)
                        AdditionalPricesToProcess.Add(H)
                        AdditionalPricesToProcess.Add(C)
                    End If
                End If

                Dim PricesUsed As New List(Of Double)
                'Based on the list above, the exit price is in the arrray somewhere
                Select Case (pos.ExitSignaltype)
                    Case SignalType.Immediate

                        For i As Integer = 1 To AdditionalPricesToProcess.Count - 1
                            PricesUsed.Add(AdditionalPricesToProcess.Item(i))
                        Next

                    ' Walks the path segment by segment and stops at the first segment that
                    ' contains the exit price. Example: path 38, 40, 35, 39 with exit 36. The
                    ' segment 38 to 40 misses, so 40 is kept. The segment 40 to 35 contains 36, so
                    ' 36 is kept and the walk ends. The prices used are 40 and 36.
                    Case SignalType.MarketOnStop, SignalType.StopOrderPriorCloseLevel

                        For i As Integer = 1 To AdditionalPricesToProcess.Count - 1

                            If AdditionalPricesToProcess.Item(i) < AdditionalPricesToProcess.Item(i - 1) Then
                                'price is decreasing
                                If dExitPrice <= AdditionalPricesToProcess.Item(i - 1) And dExitPrice >= AdditionalPricesToProcess.Item(i) Then
                                    PricesUsed.Add(dExitPrice)
                                    Exit For
                                End If
                            Else
                                'price is increasing
                                If dExitPrice >= AdditionalPricesToProcess.Item(i - 1) And dExitPrice <= AdditionalPricesToProcess.Item(i) Then
                                    PricesUsed.Add(dExitPrice)
                                    Exit For
                                End If
                            End If

                            PricesUsed.Add(AdditionalPricesToProcess.Item(i))

                        Next

                    Case SignalType.NoSignalType
                        'the entry price is the only price used
                        Exit Select
                End Select

                ' The exit price is always recorded last. For NoSignalType, and for any exit type
                ' not listed above, it is the only price.
                If Not PricesUsed.Contains(dExitPrice) Then PricesUsed.Add(dExitPrice)

                'Add Prices used to runup/drawdown tally

                For i As Integer = 0 To PricesUsed.Count - 1
                    pos.AddPriceProcessed(dt, PricesUsed.Item(i))
                Next

            End If

        Else

            'Always add the open price of the exit bar
            pos.AddPriceProcessed(dt, O)

            ' ExitOnOpen, MarketOnClose and NoSignalType exits stop at the open and never record
            ' the exit price.
            Select Case (pos.ExitSignaltype)
                Case SignalType.NoSignalType, SignalType.ExitOnOpen, SignalType.MarketOnClose
                    'Nothing more to process

                Case SignalType.Immediate

                    ' When ProcessOHLC is True the high comes before the low; otherwise the low
                    ' comes first. The close always ends the bar.
                    If pos.PriceObj.ProcessOHLC(0, pos.IsShortPosition) Then
                        'start with low to high
                        pos.AddPriceProcessed(dt, H)
                        pos.AddPriceProcessed(dt, L)

                    Else
                        'Start with high to low
                        pos.AddPriceProcessed(dt, L)
                        pos.AddPriceProcessed(dt, H)

                    End If
                    pos.AddPriceProcessed(dt, C)

                ' If a stop exit fills at the open, the duplicate check in AddPriceProcessed keeps
                ' it from counting twice. When ProcessOHLC is True, an exit below the open is
                ' preceded by the high. When False, an exit above the open is preceded by the low.
                ' Otherwise the exit follows the open directly.
                Case SignalType.MarketOnStop, SignalType.StopOrderPriorCloseLevel, SignalType.Reversal

                    'The exit price can also be the open price in the case of a gap, but we dont want to repeat that.
                    If pos.PriceObj.ProcessOHLC(0, pos.IsShortPosition) Then
                        'assume that we took and early profit at the high and then were stopped out on a decline from the close
                        If dExitPrice < O Then

                            pos.AddPriceProcessed(dt, H)
                            pos.AddPriceProcessed(dt, dExitPrice) 'Stopped out
                        Else
                            'high price in-between open and close..no additional price
                            pos.AddPriceProcessed(dt, dExitPrice) 'Stopped out
                        End If

                    Else
                        If dExitPrice > O Then

                            'assume that we took an early low price before beliving a good trend
                            pos.AddPriceProcessed(dt, L)
                            pos.AddPriceProcessed(dt, dExitPrice) 'or reversal

                        Else
                            'low price in-between open and close..no additional price
                            pos.AddPriceProcessed(dt, dExitPrice) 'Stopped out

                        End If

                    End If

            End Select

        End If

    End Sub
    Private Overloads Sub DeletePosition(ByVal positionId As Integer)

        Dim index As Integer
        index = mItems.FindIndex(Function(p) p.PositionId = positionId)


        If index <> -1 Then mItems.RemoveAt(index)

    End Sub

    Public Sub UpdateHighLoDaysOut(ByVal portbar As Integer)

        'Updates High Low Prices of existing positions

        Dim O, H, L, C As Double

        'Note that the exit price may not be the close for stops or acheivable limit orders
        'So in that case you need to do some extra processing
        'example:  You bought at the close.  The next day the stock opens at 38, rallies to 40 and closes the day at 39.
        'You are using a Stop order to limit your losses to 35 and take profits at 40.
        'On this the stop is hit.  The exit price will be 38, the open price.
        'To calc the high and low profit for this day, you must process the additional prices from the open to the exit
        'price 40 -> 38 then to the close at 39.

        For Each pos As Position In mItems

            If pos.PriceObj.IsMissing Then Continue For

            O = Math.Round(pos.PriceObj.Open + 0.00000001, 6)
            H = Math.Round(pos.PriceObj.High + 0.00000001, 6)
            L = Math.Round(pos.PriceObj.Low + 0.00000001, 6)
            C = Math.Round(pos.PriceObj.Close + 0.00000001, 6)
            Dim dt As Date = pos.PriceObj.BarDate

            If pos.PriceObj.ProcessOHLC(0, pos.IsShortPosition) Then
            End If


            ' After the entry bar the whole bar is walked, with high and low ordered by
            ' ProcessOHLC and the close last. The open is not added here.
            If (portbar > pos.EntryGrpPriceBar) Then  'Exit bar after the entry bar

                If (pos.PriceObj.ProcessOHLC(0, pos.IsShortPosition)) Then
                    'assume that we took and early profit at the high and then were stopped out on a decline from the close
                    pos.AddPriceProcessed(dt, H)
                    pos.AddPriceProcessed(dt, L)
                Else
                    'assume that we took an early low price before beliving a good trend
                    pos.AddPriceProcessed(dt, L)
                    pos.AddPriceProcessed(dt, H)
                End If

                pos.AddPriceProcessed(dt, C)

            Else

                ' On the entry bar only ExitOnOpen and stop entries add prices. Immediate,
                ' NoSignalType and all other types add nothing.
                Select Case (pos.EntrySignalType)
                    Case SignalType.NoSignalType
                        Continue For

                    Case SignalType.Immediate
                        ' For these, the entry bar has already been processed because this is the first bar to be processed
                        Continue For

                    Case SignalType.ExitOnOpen
                        If pos.PriceObj.ProcessOHLC(0, pos.IsShortPosition) Then
                            pos.AddPriceProcessed(dt, H)
                            pos.AddPriceProcessed(dt, L)
                        Else
                            pos.AddPriceProcessed(dt, L)
                            pos.AddPriceProcessed(dt, H)
                        End If
                        pos.AddPriceProcessed(dt, C)

                    Case SignalType.MarketOnStop, SignalType.StopOrderPriorCloseLevel
                        'The exit price can also be the open price in the case of a gap, but we dont want to repeat that.
                        If pos.PriceObj.ProcessOHLC(0, pos.IsShortPosition) Then
                            ' Same path rule as the closing bar: which of high and low comes first
                            ' depends on ProcessOHLC and on the entry price against the open.
                            If pos.Price < O Then
                                pos.AddPriceProcessed(dt, L)
                                pos.AddPriceProcessed(dt, C)
                            Else
                                pos.AddPriceProcessed(dt, H)
                                pos.AddPriceProcessed(dt, L)
                                pos.AddPriceProcessed(dt, C)
                            End If

                        Else
                            If pos.Price > O Then
                                pos.AddPriceProcessed(dt, H)
                                pos.AddPriceProcessed(dt, C)
                            Else
                                pos.AddPriceProcessed(dt, L)
                                pos.AddPriceProcessed(dt, H)
                                pos.AddPriceProcessed(dt, C)
                            End If

                        End If

                    Case Else
                        Continue For

                End Select

            End If

        Next

    End Sub

    Private Sub CalculateExchangeRoll(ByRef pos As Position)

        Dim prc As pcPrice = pos.PriceObj
        Dim instID As Integer = prc.Instrument.InstrumentID


        'Only use the exchange roll during the day bars 
        If prc.Instrument.CategoryId = CategoryType.Forex _
           And prc.Instrument.PriceSourceId = 1 _
           AndAlso prc.BarIDX > 1 Then


            'Get the list of sessions as a collection of tuples..don't sort it here..assume it's correctly ordered.
            'tuple
            'item1 = id
            'item2 = time
            'item3 = openclose flag..true of open
            Dim currBarDate As Date = prc.BarDate
            ' The outer condition requires BarIDX above 1 so that a previous bar date exists.
            Dim prevBarDate As Date = prc.BarDate(1)
            ' A new session has begun when the previous bar is at or before its day's session end
            ' and the current bar is after it. When no session matches, GetSessionEndDate returns
            ' Date.MinValue and no roll is charged.
            Dim prevSessionEndDate As Date = GetSessionEndDate(prc.Sessions, prevBarDate)

            'Is the previous bar the last bar of a trading session?
            If (prevBarDate <= prevSessionEndDate And currBarDate > prevSessionEndDate) Then
                'This means we have a new session..so calculate the roll amount for it and give to the trade

                'Extract the date component from the dates
                Dim prevBarDateI As Integer = CInt(prevBarDate.Date.ToOADate)
                ' ToOADate of a date with no time part is a whole number, so CInt gives the exact
                ' day serial.
                Dim currBarDateI As Integer = CInt(currBarDate.Date.ToOADate)

                'Adjust down 1 day if the current and prev dates are not consecutive dates which happens when 
                'current day is a Sat, Sun or Monday..eg:
                '
                'prev Session End Date		Curr Date		Trading days between 
                'Friday							Sunday							 0
                '													Monday							 0
                '													Tuesday							 1
                '
                'prev Session End Date		Curr Date		Trading days between 
                'Thursday                    Friday                           1
                '                                       Sunday                           0
                '                                       Monday                           0
                '                                       Tuesday                          1

                If currBarDateI > prevBarDateI Then
                    ' After this step the loop covers the previous bar's day up to the day before
                    ' the current bar. Example: a previous bar on Tuesday and a current bar on
                    ' Thursday charge Tuesday and Wednesday. Bars on the same day charge that day
                    ' once.
                    currBarDateI -= 1
                End If

                'To calc the rollover we want to prorate for each day (Wednesday, Thursday, Friday (,Sunday, Monday)(, Wednesday, Thursday, Friday))
                'As noted above ,we might need to add 2 extra days for weekends.  If the next session is on Monday then
                'dont consider the weekend.  However if its on Tuesday then we multiply the rate for Wed, Thur, Fri, Sun, Mon
                'If the weekends end up being calc'd twice it doesnt matter since its 0 either way
                '
                'Easier to do this in 1 to 3 calls to the pcPosition object.  This is an infrequent calculation
                For i As Integer = prevBarDateI To currBarDateI
                    Dim dt As Date = prevBarDate.Date.AddDays(i - prevBarDateI)
                    ' The rate is looked up per day and per side.
                    Dim dRollrate As Double = Portfolio.RollRates.RollRate(instID, pos.IsShortPosition, dt)
                    pos.CalculateRoll(dt, dRollrate)
                Next

            End If

        End If

    End Sub

    Public Function CalcRollRate(ByVal crID As Integer, ByVal bIsShort As Boolean, ByVal prevDate As Date, ByVal currDate As Date) As Double

        Dim res As Double = 0
        Dim prevBarDateI As Integer = CInt(prevDate.Date.ToOADate)
        ' Sums one rate per day from prevDate up to the day before currDate. Example: Monday to
        ' Thursday adds Monday, Tuesday and Wednesday. Equal dates add nothing.
        Dim currBarDateI As Integer = CInt(currDate.Date.ToOADate - 1)
        For dtI As Integer = prevBarDateI To currBarDateI
            res += Portfolio.RollRates.RollRate(crID, bIsShort, prevDate.Date.AddDays(dtI - prevBarDateI))
        Next

        Return res

    End Function
    Private Function GetSessionEndDate(ByRef lSessions As List(Of Tuple(Of Integer, Integer, Boolean)), ByRef bDate As Date) As Date

        Dim d As Date = Date.MinValue
        Dim DayOfWeek As Integer
        Dim i As Integer
        Dim j As Integer

        If lSessions IsNot Nothing Then
            DayOfWeek = CInt(bDate.DayOfWeek)
            For Each sess As Tuple(Of Integer, Integer, Boolean) In lSessions

                ' Item2 packs weekday and time as day × 10000 + HHMM, with the weekday numbered as
                ' in DayOfWeek (Sunday = 0). The first session on that weekday whose Item3 is True
                ' supplies the time.
                If DayOfWeek = SessionDay(sess.Item2) And sess.Item3 Then
                    j = SessionTime(sess.Item2)
                    i = CInt(Int(j / 100))
                    ' Example: Item2 = 51730 is weekday 5 at 1730, so i = 17 and the minutes are
                    ' 30, giving 17:30 on bDate. An hour above 23 or minutes above 59 make the
                    ' Date constructor throw.
                    Return New Date(bDate.Year, bDate.Month, bDate.Day, i, j - i * 100, 0)
                End If

            Next

        End If
        Return d
    End Function

    Private Function SessionDay(ByVal iSess As Integer) As Integer
        ' The integer part of iSess / 10000, e.g. 51730 gives 5.
        Return CInt(Int(iSess / 10000))
    End Function

    Private Function SessionTime(ByVal iSess As Integer) As Integer
        ' The remainder once the weekday is removed, e.g. 51730 gives 1730.
        Return CInt(iSess - (Int(iSess / 10000) * 10000))
    End Function

    Public Sub UpdateCurrentPerformance()

        'Update the instrument and group statistics with the current open  positions

        mItems.ForEach(Sub(pos As Position)
                           ' Positions with no price on this bar are left out of the statistics.
                           If Not pos.PriceObj.IsMissing Then
                               pos.Group.AddUnrealizedPerformance(pos.InstrumentId, pos.InitialInvestmentBaseCur, pos.CurrentProfit(), CInt(pos.Contracts))
                           End If
                       End Sub)


    End Sub

    Public Sub UpdateGroupInstrumentDrawdowns(dCurrentDate As Date)

        'Update the drawdown for each group/instrument pair based on the net unrealized drawdown for an instrument
        'if you are using a combined equity account

        For Each pos As Position In mItems
            ' Date.MinValue includes every position; otherwise only positions entered strictly
            ' before the date count. Positions with no price on this bar are skipped.
            If dCurrentDate = DateTime.MinValue Or pos.EntryDate < dCurrentDate Then
                If Not pos.PriceObj.IsMissing Then
                    Dim instid As Integer = pos.InstrumentId
                    Dim currDrawdown As Double = pos.CurrentDrawdown
                    Portfolio.Equity.UpdateGroupInstrumentUnrealizedEquity(pos.Group.GroupID, instid, currDrawdown)
                End If
            End If
        Next

    End Sub
    'Return the current number of contracts for a symbol and group.  This is only used in adv entry trade signals,
    'and mostly related to adjust profit and loss FPs.  Always running for a strategy (not really
    'a group) and could be virtual or real trades.  So just go ahead and add in the real positions to 
    'the virtual trades.
    Public Function CurrentContracts(ByVal instrumentId As Integer, ByVal Group As pcGroup, Optional ByVal strategyId As Integer = -1) As Double

        ' Contracts are summed regardless of side. A strategyId below 0 includes every strategy.
        Dim res As Double = 0.0
        Dim bStrat As Boolean = (strategyId >= 0)

        For Each pos As Position In mItems
            If pos.InstrumentId = instrumentId And pos.Group.GroupID = Group.GroupID Then
                If bStrat Then
                    If pos.StrategyID = strategyId Then
                        res += pos.Contracts
                    End If
                Else
                    res += pos.Contracts
                End If

            End If
        Next

        Return res

    End Function
    ''' <summary>
    ''' One open position: entry data, costs, accumulated roll, and the path of prices that feeds
    ''' runup and drawdown.
    ''' </summary>
    Public Class Position
        Dim mPortfolio As pcPortfolio
        Dim mGroup As pcGroup
        Dim mPrc As pcPrice
        Dim mPositionID As Integer
        Dim mEntrySignalID As Integer
        Dim mSecurityID As UInteger
        Dim mType As PositionType
        Dim mContracts As Double
        Dim mPrice As Double
        Dim mCommission As Double
        Dim mSlippage As Double
        Dim mStrategyID As Integer
        Dim mStrategyName As String
        Dim mSubStrategy As String
        Dim mPriceIdx As Integer 'This is the index into the pcPrice array to get the indicators for this position
        Dim mIsOpen As Boolean = True
        Dim mRoll As Double = 0.0
        Dim mRollAmt As Double = 0.0
        Dim mEntrySignalType As Integer = pmStruct.pmData.SignalType.NoSignalType
        Dim mExitSignalType As Integer = pmStruct.pmData.SignalType.NoSignalType
        Dim mEnteredOnClose As Boolean = False

        'Entry--------------------------------------------------------
        Dim mEntryGrpPriceBar As Integer
        Dim mEntryDate As Date
        Dim mEntryExchangeRate As Double


        'Exit----------------------------------------------------------------------------
        Dim mExitGrpPriceBar As Integer
        Dim mExitDate As Date
        Dim mExitExchangeRate As Double

        'Runup/Drawdown-----------------------------------------------------------------------------------
        Dim mCurrentProfit As Double = 0.0      'Runup is the max positive current profit
        Dim mHighProfit As Double = 0.0
        Dim mHighContracts As Integer = 0       'Contracts held when max runup was recorded
        Dim mLowProfit As Double = 0.0 'Worst drawdown
        Dim mLowContracts As Integer = 0        'Contracts held when max drawdown was recorded
        Dim mHighPrice As Double
        Dim mHighPriceDate As Date
        Dim mLowPrice As Double
        Dim mLowPriceDate As Date
        Dim mRunup As Double
        Dim mRunupPct As Double
        Dim mRunupDate As Date 'Date that runup is achieved..the high if long, low if short.
        Dim mDrawdown As Double
        Dim mDrawdownPct As Double
        Dim mDrawdownDate As Date 'Dtae that max drawdown is achieved
        Dim mInitialInvestmentBaseCur As Double
        Dim bUseOpenPriceForValuation As Boolean = False
        Dim mPricesProcessed As List(Of DatePrice) = Nothing
        Dim mLastPriceBarProcessed As Integer = -1 'Bar of last price processed.  If you try to send a date < that, it's thrown out.
        Dim mLastPriceDateProcessed As Date = Date.MaxValue 'This is to prevent duplicate DatePrice entries if u call this for a prior price and reset the bar var.
        Dim mLastPriceProcessed As Double = 0.0
        Dim mInvestmentType As pmStruct.pmData.ConversionTypeCode = ConversionTypeCode.Units

        'Variables for intrabar equity calculation
        Dim mIntraBarEquity As Double
        Dim mIntraBarHigh As Double  'Used for movement track
        Dim mIntraBarLow As Double   'Used for movement track
        Dim mIntraBarStartEquity As Double   'Used for movement track
        Dim mLastRollDateProcessed As Date = Date.MinValue
        Dim mLastProfitAmt As Double = 0.0 'used if and whens 0's showing up as prices for backtest

        Public Sub New(ByRef port As pcPortfolio,
                       ByRef grp As pcGroup,
                       ByRef prc As pcPrice,
                       ByRef typ As PositionType,
                       ByRef priceBarIdx As Integer,
                       ByRef entryPriceDate As Date,
                       ByRef cntrcts As Double,
                       ByRef price As Double,
                       ByRef exchangeRate As Double,
                       ByRef dCommission As Double,
                       ByRef dSlippage As Double,
                       ByRef stratID As Integer,
                       ByRef subStrat As String,
                       ByRef positionId As Integer,
                       ByRef entrysignalId As Integer,
                       ByRef investmentType As pmStruct.pmData.ConversionTypeCode,
                       ByRef initInvestment As Double,
                       ByRef iEntrySignalType As Integer)

            mPortfolio = port
            mGroup = grp
            mPrc = prc

            mSecurityID = CType(grp.SetSymbolID(prc.PriceID, 1), UInteger)
            mPositionID = positionId
            mEntrySignalID = entrysignalId
            mType = typ
            mEntryGrpPriceBar = priceBarIdx
            mEntryExchangeRate = exchangeRate
            mEntryDate = entryPriceDate
            mContracts = cntrcts
            mPrice = price
            mCommission = dCommission
            mSlippage = dSlippage
            mStrategyID = stratID
            mStrategyName = mGroup.StrategyName(stratID)
            mSubStrategy = subStrat
            mLowPrice = price 'Initialize the low; resets when a new low is reached
            mHighPrice = price 'Initialize the high; resets when a new high is reached
            ' CInt rounds fractional contracts.
            mHighContracts = CInt(cntrcts) ' Initialize the number of contracts for the max runup.  Resets when a new high is reached
            mLowContracts = CInt(cntrcts) ' Initialize the number of contracts for the max drawdown. Resets when a new low is reached
            mInvestmentType = investmentType
            mEntrySignalType = iEntrySignalType
            mInitialInvestmentBaseCur = initInvestment

            mPricesProcessed = New List(Of DatePrice)
            ' Seeds the processed list with the entry price, so the duplicate check in
            ' AddPriceProcessed compares the first later price against it.
            Me.AddPriceProcessed(entryPriceDate, price)

        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("Position: ID={0}, SecurityID={1}, Type={2}, Contracts={3}, Price={4}, Commission={5}, StrategyName={6}, IsOpen={7}",
                                 mPositionID, mSecurityID, Convert.ToString(CInt(mType)), mContracts, mPrice, mCommission, mStrategyName, mIsOpen)
        End Function


        Public ReadOnly Property RollAmt() As Double
            Get
                Return mRollAmt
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

        Public ReadOnly Property Drawdown() As Double
            Get
                Return mDrawdown
            End Get
        End Property

        Public ReadOnly Property DrawdownPct() As Double
            Get
                Return mDrawdownPct
            End Get
        End Property

        Public ReadOnly Property EnteredOnClose() As Boolean
            Get
                Return mEnteredOnClose
            End Get
        End Property
        Public Function BarDate(pricebarIdx As Integer) As Date

            Return mPortfolio.BarDate(pricebarIdx)

        End Function



        Public ReadOnly Property HighPrice() As Double
            Get
                Return mHighPrice
            End Get
        End Property

        Public ReadOnly Property LowPrice() As Double
            Get
                Return mLowPrice
            End Get
        End Property

        Private mBarsInPos As Integer = 0

        Public ReadOnly Property BarsInPosition() As Integer
            Get
                Return mBarsInPos
            End Get
        End Property

        Public Sub IncrementBarsInPosition()
            mBarsInPos += 1
        End Sub

        Public ReadOnly Property RunupDate() As Date

            Get
                Return mRunupDate
            End Get
        End Property

        Public ReadOnly Property RunupPctDate() As Date

            Get
                Return mRunupDate
            End Get
        End Property

        Public ReadOnly Property DrawdownDate() As Date

            Get
                Return mDrawdownDate
            End Get
        End Property
        Public ReadOnly Property DrawdownPctDate() As Date

            Get
                Return mDrawdownDate
            End Get
        End Property

        Public Property UseOpenPriceForValuation() As Boolean
            Get
                Return bUseOpenPriceForValuation
            End Get

            Set(ByVal Value As Boolean)
                bUseOpenPriceForValuation = Value
            End Set
        End Property

        ''' <summary>
        ''' A quantity at or above the holding sets contracts to 0 and marks the position not open.
        ''' </summary>
        Public Sub PartialExit(ByVal contracts As Double)

            If contracts >= mContracts Then
                mContracts = 0.0
                mIsOpen = False
            Else
                mContracts -= contracts
            End If

        End Sub

        Public ReadOnly Property IsOpen() As Boolean
            Get
                Return mIsOpen
            End Get
        End Property

        Public ReadOnly Property IsShortPosition() As Boolean
            Get
                Return mType = PositionType.ShortPosition
            End Get
        End Property


        Public ReadOnly Property ExitGrpPriceBar() As Integer
            Get
                Return mExitGrpPriceBar
            End Get
        End Property

        ''CloseTime Time..This is a sort of work around variable that is used when a striped
        ''down close is needed as a marker for a closing point.  Usually this is used for
        ''calculating the position profit
        Public ReadOnly Property ExitDate() As Date
            Get
                Return mExitDate
            End Get
        End Property

        Public Property ExitExchangeRate() As Double
            Get
                Return mExitExchangeRate
            End Get
            Set(ByVal Value As Double)
                mExitExchangeRate = Value
            End Set
        End Property

        Public ReadOnly Property LastDateProcessed() As Date
            Get
                Return mLastPriceDateProcessed

            End Get
        End Property


        Public ReadOnly Property LastPriceProcessed() As Double

            Get
                Return mLastPriceProcessed

            End Get
        End Property
        Public Sub CalculateRoll(ByRef dRollDate As Date, ByRef dRollrate As Double)

            ' Roll is taken at most once per date, and only for dates later than the last one
            ' applied. Overlapping day ranges from CalculateExchangeRoll therefore never charge a
            ' day twice.
            If dRollDate > mLastRollDateProcessed Then
                mRoll += dRollrate
                mLastRollDateProcessed = dRollDate
            End If

        End Sub

        Public Sub CalcRunupDrawdown(ByVal exitContracts As Integer, ByVal dOneSideCommissions As Double)


            ' A zero contract count at the extreme gives 0 instead of dividing by zero.
            If mHighContracts = 0 Then
                mRunup = 0.0
                mRunupPct = 0.0
            Else
                ' Extremes are scaled to the quantity being exited. Example: a best profit of 600
                ' recorded while holding 10 contracts, exiting 5, gives a runup of 300. With an
                ' initial investment of 50,000 the percentage is 300 / (50,000 × 0.5) = 0.012.
                mRunup = mHighProfit * (exitContracts / mHighContracts)
                mRunupPct = mRunup / (Math.Abs(mInitialInvestmentBaseCur) * (exitContracts / mHighContracts))
            End If

            If mLowContracts = 0 Then
                mDrawdown = 0.0
                mDrawdownPct = 0.0
            Else
                mDrawdown = mLowProfit * (exitContracts / mLowContracts)
                mDrawdownPct = mDrawdown / (Math.Abs(mInitialInvestmentBaseCur) * (exitContracts / mLowContracts))
            End If

            ' The runup date of a short is the date of its lowest price, and its drawdown date is
            ' the date of its highest.
            If mType = PositionType.ShortPosition Then
                mRunupDate = mLowPriceDate
                mDrawdownDate = mHighPriceDate
            Else
                mRunupDate = mHighPriceDate
                mDrawdownDate = mLowPriceDate
            End If

        End Sub

        Public ReadOnly Property SecurityId() As UInteger
            Get
                Return mSecurityID
            End Get
        End Property
        Public ReadOnly Property PositionId() As Integer
            Get
                Return mPositionID
            End Get
        End Property

        Public ReadOnly Property EntrySignalId() As Integer
            Get
                Return mEntrySignalID
            End Get
        End Property

        Public ReadOnly Property InstrumentId() As Integer
            Get
                Return mPrc.InstrumentID
            End Get
        End Property

        Public ReadOnly Property EntryGrpPriceBar() As Integer
            Get
                Return mEntryGrpPriceBar
            End Get
        End Property

        Public ReadOnly Property EntrySignalType() As Integer
            Get
                Return mEntrySignalType
            End Get
        End Property

        Public Property ExitSignaltype() As Integer
            Get
                Return mExitSignalType
            End Get
            Set(ByVal Value As Integer)
                mExitSignalType = Value
            End Set
        End Property
        Public Property EntryExchangeRate() As Double
            Get
                Return mEntryExchangeRate
            End Get
            Set(ByVal Value As Double)
                mEntryExchangeRate = Value
            End Set
        End Property

        'Entry--------------------------------------------------------

        Public ReadOnly Property EntryDate() As Date
            Get
                Return mEntryDate

            End Get
        End Property

        Public ReadOnly Property Type() As PositionType
            Get
                Return mType
            End Get
        End Property

        Public ReadOnly Property Contracts() As Double
            Get
                Return mContracts
            End Get
        End Property

        Public ReadOnly Property Commission() As Double
            Get
                Return mCommission
            End Get
        End Property

        Public ReadOnly Property Slippage() As Double
            Get
                Return mSlippage
            End Get

        End Property

        Public ReadOnly Property Price() As Double
            Get
                Return mPrice
            End Get
        End Property

        Public ReadOnly Property StrategyID() As Integer
            Get
                Return mStrategyID
            End Get
        End Property

        Public ReadOnly Property StrategyName() As String
            Get
                Return mStrategyName
            End Get
        End Property

        Public ReadOnly Property Group() As pcGroup
            Get
                Return mGroup
            End Get
        End Property

        Public ReadOnly Property PriceObj() As pcPrice
            Get
                Return mPrc
            End Get
        End Property

        Public ReadOnly Property Symbol() As String
            Get
                Return mPrc.Instrument.Symbol
            End Get
        End Property

        Public ReadOnly Property SubStrategy() As String
            Get
                Return mSubStrategy
            End Get
        End Property

        Public ReadOnly Property InitialInvestmentBaseCur() As Double
            Get
                Return mInitialInvestmentBaseCur
            End Get
        End Property

        Public Property LastProfitAmount() As Double
            Get
                Return mLastProfitAmt
            End Get

            Set(ByVal Value As Double)
                mLastProfitAmt = Value
            End Set

        End Property


        'Positive is always profit
        'curPrice as defined here is valuation price.  The actual profit calculated
        'is from the avg price to the opposite of the high or low price not necssarily
        'the extreme price.  So for longs, max profit priced is at the low (from the avg price)
        'thus the high price is the opposite.  Vice a versa for short positions

        Private Function PriceRunupDrawdown(ByVal begPrice As Double, ByVal endPrice As Double, ByVal begPriceDate As DateTime,
                                            ByVal endPriceDate As DateTime) As Double

            'This functions calculates the runup/drawdown profit based on different prices..based on price date

            Dim res As Double = 0.0
            Dim convRateID As Integer = mPrc.Instrument.ConversionRateID
            Dim profitAmt As Double = CurrentProfit()

            If convRateID <> 0 Then

                Dim changeExchRateGlSide As Double = mPortfolio.ExchangeRates.ExchangeRate(convRateID, mGroup.IsDaily, profitAmt, IsShortPosition, endPriceDate)
                If mPrc.Instrument.InvestmentType = ConversionTypeCode.Units Then
                    Dim changeExchRateCashSide As Double = mPortfolio.ExchangeRates.ExchangeRate(convRateID, mGroup.IsDaily, profitAmt, IsShortPosition, begPriceDate)
                    res = (endPrice * changeExchRateGlSide) - (begPrice * changeExchRateCashSide)
                ElseIf mPrc.Instrument.InvestmentType = ConversionTypeCode.Amount Then
                    res = (endPrice - begPrice) * changeExchRateGlSide
                End If

            Else
                res = endPrice - begPrice
            End If

            If mType = PositionType.ShortPosition Then
                res *= -1
            End If

            Return res
        End Function

        Private Function Profit(ByVal curPrice As Double, ByVal pftDate As Date, Optional ByVal prtDebug As Boolean = False, Optional profitContracts As Integer = -1) As Double
            Dim res As Double = 0.0
            Dim convRateID As Integer = mPrc.Instrument.ConversionRateID
            Dim contracts As Integer = CInt(Me.Contracts)

            ' A profitContracts of 0 or more replaces the held quantity, so callers can value a
            ' partial exit or another size. The default of -1 means the contracts held now.
            If profitContracts >= 0 Then
                contracts = profitContracts
            End If

            Dim unitPL As Double = 0.0
            If mType = PositionType.ShortPosition Then
                unitPL = (mPrice - curPrice)
            Else
                unitPL = (curPrice - mPrice)
            End If
            Dim rolloverRate As Double = mRoll
            'Adjust for currency if needed
            Dim exchratelocal As Double = 1.0
            If convRateID <> 0 Then
                exchratelocal = mPortfolio.ExchangeRates.ExchangeRate(convRateID, mGroup.IsDaily, unitPL, IsShortPosition, pftDate)

                ' Units revalues both legs: the current price at this date's rate less the entry
                ' price at the stored entry rate, so a currency move on the whole entry amount
                ' counts. Amount converts only the price difference, at this date's rate. In both
                ' cases the accumulated roll is scaled by the same rate.
                If mPrc.Instrument.InvestmentType = ConversionTypeCode.Units Then
                    Dim changeExchRateCashSide As Double = mEntryExchangeRate
                    res = (curPrice * exchratelocal) - (mPrice * changeExchRateCashSide)
                ElseIf mPrc.Instrument.InvestmentType = ConversionTypeCode.Amount Then
                    res = (curPrice - mPrice) * exchratelocal
                End If

                'roll for currencies can be + or -.  If it's a short it needs to be reversed
                rolloverRate = rolloverRate * exchratelocal

            Else
                res = curPrice - mPrice
            End If


            'Multiple the profit by the pointvalue to get the profit in currency
            Dim multiplier As Double = mPrc.Instrument.PointValue

            'Calculate profit in currency
            res *= multiplier * contracts


            'Calculate rollover.  It only applies for currencies. Need to convert roll to base currency and
            'keep the sign
            Dim profitAmount As Double = Math.Abs(res)
            'Subtract ratio of profit to cost of carry
            Dim costOfCarry As Double = rolloverRate * contracts
            ' Every call overwrites mRollAmt, so RollAmt holds the carry from the most recent
            ' valuation and its contract count. In ClosePosition that is the exit quantity valued
            ' just before AddTradeExit.
            Me.mRollAmt = costOfCarry

            ' Example for one contract, point value 100,000, no conversion, entry 1.10, price
            ' 1.12. A long gets 2,000 + carry. A short computes 2,000 - carry, and the flip below
            ' turns that into -2,000 + carry. Either side ends with the carry added.
            If mType = PositionType.ShortPosition Then
                res = res - costOfCarry
            Else
                'If you make any profit, separate the roll from the profit unless it's a loan
                res = res + costOfCarry
            End If

            'Flip the sign if the position is a short which is opposite to the market
            'A higher price in the market means lower profit and vice a versa.
            If mType = PositionType.ShortPosition Then res *= -1.0

            Return res


        End Function

        Public Function ProfitAtPrice(ByVal pftDate As Date, ByVal prc As Double, ByVal exitContracts As Integer) As Double

            Return Profit(prc, pftDate, False, exitContracts)

        End Function

        Public Function CurrentProfit(Optional ByVal prtDebug As Boolean = False) As Double
            ' "Profit" at the current profit is based on the close for the current bar.
            Dim res As Double = 0.0
            Dim curPrice As Double = 0.0


            ' With no price on this bar, the last stored profit is used. That is whatever
            ' LastProfitAmount was set to, and 0 by default.
            If mPrc.IsMissing Then
                'Return the last price profit stored even if zero
                res = mLastProfitAmt

                If Me.Symbol = "@W" And mPortfolio.CurrentBar() > 4247 Then
                    pmError.PexErrorLog.WriteBTLog(String.Format("pcPositions.CurrentProfit() - price missing, use previous profit {0}", mLastProfitAmt), "openpos.txt")

                End If
            Else

                If bUseOpenPriceForValuation Then
                    curPrice = mPrc.Open()
                    If Me.Symbol = "@W" And mPortfolio.CurrentBar() > 4247 Then
                        pmError.PexErrorLog.WriteBTLog(String.Format("pcPositions.CurrentProfit() - use open price {0}", curPrice), "openpos.txt")

                    End If
                Else
                    curPrice = mPrc.Close()
                    If Me.Symbol = "@W" And mPortfolio.CurrentBar() > 4247 Then
                        pmError.PexErrorLog.WriteBTLog(String.Format("pcPositions.CurrentProfit() - use close price {0}", curPrice), "openpos.txt")
                    End If

                End If

                res = Profit(curPrice, mPortfolio.BarDate(mPortfolio.CurrentBar()), prtDebug)
            End If

            Return res
        End Function


        Public ReadOnly Property CurrentDrawdown() As Double
            Get
                Dim res As Double = 0.0
                Dim curPrice As Double = 0.0
                If mPrc.IsMissing Then
                    Return 0

                End If

                ' Values the position at the bar low, with no adjustment for side.
                curPrice = mPrc.Low()

                res = Profit(curPrice, mPortfolio.BarDate(mPortfolio.CurrentBar()))

                Return res
            End Get
        End Property
        ''' <summary>
        ''' This is the default property, so pos(qty) reads it. With no price on this bar the
        ''' current Close is used instead of the prior one. A zero price returns 0.
        ''' </summary>
        Public Default ReadOnly Property PreviousBarProfit(ByVal Qty As Integer) As Double
            Get
                'gets the previous bar profit for the passed quantity based 
                'this is used in portfolio level logic

                Dim res As Double = 0.0
                Dim prevPrice As Double = 0.0
                Dim prevBarDate As Date = mPortfolio.BarDate(mPortfolio.CurrentBar() - 1)


                If mPrc.IsMissing Then

                    prevPrice = mPrc.Close

                Else

                    prevPrice = mPrc.Close(1)

                End If

                'Make sure we dont try to divide by 0;

                If prevPrice = 0.0 Then
                    Return 0
                End If

                'Provide the quantity here with a change in the contract size if you wnat to calculate 
                'what the profit would be of taht quantity
                res = Profit(prevPrice, prevBarDate, False, Qty)

                Return res

            End Get
        End Property
        Public Function CurrentOpenAmount(ByVal bardate As DateTime) As Double
            Dim portbar As Integer = mPortfolio.EffectiveBarForDate(bardate, True)

            Return CurrentOpenAmount(portbar)

        End Function

        Public Function CurrentOpenAmount(ByVal portbar As Integer) As Double
            Dim res As Double = 0.0
            Dim invest As Double = InitialInvestmentBaseCur

            ' Commission and slippage are subtracted as stored, without an exchange rate.
            Dim currProf As Double = CurrentProfit() - Commission - Slippage

            res = invest + currProf

            Return res

        End Function

        Public Sub AddPriceProcessed(ByRef pDate As Date, ByRef prc As Double, Optional ByRef extraRolloverAmount As Double = 0.0)

            'it checks the highs and lows and their respecitve dates  for runup and drawdown

            'Reference statement for detailed runup/drawdown (this statement should be included somewhere in the comments...it is not inclued in this eqn.)
            '  C[Px- (Pc-Pa)], where
            '   C = no. contracts
            '   Px = prc (high/low) at x
            '	Pc = prc at close
            '	Pa = avg prc

            'If in a new date, store the date and price into a sorted array

            mLastPriceBarProcessed = mPortfolio.CurrentBar()
            mLastPriceDateProcessed = mPortfolio.CurrentBarDate()
            mLastPriceProcessed = prc
            ' Only a price that differs from the last one stored is recorded and valued. A price
            ' repeated back to back, such as an exit equal to the open just added, counts once.
            ' The last bar, date and price fields above are updated either way.
            If mPricesProcessed.Count <= 0 OrElse mPricesProcessed.Item(mPricesProcessed.Count - 1).Price <> prc Then
                mPricesProcessed.Add(New DatePrice(pDate, prc))

                ' This values the position at the contracts held right now. It must run before
                ' PartialExit or DeletePosition shrink the position. The contract count at each
                ' extreme is kept so CalcRunupDrawdown can scale by it.
                Dim proProfit As Double = ProfitAtPrice(pDate, prc, CInt(mContracts)) + extraRolloverAmount

                ' Both extremes start at 0, so runup is never below 0 and drawdown never above 0.
                ' For a short the best profit comes at a low price, which is why the high and low
                ' price fields swap below.
                If proProfit > mHighProfit Then

                    'This is a new high.
                    mHighProfit = proProfit
                    mHighContracts = CInt(mContracts)
                    'If a short position, a high price means a lower profit
                    If Type = PositionType.ShortPosition Then
                        mLowPrice = prc
                        mLowPriceDate = pDate

                    Else
                        mHighPrice = prc
                        mHighPriceDate = pDate

                    End If

                End If

                If proProfit < mLowProfit Then

                    'This is a new low
                    mLowProfit = proProfit
                    mLowContracts = CInt(mContracts)
                    'If a short position, a low price means a higher profit
                    If Type = PositionType.ShortPosition Then
                        mHighPrice = prc
                        mHighPriceDate = pDate


                    Else
                        mLowPrice = prc
                        mLowPriceDate = pDate

                    End If

                End If


            End If

        End Sub

        Public Sub LogPricesProcessed()
            pmError.PexErrorLog.Write("Position: " & PositionId.ToString)
            For i As Integer = 0 To mPricesProcessed.Count - 1
                pmError.PexErrorLog.Write("  " & mPricesProcessed.Item(i).PDate.ToString("yyyyMMdd HHmm") & ", " & mPricesProcessed.Item(i).Price.ToString)
            Next

        End Sub

        Private Class DatePrice

            Dim mDate As Date
            Dim mPrice As Double

            Public Sub New(ByVal d As Date, ByVal p As Double)
                mDate = d
                mPrice = p
            End Sub

            Public ReadOnly Property PDate() As Date
                Get
                    Return mDate
                End Get
            End Property

            Public ReadOnly Property Price() As Double
                Get
                    Return mPrice
                End Get
            End Property

            Public Overrides Function ToString() As String

                Return String.Format(pmResources.Properties.Resources.DISPLAY_POSITION_STRING, mDate, mPrice)

            End Function

        End Class

    End Class

    ''' <summary>
    ''' Closed positions for one group, strategy and instrument, kept in an append-only binary file
    ''' and cached here as an array.
    ''' </summary>
    Public Class pcHistoricalPositions
        Private mGroupID As Integer
        Private mStrategyID As Integer
        Private mInstrumentID As Integer
        Private mPortfolio As pcPortfolio = Nothing

        Private positions() As pmStruct.pmData.HistoricalPosition = Nothing

        ''' <summary>
        ''' The file name joins analysis id, group, strategy and instrument with underscores and
        ''' uses the .hpf extension. It sits in the execution's results folder, which is created
        ''' when missing.
        ''' </summary>
        Private Function getHistPosFileName() As String

            Dim fileName As String = pmDataSetProviders.dspBase.ResultsExternalFilesPath(mPortfolio.ExecutionID)

            If Not System.IO.Directory.Exists(fileName) Then
                System.IO.Directory.CreateDirectory(fileName)
            End If

            Return fileName & mPortfolio.AnalysisID.ToString & "_" & mGroupID.ToString & "_" & mStrategyID.ToString & "_" & mInstrumentID.ToString & ".hpf"

        End Function

        Public Property GroupID() As Integer
            Get
                Return mGroupID
            End Get
            Set(ByVal Value As Integer)
                mGroupID = Value
            End Set
        End Property

        Public Property StrategyID() As Integer
            Get
                Return mStrategyID
            End Get
            Set(ByVal Value As Integer)
                mStrategyID = Value
            End Set
        End Property

        Public Property InstrumentID() As Integer
            Get
                Return mInstrumentID
            End Get
            Set(ByVal Value As Integer)
                mInstrumentID = Value
            End Set
        End Property

        Public ReadOnly Property PositionsCount() As Integer
            Get
                If positions Is Nothing Then Return 0
                Return positions.Length
            End Get
        End Property

        Public ReadOnly Property Position(ByVal i As Integer) As pmStruct.pmData.HistoricalPosition

            Get
                If positions Is Nothing Then Return Nothing
                Return positions(i)
            End Get

        End Property

        Public Sub New(ByVal grID As Integer, ByVal stratID As Integer, ByVal instrID As Integer, ByVal port As pcPortfolio)

            mGroupID = grID
            mStrategyID = stratID
            mInstrumentID = instrID
            mPortfolio = port
        End Sub


        Public Sub Reload()

            positions = loadHistoricalPositions()

        End Sub

        ''' <summary>
        ''' Switches this list to another key and reloads from that key's file.
        ''' </summary>
        Public Sub Reload(ByVal grID As Integer, ByVal stratID As Integer, ByVal instrID As Integer)

            mGroupID = grID
            mStrategyID = stratID
            mInstrumentID = instrID
            positions = Nothing
            positions = loadHistoricalPositions()

        End Sub

        Public Sub addHistoricalPosition(ByVal p As pcPositions.Position, ByVal exitContracts As Double, ByVal exitPrice As Double,
                                         ByVal ExitPriceBar As Integer, ByVal profit As Double, ByVal commissionOut As Double)

            Dim fileName As String = getHistPosFileName()

            If p Is Nothing Then Return

            Dim stream As System.IO.FileStream = Nothing
            Dim writer As System.IO.BinaryWriter = Nothing

            Try
                ' Append creates the file when it is missing and always writes at the end.
                stream = New System.IO.FileStream(fileName, System.IO.FileMode.Append)
                writer = New System.IO.BinaryWriter(stream)

                Try

                    ' Record layout, read back field for field in loadHistoricalPositions: Int32
                    ' id, Int32 type, Double contracts, Double price, Double commission, String
                    ' strategy, String sub-strategy, Boolean open flag, Int32 entry bar, Int64
                    ' entry date, Int32 exit bar, Int64 exit date, Double profit, Double exit
                    ' price, Int32 bars held. A change in order or type here needs the same change
                    ' there, and existing files would no longer read.
                    writer.Write(p.PositionId)
                    Dim x As PositionType = p.Type
                    writer.Write(CInt(x))
                    writer.Write(exitContracts)
                    writer.Write(p.Price)
                    ' Entry and exit commission are stored together.
                    writer.Write(p.Commission + commissionOut)
                    writer.Write(p.StrategyName)
                    ' BinaryWriter.Write(String) throws on Nothing, so a missing sub-strategy is
                    ' stored as an empty string.
                    If p.SubStrategy = Nothing Then
                        writer.Write("")
                    Else
                        writer.Write(p.SubStrategy)
                    End If
                    Dim bActive As Boolean = False
                    ' Stored records are always marked closed.
                    writer.Write(bActive)
                    writer.Write(p.EntryGrpPriceBar)
                    writer.Write(p.EntryDate.ToBinary)
                    writer.Write(ExitPriceBar)
                    ' The stored exit date is the portfolio bar date of ExitPriceBar.
                    writer.Write(mPortfolio.BarDate(ExitPriceBar).ToBinary)
                    writer.Write(profit)
                    writer.Write(exitPrice)
                    writer.Write(p.BarsInPosition)


                    writer.Flush()

                Catch ex As Exception
                    Throw
                End Try

            Catch ex As Exception
                Throw ex
            Finally
                ' Closing the writer also closes the stream.
                If writer IsNot Nothing Then
                    writer.Flush()
                    writer.Close()
                End If
            End Try

        End Sub

        Private Function loadHistoricalPositions() As pmStruct.pmData.HistoricalPosition()

            Dim fileName As String = getHistPosFileName()


            ' No file means no closed positions, and the result is Nothing.
            If Not System.IO.File.Exists(fileName) Then Return Nothing


            Dim count As Integer = 0
            ' An upper bound of 500 gives 501 slots. Each growth adds 501 more, and the array is
            ' trimmed to count at the end. Example: the 501st record triggers a resize to 1,002
            ' slots.
            Dim arr() As pmStruct.pmData.HistoricalPosition = New pmStruct.pmData.HistoricalPosition(500) {}
            Dim stream As System.IO.FileStream = Nothing
            Dim reader As System.IO.BinaryReader = Nothing

            Try
                stream = New System.IO.FileStream(fileName, System.IO.FileMode.Open)
                reader = New System.IO.BinaryReader(stream)

                Dim positionId As Integer = 0

                While stream.Position < stream.Length

                    Try

                        Try
                            positionId = reader.ReadInt32
                            ' An id of -1, or a failure reading an id, ends the load quietly. A
                            ' failure partway through a record is logged and rethrown.
                            If positionId = -1 Then Exit While
                        Catch ex As Exception
                            Exit While
                        End Try
                        arr(count).PositionID = positionId
                        Dim posType As pmStruct.pmData.PositionType = CType(reader.ReadInt32, pmStruct.pmData.PositionType)
                        arr(count).PositionType = posType
                        arr(count).Contracts = reader.ReadDouble
                        arr(count).Price = reader.ReadDouble
                        arr(count).Commission = reader.ReadDouble
                        arr(count).StrategyName = reader.ReadString
                        arr(count).SubStrategy = reader.ReadString
                        arr(count).IsOpen = reader.ReadBoolean
                        arr(count).EntryGrpPriceBar = reader.ReadInt32
                        arr(count).EntryDate = Date.FromBinary(reader.ReadInt64)
                        arr(count).ExitGrpPriceBar = reader.ReadInt32
                        arr(count).ExitDate = Date.FromBinary(reader.ReadInt64)
                        arr(count).Profit = reader.ReadDouble
                        arr(count).ExitPrice = reader.ReadDouble
                        arr(count).BarsInPosition = reader.ReadInt32

                        count += 1

                        If count >= arr.Length Then
                            ReDim Preserve arr(arr.Length + 500)
                        End If

                    Catch ex As Exception
                        pmError.PexErrorLog.Write("Error in loadHistoricalPositions - load positions: " & ex.Message)
                        Throw
                    End Try

                End While
            Catch ex As Exception
                Throw
            Finally

                If reader IsNot Nothing Then reader.Close()

            End Try

            ' An empty file also yields Nothing.
            If count = 0 Then
                arr = Nothing
            Else
                ReDim Preserve arr(count - 1)
            End If

            Return arr

        End Function

    End Class

    Public Class HistoricalPositionComparer
        Implements System.Collections.IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
          Implements System.Collections.IComparer.Compare
            Dim HistPosX As pmStruct.pmData.HistoricalPosition = CType(x, pmStruct.pmData.HistoricalPosition)
            Dim HistPosY As pmStruct.pmData.HistoricalPosition = CType(y, pmStruct.pmData.HistoricalPosition)

            ' Sorts ascending by PositionID. Equal ids give 1 rather than 0.
            If HistPosX.PositionID < HistPosY.PositionID Then
                Compare = -1
            Else
                Compare = 1
            End If

        End Function 'Compare

    End Class
End Class
