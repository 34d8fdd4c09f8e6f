' Models one strategy group inside a backtesting portfolio and serves as its data provider for the
' TSEngine. It collects the group's price series, its trading and reference instruments, its
' ranking setup, its money management and its cost settings, and then describes all of them to the
' engine. Prices must be added with AddSysGroupPrice before TradingInstruments is set or
' InitializeGroupRankingPrices runs. InitializeTSEngine also needs Sessions and the strategies to
' be set already. Every engine security ID is built by SetSymbolID from a price ID, the group
' index and a data stream, and SecurityIDToPriceID reverses it so the order callbacks can find
' their pcPrice. During a run, tsPreNewOrder, tsNewOrder and tsOrderFilled cancel or resize orders
' and pass fills to the portfolio's positions and order report, while PerformGroupRanking copies
' ranking results into mSecurityRank for GetRanking.
Imports pmDataSetProviders
Imports pmError
Imports pmResources
Imports pmStruct.pmData
Imports pmInterface.pmExData

''' <summary>
''' Implements the engine callback interface: order events, ranking lookups and realized and
''' unrealized summaries are all answered from this group's prices and the portfolio's equity and
''' positions.
''' </summary>
Public Class pcGroup
    Implements TSEngineWrapper.IDataProviderStrategyGroup

    ''' <summary>
    ''' Loaded in the constructor from the group ID and asset class. It supplies commission,
    ''' slippage, trade size, pyramiding, fill and inside-bar settings, and its ID is what GroupID
    ''' and GroupUID return.
    ''' </summary>
    Private mSettings As pcStrategyGroupProperties  'strategy group settings
    ''' <summary>
    ''' Forms the middle digits of every security ID as 100 times this value. It must stay below 100
    ''' for SecurityIDToPriceID to recover the price ID and for groups to keep separate ID ranges.
    ''' </summary>
    Private mGroupIDX As Integer = Nothing      'rank of the group within the portfolio object/run
    Private mName As String                             'name of systemgroup
    ''' <summary>
    ''' Holds the same compression as mCompressionID, typed as the enum so it can be converted for
    ''' the engine; the integer copy is what gets compared with the ranking strategy's
    ''' CalcCompression.
    ''' </summary>
    Private mCompression As pmStruct.pmData.enumCompressionTypes
    Private mCompressionID As Integer = Nothing
    ''' <summary>
    ''' Bar count used for minute or second groups. It becomes the engine compression Count and is
    ''' compared with the ranking strategy's CalcMinuteBars to detect different timing.
    ''' </summary>
    Private mIntradayMinutes As Integer = -1
    Private mScaling As Boolean = Nothing           'Use entry and trade scaling
    ''' <summary>
    ''' Grows by one slot per AddSysGroupPrice call. A price's position here is what the trading
    ''' index array, the reference series PriceID entries and the ranking price slots refer to.
    ''' </summary>
    Private mGroupPrices As pcPrice() = Nothing        'array of mPriceCount price instruments being tested
    ''' <summary>
    ''' Maps a price ID to the lowest data stream number it was registered on while the engine was
    ''' set up; PriceDataStream reads it and falls back to 1.
    ''' </summary>
    Private mGroupPriceMinDataStream As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Number of filled slots in mGroupPrices; after each AddSysGroupPrice it equals the array
    ''' length.
    ''' </summary>
    Private mPriceCount As Integer = Nothing            'number of price instruments
    ''' <summary>
    ''' Set from the constructor argument and afterwards only raised: by the settings' MaxBars, the
    ''' ranking requirement, money management and BacktestInitiated. It is passed to each new
    ''' pcPrice and to the engine as the max bars reference.
    ''' </summary>
    Private mBarsRequired As Integer = Nothing          'minimum number of bars
    Private mMaxBarsRequiredForOptimization As Integer = Nothing         'Largest MaxBarsBack of any systems - Used for Optimization
    Private mBacktestStartDate As Date = Nothing                      'start date of backtesting range
    Private mBacktestEndDate As Date = Nothing                        'end date of backtesting range
    ''' <summary>
    ''' Upper-cased symbols in the same order as mTradeInstrumentIdx and mTradeInstrumentIDs; the
    ''' TradingInstruments setter rebuilds all three together so their positions line up.
    ''' </summary>
    Private mTradeSymbols As String() = Nothing      'Symbol list of instruments permitted in this strategy group
    ''' <summary>
    ''' Starts as the trading symbols and is replaced by the ranking object's ranked symbols
    ''' whenever PerformGroupRanking sees a new ranking.
    ''' </summary>
    Private mTradeSymbolList As List(Of String) = New List(Of String) 'Symbol list of instruments permitted in this strategy group
    ''' <summary>
    ''' Instrument IDs that PerformGroupRanking wraps into the engine's instrument list; replaced by
    ''' the ranked instrument list on a new ranking.
    ''' </summary>
    Private mTradeInstrumentList As List(Of UInteger) = New List(Of UInteger) 'Instrument list of instruments permitted in this strategy group
    Private mTradeInstrumentIDs As Integer() = Nothing
    ''' <summary>
    ''' Positions into mGroupPrices for each trading instrument, in the order the TradingInstruments
    ''' setter received the price IDs.
    ''' </summary>
    Private mTradeInstrumentIdx As Integer() = Nothing  'The actual instruments tradable in the group
    ''' <summary>
    ''' Keyed by instrument ID and holding only tradable instruments, so AddRealizedPerformance and
    ''' AddUnrealizedPerformance ignore any other instrument. It stays Nothing until
    ''' TradingInstruments is set.
    ''' </summary>
    Private mTradeSymbolPerformance As Dictionary(Of Integer, StrategyGroupSymbolPerformance) = Nothing
    ''' <summary>
    ''' Positions in mGroupPrices that are not trading instruments, or Nothing when every price
    ''' trades. InitializeCurrentBar still advances these so reference data keeps pace with the
    ''' trading bars.
    ''' </summary>
    Private mNonTradeInstrumentIdx As List(Of Integer) = Nothing
    ''' <summary>
    ''' Per-symbol bar counts for walk-forward runs, read by position in the same order as
    ''' mTradeSymbols. When set, each symbol's engine history becomes a bar count instead of the
    ''' portfolio range.
    ''' </summary>
    Private mWFTradeSymbols As List(Of WalkForwardOptimizationSymbolBars) = Nothing
    'Debugging
    Private mTradeInstrumentDebug As Boolean()
    Private mLastGroupBarDate As Date = Nothing    'Date of last processed bar for this systemgroup
    ''' <summary>
    ''' Keyed by price ID. It must be assigned before InitializeTSEngine, which calls ContainsKey on
    ''' it for every trading symbol.
    ''' </summary>
    Private mSessions As Dictionary(Of Integer, String) = Nothing        'List of the sessions to use for GET_SESSION_END for this systemgroup
    Private mVolumeType As Integer = 1          'Volume to be used: 1-Total, 2-Tick of Exchange specific
    ''' <summary>
    ''' Asset class code that SlippageAmount switches on; the constructor also stores its enum name
    ''' for the engine's AssetClass property.
    ''' </summary>
    Private mAssetClass As Integer = 3
    Private mAssetClassName As String = ""
    Public mSysGroupVars As pmInterface.pmExData.exVariableValue()

    'System group ranking
    Private mRankingEnabled As Boolean = False
    ''' <summary>
    ''' True when the ranking strategy's compression or minute count differs from the group's. That
    ''' makes InitializeGroupRankingPrices build separate ranking price series and
    ''' InitializeTSEngine attach them.
    ''' </summary>
    Private mRankingOnDifferentTiming As Boolean = False
    Private mRankingBarsRequired As Integer = Nothing
    ''' <summary>
    ''' Holds the result of the last PerformGroupRanking call, taken either from the final ranking
    ''' or from the ranking object's current result.
    ''' </summary>
    Private mPriceRank As Integer() = Nothing
    Private mRankOrderedInstruments As List(Of Integer)
    ''' <summary>
    ''' Instrument IDs whose entry orders and open-reversal exits tsPreNewOrder cancels once a
    ''' ranking object exists.
    ''' </summary>
    Private mRankBlockedInstruments As List(Of Integer)
    Private mRankStrategy As pmStruct.pmData.RankingStrategy = Nothing   'Ranking Strategy DLL
    Private mRankParameters As pcParameter() = Nothing        'Ranking Strategy DLL Parameters
    Private mRanking As pcRanking = Nothing
    ''' <summary>
    ''' Stays -1 until InitializeGroupRankingPrices picks the first free data series from 2 to 50.
    ''' InitializeTSEngine adds ranking symbols only when the value is above 1.
    ''' </summary>
    Private mRankingPricesDataSeries As Integer = -1
    ''' <summary>
    ''' Same length and order as mGroupPrices. A slot stays Nothing when no price record exists at
    ''' the ranking compression for that instrument.
    ''' </summary>
    Private mGroupRankingPrices As pcPrice() = Nothing
    Private mRankPassToEngine As Boolean = False
    ''' <summary>
    ''' Keyed by each trading symbol's stream-1 security ID. InitializeTSEngine recreates it,
    ''' PerformGroupRanking fills it, and GetRanking reads it.
    ''' </summary>
    Private mSecurityRank As New Dictionary(Of UInteger, TSEngineWrapper.SecurityRanking)
    Private mLastLiveRankingTime As Date = Nothing
    Private mNextLiveRankingTime As Date = Nothing
    Private mStrategies As List(Of pcStrategy)          'Strategies of this system group
    Private mPortfolio As pcPortfolio             'Backtesting portfolio object
    Private mAllocation As Double = 1.0             'Group allocation in the Portfolio
    Public RankingLog As RankingLog = Nothing

    ''' <summary>
    ''' Earliest next bar date across the trading instruments; each InitializeCurrentBar resets it
    ''' to Date.MaxValue before taking the minimum.
    ''' </summary>
    Private mNextBarDate As Date = Date.MaxValue
    ''' <summary>
    ''' Remains True after InitializeCurrentBar only when none of the trading instruments has a bar
    ''' on that date.
    ''' </summary>
    Private mBarMissing As Boolean = True
    Private mGroupAllocation As pcGroupAllocation = Nothing                 'Portfolio allocation object
    ''' <summary>
    ''' Becomes True when GroupAllocation is assigned a non-Nothing value; assigning Nothing later
    ''' does not turn it back off.
    ''' </summary>
    Private mUseGroupAllocation As Boolean = Nothing                'True to activate dynamic allocation

    ''' <summary>
    ''' Set by InitializeTSEngine when a standard strategy type is found among the group's
    ''' strategies.
    ''' </summary>
    Private mStandardStrategiesIncluded As Boolean = False
    Private mMoneyManagement As MoneyManager = Nothing

    ''' <summary>
    ''' Length of the reference series array, or 0 when the constructor receives Nothing, in which
    ''' case every reference loop runs no iterations.
    ''' </summary>
    Private mRefInstCount As Integer = 0
    Private mRefDataIndex As SystemGroupReferenceSeries() = Nothing

    'Make ranking bars available from within strategy to limit IBars
    Private mRankingRefDataIndex As New List(Of Integer)

    'Used to track reversal entries whose associated exit was blocked cancelled
    Private mReversalCancelled As Boolean = False
    ''' <summary>
    ''' Fill type captured by the latest tsPreNewOrder call and written back onto the order by
    ''' tsNewOrder.
    ''' </summary>
    Private mPreNewOrderFillType As TSEngineWrapper.OrderFillTypeEnum = TSEngineWrapper.OrderFillTypeEnum.OrderOnClose

    Public ReadOnly Property BacktestStartDate() As Date
        Get
            Return mBacktestStartDate
        End Get
    End Property

    Public ReadOnly Property BacktestEndDate() As Date
        Get
            Return mBacktestEndDate
        End Get
    End Property

    ''' <summary>
    ''' Create system group object and initialize system group
    ''' </summary>
    ''' <param name="pcPort">Backtesting portfolio object</param>
    ''' <param name="grpIDX">Group dataidx within portfolio</param>
    ''' <param name="grpID">Group ID in database</param>
    ''' <param name="sgName">Name of system group to initialize</param>
    ''' <param name="datacompression">Compression of system group, otherwise zero</param>
    ''' <param name="barinterval">Intraday interval in minutes, 0 for Daily, Weekly, Monthly</param>
    ''' <param name="barsrequired">Minimum number of bars required</param>
    ''' <param name="volType">Volume to be used: 1-Total, 2-Tick of Exchange specific</param>
    Public Sub New(ByRef pcPort As pcPortfolio, ByRef grpIDX As Integer, ByRef grpID As Integer,
                   ByRef sgName As String, ByRef datacompression As Integer, ByRef barinterval As Integer,
                   ByRef barsrequired As Integer, ByRef volType As Integer, ByRef rs As pmStruct.pmData.RankingStrategy,
                   ByRef mmType As Integer, ByRef mmParams As List(Of pcParameter),
                   ByRef refInstSeries As SystemGroupReferenceSeries(), ByRef iAssetClass As Integer, Optional dLastRankingTime As Date = Nothing, Optional dNextRankingTime As Date = Nothing)
        ' The order of the steps below matters, because each raise of mBarsRequired compares
        ' against the value left by the step before. Example: barsrequired 50 with settings
        ' MaxBars 100 gives 100. A ranking BarsRequired of 100 is not below that, so the value
        ' becomes 101. Money management needing 80 then leaves it at 101.
        mPortfolio = pcPort
        mGroupIDX = grpIDX  'Group dataidx within portfolio

        mName = sgName      'set strategy group name
        mCompressionID = datacompression   'set strategy group compression interval
        mCompression = CType(datacompression, pmStruct.pmData.enumCompressionTypes)  'set strategy group compression interval
        mIntradayMinutes = barinterval 'set intraday interval in minutes
        mBarsRequired = barsrequired    'set minimum number of bars required
        mVolumeType = volType  'set group volume
        mAssetClass = iAssetClass
        ' Stored as the enum member's name for the AssetClass interface property; a code with no
        ' matching member yields its number as text.
        mAssetClassName = CType(iAssetClass, pmStruct.pmData.enumAssetClass).ToString

        'Set the portfolio backtesting range to this strategy group
        mBacktestStartDate = mPortfolio.BacktestingRange.StartDate
        ' Both ends are copied from the portfolio at construction time; later changes to the
        ' portfolio range do not reach this group unless it is rebuilt.
        mBacktestEndDate = mPortfolio.BacktestingRange.EndDate

        ' Everything that reads mSettings, including GroupID, GroupUID and CommissionOneSide,
        ' depends on this object being created here.
        mSettings = New pcStrategyGroupProperties(grpID, iAssetClass)

        'Make sure the max bars of the settings are included
        If mSettings.MaxBars > mBarsRequired Then
            ' The settings can only raise the requirement passed in, never lower it.
            mBarsRequired = mSettings.MaxBars
        End If


        'Initialize ranking parameters if applicable
        If String.IsNullOrEmpty(rs.DLLName) Then
            ' An empty or Nothing DLL name disables ranking, and the ranking strategy structure is
            ' not stored.
            mRankingEnabled = False
        Else
            ' Any non-empty DLL name enables ranking; the pcRanking object itself is only created
            ' later, in BacktestInitiated, from the structure stored here.
            mRankingEnabled = True
            mRankStrategy = rs

            'Set Ranking on different timing
            If mRankStrategy.CalcCompression <> mCompressionID Or mRankStrategy.CalcMinuteBars <> mIntradayMinutes Then
                ' A difference in either the compression ID or the minute count is enough, for
                ' example a 5-minute group ranked on 15-minute bars.
                mRankingOnDifferentTiming = True
            End If

            ' The ranking's own bar need is kept separately, because InitializeGroupRankingPrices
            ' builds ranking prices with it.
            mRankingBarsRequired = rs.BarsRequired
            If mRankingBarsRequired >= mBarsRequired Then
                ' Equality also raises the group, so the result is strictly above the ranking
                ' need: ranking 100 against a group at 100 gives 101.
                mBarsRequired = mRankingBarsRequired + 1
            End If

            'Initialize ranking parameters if applicable
            LoadRankParameters(rs.Parms)
        End If

        'Construct the money management object if applicable
        ConstructMoneyManagement(mmType, mmParams)

        'Store the reference instrument information
        mRefDataIndex = refInstSeries
        If Not (mRefDataIndex Is Nothing) Then
            ' With a Nothing array this stays 0, which skips the reference loops in
            ' InitializeTSEngine and InitializeGroupRankingPrices.
            mRefInstCount = mRefDataIndex.Length
        End If

        'Initialize the Ranking Log
        If dspLogCfg.DebugLogsEnabled Then
            If mRankingEnabled Then
                ' The log is created only when debug logs are on and ranking is enabled; otherwise
                ' RankingLog stays Nothing.
                RankingLog = New RankingLog(mPortfolio.ExecutionID, sgName, grpID, sgName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Initialize the ranking prices to support intraday timing different from the primary compression
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub InitializeGroupRankingPrices()
        ' Nothing is built when ranking uses the group's own timing or ranking is off, since the
        ' flag is set only for enabled ranking; mRankingPricesDataSeries then stays -1.
        If Not mRankingOnDifferentTiming Then Exit Sub

        ' Requires AddSysGroupPrice to have filled mGroupPrices first; slots not filled in the
        ' loop below stay Nothing.
        ReDim mGroupRankingPrices(mGroupPrices.Length - 1)

        'Find the first data series not used by a reference instrument
        Dim iSeries As Integer = 2
        ' Takes the first series number from 2 to 50 that no reference series uses as its
        ' DataIndex. For example, references on 2 and 3 make the ranking series 4, and with no
        ' references 2 is taken at once.
        Do
            Dim bFound As Boolean = False
            For i As Integer = 0 To mRefInstCount - 1
                If iSeries = mRefDataIndex(i).DataIndex Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound Then
                mRankingPricesDataSeries = iSeries
                Exit Do
            End If
            iSeries += 1
        Loop While iSeries <= 50

        ' A value still below 2 means every series from 2 to 50 is used by reference series, so no
        ' stream is left for ranking.
        If mRankingPricesDataSeries < 2 Then
            Throw New System.Exception(pmResources.Properties.Resources.ERROR_RANKING_INTERVAL_ERROR)
        End If

        Dim dsPrice As New dspPrice(True, 400, 250)
        For i As Integer = 0 To mPriceCount - 1
            ' Looks up the same instrument's price record at the ranking strategy's compression
            ' and minute count, using the group's volume type.
            Dim pr As PriceRecord = dsPrice.PriceIdByCompressionID(mGroupPrices(i).InstrumentID, mRankStrategy.CalcCompression, mRankStrategy.CalcMinuteBars, mVolumeType, True)
            ' ID 0 means no record exists at that compression. The slot stays Nothing, and
            ' AddRankingSymbol and ClearPrices skip it.
            If pr.ID = 0 Then
                'Not found, try Continuous
                mGroupRankingPrices(i) = Nothing
            ElseIf pr.ID = 0 Then
                mGroupRankingPrices(i) = Nothing
            Else
                'Create prices for use with ranking
                Dim bCont As Boolean = False
                ' Only a minute ranking compression sets the last pcPrice flag; every other
                ' compression passes False.
                If mRankStrategy.CalcCompression = enumCompressionTypes.Minute Then
                    bCont = True
                End If
                ' Each ranking price spans the portfolio backtest range with the ranking's bar
                ' requirement and reuses the trading price's pcInstrument, so its symbol matches
                ' the primary.
                mGroupRankingPrices(i) = New pcPrice(pr.ID, Me, mPortfolio.BacktestingRange.StartDate, mPortfolio.BacktestingRange.EndDate, mRankingBarsRequired, mGroupPrices(i).Instrument, True, bCont)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Construct the money management class if selected 
    ''' </summary>
    ''' <param name="mmtype">Money management selection</param>
    ''' <param name="mmparams">Money management parameters</param>
    ''' <remarks></remarks>
    Private Sub ConstructMoneyManagement(ByVal mmtype As Integer, ByVal mmparams As List(Of pcParameter))
        ' When GetMM yields Nothing, no money management checks run in tsPreNewOrder and the bar
        ' requirement is unchanged.
        mMoneyManagement = pcMoneyManagement.GetMM(mmtype, mmparams, mPortfolio, Me)
        If Not (mMoneyManagement Is Nothing) Then
            ' Money management can only raise the group requirement, never lower it.
            If mMoneyManagement.BarsRequired > mBarsRequired Then
                mBarsRequired = mMoneyManagement.BarsRequired
            End If
        End If
    End Sub

    ''' <summary>
    ''' Export the strategy inputs for the EasyLanguage
    ''' </summary>
    ''' <param name="thePMStrategy">Private Market Strategy</param>
    ''' <param name="theStrategy">Strategy object used in System Group construction</param>
    ''' <remarks></remarks>
    Public Sub ExportStrategyInputs(ByRef thePMStrategy As pcStrategy, ByRef theStrategy As TSEngineWrapper.CStrategy)
        'Add Strategy Inputs
        If thePMStrategy.Parameters IsNot Nothing Then
            ' Each strategy parameter becomes an engine input holding its name and its value as a
            ' string, in the order of the Parameters list.
            For Each parm As pcParameter In thePMStrategy.Parameters
                Dim theStrategyInput As New TSEngineWrapper.CStrategyInput
                theStrategyInput.Name = parm.Name
                theStrategyInput.Value = parm.ValueAsString
                ' Inputs whose name or value is empty or whitespace are left out rather than sent
                ' as blanks.
                If Not String.IsNullOrWhiteSpace(theStrategyInput.Value) And Not String.IsNullOrWhiteSpace(theStrategyInput.Name) Then
                    theStrategy.AddInput(theStrategyInput)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Calculate the Commission for this entry or exit transaction when calculating equity
    ''' </summary>
    ''' <param name="orderQty">Quantity of shares in the transaction</param>
    ''' <param name="tradeAmt">Fill price value of the transaction</param>
    ''' <returns>Commission value for the transaction</returns>
    ''' <remarks></remarks>
    Public Function CommissionOneSide(ByRef orderQty As Double, ByRef tradeAmt As Double) As Double
        ' Commission methods that are not listed in the Select leave the result at 0 before
        ' rounding.
        Dim dCom As Double = 0.0

        Select Case CType(mSettings.Commission.CommissionMethod, pmStruct.pmData.enumCommissionMethod)

            Case pmStruct.pmData.enumCommissionMethod.CommPerTrade
                ' A flat fee per side that does not depend on size or price.
                dCom = mSettings.Commission.Amount

            Case pmStruct.pmData.enumCommissionMethod.CommPerShare
                ' Example: 200 shares at an Amount of 0.01 give 2.00.
                dCom = orderQty * mSettings.Commission.Amount

            Case pmStruct.pmData.enumCommissionMethod.CommPercentOfTrade
                ' Percent is applied as a plain multiplier, so 0.001 on a 10,000 trade gives 10.
                ' Abs makes long and short trades cost the same.
                dCom = Math.Abs(tradeAmt) * mSettings.Commission.Percent
            Case pmStruct.pmData.enumCommissionMethod.CommFixedAndPercent
                ' Example: Amount 5 plus 0.001 of a 10,000 trade gives 15.
                dCom = mSettings.Commission.Amount + Math.Abs(tradeAmt) * mSettings.Commission.Percent
            Case pmStruct.pmData.enumCommissionMethod.CommBestOf
                ' Takes the larger of the two values. With Amount 5 and Percent 0.001, a 2,000
                ' trade gives 5 and a 10,000 trade gives 10.
                If (mSettings.Commission.Amount) > (Math.Abs(tradeAmt) * mSettings.Commission.Percent) Then
                    dCom = mSettings.Commission.Amount
                Else
                    dCom = (Math.Abs(tradeAmt) * mSettings.Commission.Percent)
                End If
        End Select

        'Round to the number of decimal places in the Portfolio base currency
        dCom = Math.Round(dCom, mPortfolio.CurrencyCulture.NumberFormat.CurrencyDecimalDigits, MidpointRounding.AwayFromZero)

        ' The value returned is already rounded away from zero to the portfolio currency's digits,
        ' so with two digits a raw 0.125 comes back as 0.13.
        Return dCom
    End Function

    ''' <summary>
    ''' Calculate Slippage for a transaction when calculating equity
    ''' </summary>
    ''' <param name="orderQty">Quantity of shares of the transaction</param>
    ''' <returns>Slippage value for the transaction</returns>
    ''' <remarks></remarks>
    Public Function SlippageAmount(orderQty As Double, ByRef minMove As Double) As Double
        ' Asset classes other than equity, future and FX get no slippage at all.
        Dim ss As Double = 0.0
        Select Case mAssetClass
            Case enumAssetClass.Equity, enumAssetClass.Future
                'Check for PerTrade slippage
                If mSettings.Slippage.IsPerTrade Then
                    ' Per-trade slippage ignores the order quantity.
                    ss = mSettings.Slippage.Amount
                Else
                    ' Example: 0.02 per share on 500 shares gives 10.
                    ss = mSettings.Slippage.Amount * orderQty
                End If
            ' FX slippage is counted in minimum price moves: Amount 2 with minMove 0.0001 on
            ' 10,000 units gives 2. minMove is used only in this branch.
            Case enumAssetClass.FX
                'Check for FX
                ss = mSettings.Slippage.Amount * minMove * orderQty
        End Select
        Return ss
    End Function

    ''' <summary>
    ''' Initialize the TSEngine with the security(primary, secondary, reference) requirements
    ''' and the link object to provide the Market Data when needed.
    ''' </summary>
    ''' <param name="tsEng">TSEngine interface</param>
    ''' <param name="theStrategyGroup">Initial TSEngine structure to trade (Strategy Group)</param>
    ''' <remarks></remarks>
    Public Sub InitializeTSEngine(ByRef tsEng As TSEngineWrapper.ITSEngineSession, ByRef theStrategyGroup As TSEngineWrapper.CStrategyGroup)
        ' With debug logs on, the event file is cleared and given this header row. The order
        ' callbacks append rows in the same column order, with entry signal ID and name as two
        ' extra columns beyond the header.
        If dspLogCfg.DebugLogsEnabled Then
            PexErrorLog.ClearLog(Nothing, "EventList.txt")
            Dim theFields As List(Of String) = New List(Of String)
            theFields.Clear()
            theFields.Add("Type")
            theFields.Add("Date")
            theFields.Add("Time")
            theFields.Add("SecutityID")
            theFields.Add("Symbol")
            theFields.Add("Req Qty")
            theFields.Add("Target Price")
            theFields.Add("Qty")
            theFields.Add("Avg Price")
            theFields.Add("Entry")
            theFields.Add("Long")
            theFields.Add("Signal")
            theFields.Add("Cancellable")
            theFields.Add("Price Editable")
            theFields.Add("Qty Editable")
            theFields.Add("OrderFill date")
            theFields.Add("Order Fill time")
            theFields.Add("Order Type")
            theFields.Add("Order Direction")
            PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
        End If

        ' GroupUID converts GroupID with Convert.ToUInt32, which throws OverflowException for a
        ' negative ID.
        theStrategyGroup.GroupID = Me.GroupUID
        'Add the StrategyGroup unique identifier - Magic Number
        SetStrategyGroupProperties(Me.GroupID, theStrategyGroup)

        'Check if any EL strategies are included for the SystemGroup for a possible group ID change with the next release
        For Each theStrategy As pcStrategy In mStrategies
            ' The loop stops at the first standard strategy, so only DLL strategies listed before
            ' it are handed to the engine here.
            If theStrategy.Type = enumStrategyType.StandardStrategyType1 Then
                mStandardStrategiesIncluded = True
                Exit For
            ElseIf theStrategy.Type = enumStrategyType.StrategyDllType1 Then
                'Add a strategy(s) to the SystemGroup (TSEngine will instantiate this strategy)
                Dim theTSEStrategy As TSEngineWrapper.CStrategy
                ' The engine creates DLL strategies by name; their inputs are attached before the
                ' strategy is added to the group.
                theTSEStrategy = New TSEngineWrapper.CStrategy(theStrategy.StrategyName)
                ExportStrategyInputs(theStrategy, theTSEStrategy) 'Export the inputs for the strategy added
                theStrategyGroup.AddStrategy(theTSEStrategy)
            End If
        Next

        'Set the base compression in minutes or on a daily basis
        Dim theCompression As New TSEngineWrapper.DataCompressionType(1, TSEngineWrapper.DataCompressionType.ConvertFromPM(mCompression))
        ' Count starts at 1 bar. For minute or second groups it becomes mIntradayMinutes, so a
        ' 5-minute group gives Count 5.
        If (Me.mCompression = pmStruct.pmData.enumCompressionTypes.Minute Or Me.mCompression = pmStruct.pmData.enumCompressionTypes.Second) Then
            theCompression.Count = Me.mIntradayMinutes
        End If

        'Set the HistoryRange
        Dim theHistoryRange As TSEngineWrapper.HistoryRange = Nothing

        'Check for DateRangeType and set accordingly
        Select Case mPortfolio.BacktestingRange.DateRangeType
            ' The period-based ranges count NumberOfPeriods back from the backtest end date; only
            ' the default case uses both the start and end dates.
            Case CDateRange.DateRangeTypeEnum.Bar
                theHistoryRange = New TSEngineWrapper.HistoryRange(Me.mBacktestEndDate, TSEngineWrapper.HistoryRange.RangeType.Bar, CType(mPortfolio.BacktestingRange.NumberOfPeriods, Long))
            Case CDateRange.DateRangeTypeEnum.Week
                theHistoryRange = New TSEngineWrapper.HistoryRange(Me.mBacktestEndDate, TSEngineWrapper.HistoryRange.RangeType.Week, CType(mPortfolio.BacktestingRange.NumberOfPeriods, Long))
            Case CDateRange.DateRangeTypeEnum.Month
                theHistoryRange = New TSEngineWrapper.HistoryRange(Me.mBacktestEndDate, TSEngineWrapper.HistoryRange.RangeType.Month, CType(mPortfolio.BacktestingRange.NumberOfPeriods, Long))
            Case CDateRange.DateRangeTypeEnum.Year
                theHistoryRange = New TSEngineWrapper.HistoryRange(Me.mBacktestEndDate, TSEngineWrapper.HistoryRange.RangeType.Year, CType(mPortfolio.BacktestingRange.NumberOfPeriods, Long))
            Case Else 'Date
                theHistoryRange = New TSEngineWrapper.HistoryRange(Me.mBacktestStartDate, Me.mBacktestEndDate)
        End Select

        ' Recreated on every call so the ranking slots match exactly the trading symbols added
        ' below.
        mSecurityRank = New Dictionary(Of UInteger, TSEngineWrapper.SecurityRanking)()

        Dim msg As String = ""
        'Add ONLY the primary symbols that can trade any reference instruments (TSEngine will perform the ranking)
        For i As Integer = 0 To mTradeSymbols.Length - 1

            ' Adds one engine security per trading symbol. mTradeSymbols must already be set
            ' through TradingInstruments, or the loop fails on Nothing.
            Dim theSymbol As New TSEngineWrapper.CSecurity

            'Add Primary symbols
            Dim iPriceID As Integer = Me.mGroupPrices(mTradeInstrumentIdx(i)).PriceID
            Dim iInstID As Integer = mTradeInstrumentIDs(i)
            Dim SecurityID As Integer
            ' Trading symbols use data stream 1: price ID 37 in group index 2 becomes security
            ' 370201.
            SecurityID = SetSymbolID(iPriceID, 1)
            theSymbol.ID = New TSEngineWrapper.SecurityID(SecurityID)

            theSymbol.Name = mTradeSymbols(i)

            'Set the DataCompressionType
            theSymbol.DataCompression = theCompression
            ' Builds log text only and has no effect on the engine setup.
            msg = "Trading Symbol: " & SecurityID.ToString() & ", " & mTradeSymbols(i) & ", " & iInstID.ToString & ", "

            If Me.mCompression = pmStruct.pmData.enumCompressionTypes.Minute Or
               Me.mCompression = pmStruct.pmData.enumCompressionTypes.Second Then
                msg = msg & theSymbol.DataCompression.Count.ToString & " "
            End If
            msg = msg & theSymbol.DataCompression.Type.ToString & " bars"


            pmError.PexErrorLog.Write(msg)

            'If walk-forward optimization, use the specific # of bars, otherwise use the global BacktestRange bars
            If mWFTradeSymbols IsNot Nothing Then
                ' Walk-forward entries are read at position i, so mWFTradeSymbols must list
                ' symbols in the same order as mTradeSymbols. The range is a bar count back from
                ' the end date.
                theSymbol.Range = New TSEngineWrapper.HistoryRange(Me.mBacktestEndDate, TSEngineWrapper.HistoryRange.RangeType.Bar, CType(mWFTradeSymbols(i).NumberOfBars, Long))
                ' The logged bar count is one less than NumberOfBars.
                PexErrorLog.WriteWFLog("  " & mTradeSymbols(i) & " - " & mBacktestEndDate.ToShortDateString & " " & (mWFTradeSymbols(i).NumberOfBars - 1).ToString & " bars back",
                                       pmDataSetProviders.dspLogCfg.IsEnabledWalkForwardQALogs, Nothing)
            Else
                ' Outside walk-forward runs, every symbol shares the single HistoryRange built
                ' above.
                theSymbol.Range = theHistoryRange
            End If


            'Add any intraday sessions
            If mSessions.ContainsKey(iPriceID) Then
                ' Session names are keyed by price ID; a symbol without an entry gets no session
                ' name.
                theSymbol.SessionName = mSessions(iPriceID)
            End If

            'MES/MCL - For any Micro Futures, set the special MES/MCL price adjustment flags
            SetGroupPriceMinDataStream(iPriceID, 1)

            'Add Reference symbols (Those that are defined in MYPRICELIST and used in this Systemgroup: MUX/MBE/DJB/etc.)
            For j As Integer = 0 To mRefInstCount - 1
                ' Each reference series is scanned for entries matching this trading instrument; a
                ' series with no match adds nothing for it.
                AddReferenceSymbol(iInstID, theSymbol, mRefDataIndex(j))
            Next

            'Add ranking symbol if Ranking is being done on a different timing
            If mRankingPricesDataSeries > 1 Then
                ' The ranking series is above 1 only when InitializeGroupRankingPrices found a
                ' free series. The ranking price slot is indexed here by group price position.
                AddRankingSymbol(theSymbol, mGroupRankingPrices(mTradeInstrumentIdx(i)))
            End If

            ' Reference and ranking symbols are attached to the primary before it is added, so the
            ' engine receives them as one unit.
            theStrategyGroup.AddSecurity(theSymbol)

            'Initialize the ranking per instrument sections for group ranking
            If mRankingEnabled Then
                ' Keyed by the same stream-1 ID that PerformGroupRanking rebuilds from the ranking
                ' results. Dictionary.Add throws if two trading symbols share a price ID.
                mSecurityRank.Add(theSymbol.ID.Value, New TSEngineWrapper.SecurityRanking)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Retrieve an ID to be passed to the TSEngine for trading symbol.
    ''' Each symbol in the TSEngine MUST have a unique ID otherwise
    ''' the System Group will not be initialized.
    ''' </summary>
    ''' <param name="prcID">PriceID</param>
    ''' <param name="dStream">Data Series/Index in PM</param>
    ''' <returns>Unique identifier for the instrument price within the specific System Group</returns>
    ''' <remarks></remarks>
    Public Function SetSymbolID(ByRef prcID As Integer, ByRef dStream As Integer) As Integer
        ' Packs the price ID, group index and stream into one number as 10000 * priceID + 100 *
        ' groupIDX + stream. Price 37, group 2 and stream 4 give 370204. SecurityIDToPriceID
        ' recovers 37 only while 100 * groupIDX + stream stays below 10000.
        Return CType(CType(10000 * prcID + 100 * mGroupIDX + dStream, Integer), Integer)
    End Function

    Public Function SetRankingSymbolID(ByRef prcID As Integer) As Integer
        ' Uses the same packing as SetSymbolID with the ranking series as the stream. Before
        ' InitializeGroupRankingPrices picks a series it is -1, so price 37 in group 2 gives
        ' 370199.
        Return CType(CType(10000 * prcID + 100 * mGroupIDX + mRankingPricesDataSeries, Integer), Integer)
    End Function

    ''' <summary>
    ''' MES/MCL - Set the minmum Data Series used to allow adjusting any symbol by 2 points to trade the MES/MCL from the ES/CL
    ''' </summary>
    ''' <param name="pId"></param>
    ''' <param name="dStream"></param>
    ''' <remarks></remarks>
    Private Sub SetGroupPriceMinDataStream(ByRef pId As Integer, ByRef dStream As Integer)
        ' Keeps the smallest stream per price ID across calls. A price registered as a reference
        ' on stream 3 and then as a primary on stream 1 ends at 1, and a later 5 leaves it at 1.
        If Not mGroupPriceMinDataStream.ContainsKey(pId) Then
            mGroupPriceMinDataStream.Add(pId, dStream)
        Else
            If mGroupPriceMinDataStream(pId) > dStream Then
                mGroupPriceMinDataStream(pId) = dStream
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set the StrategyGroup Properties (specifically Pyramiding, Scaling and Trade Size)
    ''' </summary>
    ''' <param name="iSGID">Current SystemgGroup ID</param>
    ''' <param name="theStrategyGroup">TSEngine Initialization Structure</param>
    ''' <remarks></remarks>
    Private Sub SetStrategyGroupProperties(ByVal iSGID As Integer, ByRef theStrategyGroup As TSEngineWrapper.CStrategyGroup)

        ' Pending Data Wait Option
        theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyPendingDataWaitOption(TSEngineWrapper.PendingDataWaitOptionEnum.PDCO_WaitForUserPosting))

        ' Inside Bar Properties
        If Me.mSettings.LookInsideBarCfg.IsEnabled Then
            ' Only daily, minute, tick and second inside-bar compressions are accepted; any other
            ' value throws ArgumentException and stops the engine setup. Daily uses a count of 1
            ' and ignores Resolution.
            Select Case Me.mSettings.LookInsideBarCfg.Compression
                Case enumCompressionTypes.Daily
                    PexErrorLog.Write("+LookInsideBar ON, Daily")
                    theStrategyGroup.AddProperty(
                        New TSEngineWrapper.PropertyLookInsideBar(
                            New TSEngineWrapper.DataCompressionType(1, TSEngineWrapper.DataCompressionType.enumCompressionType.Daily)))
                Case pmStruct.pmData.enumCompressionTypes.Minute
                    PexErrorLog.Write("+LookInsideBar ON, Minutes: " & Convert.ToString(Me.mSettings.LookInsideBarCfg.Resolution))
                    theStrategyGroup.AddProperty(
                        New TSEngineWrapper.PropertyLookInsideBar(
                            New TSEngineWrapper.DataCompressionType(Me.mSettings.LookInsideBarCfg.Resolution, TSEngineWrapper.DataCompressionType.enumCompressionType.Minute)))
                Case enumCompressionTypes.Tick
                    theStrategyGroup.AddProperty(
                        New TSEngineWrapper.PropertyLookInsideBar(
                            New TSEngineWrapper.DataCompressionType(Me.mSettings.LookInsideBarCfg.Resolution, TSEngineWrapper.DataCompressionType.enumCompressionType.Tick)))
                    PexErrorLog.Write("+LookInsideBar ON, Ticks: " & Convert.ToString(Me.mSettings.LookInsideBarCfg.Resolution))
                Case enumCompressionTypes.Second
                    PexErrorLog.Write("+LookInsideBar ON, Seconds: " & Convert.ToString(Me.mSettings.LookInsideBarCfg.Resolution))
                    theStrategyGroup.AddProperty(
                        New TSEngineWrapper.PropertyLookInsideBar(
                            New TSEngineWrapper.DataCompressionType(Me.mSettings.LookInsideBarCfg.Resolution, TSEngineWrapper.DataCompressionType.enumCompressionType.Second)))
                Case Else
                    Throw New ArgumentException("LookInsideTheBar settings are not valid")
            End Select
        End If

        ' Max Bars
        theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyMaxBarsReference(Me.mBarsRequired))

        ' Position Limit Maximum Shares
        If Me.mSettings.AllowPyramid Then
            'PosLimPyramydType: 0-NoPyramididing, 1-DiffEntrySignal, 2-AnyEntrySignal, MaxOrders>1
            Select Case Me.mSettings.PosLimPyramidType
                ' Type 1 pyramids only on a different entry signal and type 2 on any entry signal,
                ' both up to PosLimMaxOrders. Any other value allows a single position with one
                ' order.
                Case 1
                    theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyPyramiding(TSEngineWrapper.PositionPyramidingMode.DifferentEntrySignal, Me.mSettings.PosLimMaxOrders))
                    PexErrorLog.Write("+PosLimPyramydType ON, DiffEntry, MaxOrders " & Convert.ToString(Me.mSettings.PosLimMaxOrders))
                Case 2
                    theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyPyramiding(TSEngineWrapper.PositionPyramidingMode.AnyEntrySignal, Me.mSettings.PosLimMaxOrders))
                    PexErrorLog.Write("+PosLimPyramydType ON, AnyEntry, MaxOrders " & Convert.ToString(Me.mSettings.PosLimMaxOrders))
                Case Else
                    theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyPyramiding(TSEngineWrapper.PositionPyramidingMode.OnePosition, 1))
            End Select
            PexErrorLog.Write("+PosLimMaxShares set to " & Convert.ToString(Me.mSettings.PosLimMaxSize))
            theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyMaxSharesPerPosition(Me.mSettings.PosLimMaxSize))

        End If

        ' Limit Order Fill Type
        Select Case Me.mSettings.LimitOrderFillType
            ' Each limit-fill choice maps to an engine fill mode. Only the volume-based and
            ' trade-based modes carry a threshold; the two legacy modes pass 0.
            Case pmStruct.pmOrderFillType.Legacy
                PexErrorLog.Write("+LimitOrderFillType (Legacy)")

                theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyOrderAssumptions(TSEngineWrapper.PropertyOrderAssumptions.FillMode.SimulationSettings, 0))
            Case pmStruct.pmOrderFillType.LegacyExceeds
                PexErrorLog.Write("+LimitOrderFillType (LegacyExcess)")
                theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyOrderAssumptions(TSEngineWrapper.PropertyOrderAssumptions.FillMode.Probabilistic, 0))
            Case pmStruct.pmOrderFillType.VolumeBased
                PexErrorLog.Write("+LimitOrderFillType (VolumeBased), LimitOrderFillReqShares " & Convert.ToString(Me.mSettings.LimitOrderFillReqShares))
                theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyOrderAssumptions(TSEngineWrapper.PropertyOrderAssumptions.FillMode.VolumeQualified, Me.mSettings.LimitOrderFillReqShares))
            Case pmStruct.pmOrderFillType.TradeBased
                PexErrorLog.Write("+LimitOrderFillType (TradeBased), LimitOrderFillReqTrades " & Convert.ToString(Me.mSettings.LimitOrderFillReqTrades))
                theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyOrderAssumptions(TSEngineWrapper.PropertyOrderAssumptions.FillMode.TradeQualified, Me.mSettings.LimitOrderFillReqTrades))
            Case Else
                ' An unrecognized fill type is only logged, so no order-assumption property is
                ' added for it.
                PexErrorLog.Write("Error: LimitOrderFillType is not a recognized / supported value: " & Convert.ToString(Me.mSettings.LimitOrderFillType))
        End Select

        ' Market Orders Inside Bar Price
        PexErrorLog.Write("*MarketOrderFillInsideBar = " & Convert.ToString(Me.mSettings.MarketOrderFillInsideBar))
        theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyPriceInsideBar(Me.mSettings.MarketOrderFillInsideBar))

        ' Market Orders Fill amount in Ticks
        PexErrorLog.Write("*MarketOrderFillAmount = " & Convert.ToString(Me.mSettings.MarketOrderFillAmt))
        theStrategyGroup.AddProperty(New TSEngineWrapper.PropertySlippageMarketOrders(Me.mSettings.MarketOrderFillAmt))

        'Intrabar order gen optimization option
        Dim dbConfig As pmDataSetProviders.dspConfig = New pmDataSetProviders.dspConfig
        ' Read from the configuration store on each call rather than cached, so a changed setting
        ' applies to the next group set up.
        Dim bIBOO As Boolean = Convert.ToBoolean(dbConfig.GetInfoValue("IntraBarOptimization"))
        PexErrorLog.Write("*IntrabarOrderGenOptimization = " & Convert.ToString(bIBOO))
        theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyIntrabarOrderGenOptimization(bIBOO))

        ' Commissions
        If Me.mSettings.Commission.CommissionMethod = pmStruct.pmData.enumCommissionMethod.CommPerTrade Then
            ' Only CommPerTrade maps to a per-order engine cost. Every other method is sent as a
            ' per-share cost of Amount, while the percent-based methods are computed only by
            ' CommissionOneSide.
            PexErrorLog.Write("+Commission (PerTrade) = " & Convert.ToString(Me.mSettings.Commission.Amount))
            theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyCommission(
                New TSEngineWrapper.Commission(TSEngineWrapper.Commission.CalculationMode.CostModelPerOrder, Me.mSettings.Commission.Amount)))
        Else
            PexErrorLog.Write("+Commission (PerShare) = " & Convert.ToString(Me.mSettings.Commission.Amount))
            theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyCommission(
                New TSEngineWrapper.Commission(TSEngineWrapper.Commission.CalculationMode.CostModelPerShare, Me.mSettings.Commission.Amount)))
        End If

        ' Slippage
        If Me.mSettings.Slippage.IsPerTrade Then
            ' Uses the same per-order or per-share split that SlippageAmount applies to equities
            ' and futures; the FX scaling by minimum move exists only in SlippageAmount.
            PexErrorLog.Write("+Slippage (PerTrade) = " & Convert.ToString(Me.mSettings.Slippage.Amount))
            theStrategyGroup.AddProperty(New TSEngineWrapper.PropertySlippage(New TSEngineWrapper.Slippage(TSEngineWrapper.Slippage.eSlippageCalcMode.CostModelPerOrder, Me.mSettings.Slippage.Amount)))
        Else
            PexErrorLog.Write("+Slippage (PerShare) = " & Convert.ToString(Me.mSettings.Slippage.Amount))
            theStrategyGroup.AddProperty(New TSEngineWrapper.PropertySlippage(New TSEngineWrapper.Slippage(TSEngineWrapper.Slippage.eSlippageCalcMode.CostModelPerShare, Me.mSettings.Slippage.Amount)))
        End If

        ' Position Limits
        PexErrorLog.Write("+PosLimMaxShares = " & Convert.ToString(Me.mSettings.PosLimMaxSize))
        ' Added for every group, whether or not pyramiding is allowed.
        theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyMaxSharesPerPosition(Me.mSettings.PosLimMaxSize))

        ' Fixed or Calculated Trade Size
        If Me.mSettings.TradeSize.IsFixed Then
            PexErrorLog.Write("+TradeSize (Fixed) = " & Convert.ToString(Me.mSettings.TradeSize.Quantity))
            theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyTradeSizeFixed(Me.mSettings.TradeSize.Quantity))
        Else
            PexErrorLog.Write("+TradeSize (DollarsPerUnit) = " & Convert.ToString(Me.mSettings.TradeSize.QuantityDollars) & ", RoundDownTo " & Convert.ToString(Me.mSettings.TradeSize.RoundDownTo) & ", MinQty " & Convert.ToString(Me.mSettings.TradeSize.MinQuantity))
            ' QuantityDollars is converted to Int32 for the engine, while MinQuantity and
            ' RoundDownTo pass through as they are.
            theStrategyGroup.AddProperty(New TSEngineWrapper.PropertyTradeSizeDollarsPerTrade(Convert.ToInt32(Me.mSettings.TradeSize.QuantityDollars), Me.mSettings.TradeSize.MinQuantity, Me.mSettings.TradeSize.RoundDownTo))
        End If
    End Sub

    ''' <summary>
    ''' Included Reference instruments for particular trading instrument in the strategy group
    ''' </summary>
    ''' <param name="iTradingInstID">Instrument iTradingInstanceID to search for the input trading instrument</param>
    ''' <param name="thePrimarySymbol">Security object to contain the reference instrument</param>
    ''' <param name="refseries">Reference instrument series</param>
    ''' <remarks></remarks>
    Private Sub AddReferenceSymbol(ByRef iTradingInstID As Integer,
                                   ByRef thePrimarySymbol As TSEngineWrapper.CSecurity,
                                   ByRef refseries As SystemGroupReferenceSeries)
        Dim ARefSym As pcPrice
        ' A series can list several trading instruments. Each matching entry adds one reference
        ' security, so a trading instrument listed twice in the same series gets two.
        For j As Integer = 0 To refseries.TradingInstrumentID.Length - 1
            If iTradingInstID = refseries.TradingInstrumentID(j) Then
                ' PriceID in a reference series is a 1-based position in mGroupPrices, not a
                ' database price ID: PriceID 3 selects mGroupPrices(2).
                ARefSym = Me.mGroupPrices(refseries.PriceID(j) - 1)

                pmError.PexErrorLog.Write("   Reference Symbol for data " & refseries.DataIndex.ToString & " for " & thePrimarySymbol.Name & ": " & refseries.PriceID(j).ToString & ", " & ARefSym.Instrument.Symbol)

                Dim theSymbol As New TSEngineWrapper.CSecurity
                Dim iSecurityID As Integer
                ' The ID uses the referenced price's real price ID with the series' DataIndex as
                ' the stream: price 12 in group 2 on data 3 gives 120203.
                iSecurityID = SetSymbolID(ARefSym.PriceID, refseries.DataIndex)
                theSymbol.ID = New TSEngineWrapper.SecurityID(iSecurityID)
                theSymbol.Name = ARefSym.Instrument.Symbol

                'Reference security inherits the primary DataCompressionType 
                'and HistoryRange parameter: overriding the compression only
                'if indicated (Me.SystemGroupReferenceSeries.OverrideDefaultInterval).
                theSymbol.Range = thePrimarySymbol.Range

                'Set the DataCompressionType
                theSymbol.DataCompression = thePrimarySymbol.DataCompression

                'MES/MCL - For any Micro Futures, set the special MES/MCL price adjustment flags
                SetGroupPriceMinDataStream(ARefSym.PriceID, refseries.DataIndex)

                'Check to see if this reference series is overriding the default compression and interval
                If refseries.OverrideDefaultInterval Then
                    Dim theDataCompression As TSEngineWrapper.DataCompressionType = Nothing
                    ' An override builds a fresh compression from this entry's CompressionID.
                    ' Count is 1 unless that compression is minute or second, in which case it
                    ' takes the entry's Minutes.
                    theDataCompression = New TSEngineWrapper.DataCompressionType(1, TSEngineWrapper.DataCompressionType.ConvertFromPM(refseries.CompressionID(j)))
                    If refseries.CompressionID(j) = pmStruct.pmData.enumCompressionTypes.Minute Or
                        refseries.CompressionID(j) = pmStruct.pmData.enumCompressionTypes.Second Then
                        theDataCompression.Count = refseries.Minutes(j)
                    End If
                    theSymbol.DataCompression = theDataCompression
                End If

                ' Attached under the primary security rather than added to the strategy group
                ' directly.
                thePrimarySymbol.AddReferenceSymbol(theSymbol)

            End If
        Next
    End Sub

    Private Sub AddRankingSymbol(ByRef thePrimarySymbol As TSEngineWrapper.CSecurity, ByRef prc As pcPrice)
        ' Nothing means no price record was found at the ranking compression, so this trading
        ' symbol gets no ranking feed.
        If prc Is Nothing Then Exit Sub

        Dim theSymbol As New TSEngineWrapper.CSecurity

        'Add Ranking symbol
        Dim AlteredID As Integer = SetSymbolID(prc.PriceID, mRankingPricesDataSeries)
        ' The ranking feed has its own stream, so its ID differs from the primary's only in the
        ' last two digits: price 37 in group 2 on series 4 gives 370204, against 370201 for the
        ' primary.
        theSymbol.ID = New TSEngineWrapper.SecurityID(AlteredID)
        theSymbol.Name = prc.Instrument.Symbol

        'Ranking security inherits the primary HistoryRange parameter
        theSymbol.Range = thePrimarySymbol.Range

        'MES/MCL - For any Micro Futures, set the special MES/MCL price adjustment flags
        SetGroupPriceMinDataStream(prc.PriceID, mRankingPricesDataSeries)

        'Set the DataCompressionType
        Dim theDataCompression As TSEngineWrapper.DataCompressionType = Nothing
        ' Only a minute ranking compression sets a bar count; every other compression, including
        ' seconds, keeps Count 1.
        theDataCompression = New TSEngineWrapper.DataCompressionType(1, TSEngineWrapper.DataCompressionType.ConvertFromPM(mRankStrategy.CalcCompression))
        If mRankStrategy.CalcCompression = enumCompressionTypes.Minute Then
            theDataCompression.Count = mRankStrategy.CalcMinuteBars
        End If
        theSymbol.DataCompression = theDataCompression

        pmError.PexErrorLog.Write(" Ranking Symbol: " & AlteredID.ToString & ", " & prc.Instrument.Symbol & ", " & theSymbol.DataCompression.Type.ToString & ", " & theSymbol.DataCompression.Count.ToString)

        ' Attached to the primary like a reference symbol, sharing the primary's history range set
        ' above.
        thePrimarySymbol.AddReferenceSymbol(theSymbol)
    End Sub


    ''' <summary>
    ''' Order fill Type (TSE enumeration) for reversal orders cancelled due to portfolio stop used to force the cancellation of the associated reversal exit order
    ''' </summary>
    ''' <param name="theData">Order data</param>
    ''' <returns>true if the associated exit was cancelled (+ syncs positions)</returns>
    ''' <remarks></remarks>
    Public Function tsPreNewOrder(ByRef theData As TSEngineWrapper.CTradeOrderEvent) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.tsPreNewOrder
        ' Returns True when the order was cancelled or its quantity changed. It returns False when
        ' the order passes unchanged or money management raised an error. Exit orders other than
        ' open reversals pass straight through and return False.
        Dim bOrderQtyUpdated As Boolean = False

        ' During walk-forward warm-up every order, entry or exit, is cancelled before any price
        ' lookup and without a report record.
        If mPortfolio.BlockSignalsForWFInitialization Then
            'Blocking signals (as these are old orders) - cancel and return
            'Cancel even entries
            theData.Cancelled = True
            Return True
        End If
        ' The price is found by decoding the price ID from the security ID. An unknown price ID
        ' gives Nothing, which aborts with InternalExecutionError.
        Dim dPrice As pcPrice = PriceIDPrices(SecurityIDToPriceID(theData.SecurityID))
        If dPrice Is Nothing Then
            PexErrorLog.Write("PreNewOrder - ERROR: Trade Cannot Be Placed - Price object is missing for SecurityID = " & Convert.ToString(theData.SecurityID))
            Throw New pmError.Exceptions.InternalExecutionError(pmResources.Properties.Resources.ERROR_PRICE_OBJECT_MISSING)
        End If

        'this is a temporary location to save the orderfill type
        mPreNewOrderFillType = theData.OrderFillType

        'logging here
        Dim theFields As List(Of String)
        ' The row layout matches the header written by InitializeTSEngine, plus the entry signal
        ' ID and name.
        If dspLogCfg.DebugLogsEnabled Then
            'Record all order details and new order transaction log entry?
            theFields = New List(Of String)
            theFields.Clear()
            theFields.Add("PreNewOrder")
            theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
            theFields.Add(theData.BarStartTime.ToString("HHmm"))
            theFields.Add(theData.SecurityID.ToString)
            theFields.Add(dPrice.Instrument.Symbol)
            theFields.Add(theData.RequestedQty.ToString)
            theFields.Add(theData.TargetPrice.ToString)
            theFields.Add(theData.Quantity.ToString)
            theFields.Add(theData.AveragePrice.ToString)
            If theData.IsEntryOrder Then
                theFields.Add("Entry")
            Else
                theFields.Add("Exit")
            End If
            If theData.IsLongOrder Then
                theFields.Add("Long")
            Else
                theFields.Add("Short")
            End If
            theFields.Add(theData.SignalName)
            theFields.Add(theData.IsCancellable.ToString)
            theFields.Add(theData.IsPriceEditable.ToString)
            theFields.Add(theData.IsQtyEditable.ToString)
            theFields.Add(theData.OrderFillTime.ToString("MM/dd/yyyy"))
            theFields.Add(theData.OrderFillTime.ToString("HHmm"))
            theFields.Add(theData.OrderFillType.ToString)
            theFields.Add(theData.OrderDirection.ToString)
            theFields.Add(theData.EntrySignalID.ToString)
            theFields.Add(theData.EntrySignalName.ToString)
            PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
        End If

        'Entry order checks
        'Cancel before doing anything further (money management, etc...)
        If theData.IsEntryOrder Then

            ' Set when an open-reversal exit is cancelled further down. The next entry order
            ' reaching this check, on any instrument of the group, is cancelled and the flag is
            ' cleared, so the entry half of the reversal is dropped along with its exit.
            If mReversalCancelled = True Then
                'Cancel the entry for a reversal exit that was cancelled
                'Record all order details and new order transaction log entry?
                If dspLogCfg.DebugLogsEnabled Then
                    theFields = New List(Of String)
                    theFields.Clear()
                    theFields.Add("PreNewOrder")
                    theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                    theFields.Add(theData.BarStartTime.ToString("HHmm"))
                    theFields.Add(theData.SecurityID.ToString)
                    theFields.Add(dPrice.Instrument.Symbol)
                    theFields.Add("********* Cancelled due to Reversal Exit being cancelled")
                    PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                End If

                theData.Cancelled = True
                mReversalCancelled = False
                'Added to report
                mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "Cancelled", theData.BarStartTime, mPortfolio))
                'Don't all the other new order tests
                Return True
            End If

            ' While the portfolio stop is active, every new entry is cancelled, traced and
            ' reported as cancelled, and no further checks run.
            If mPortfolio.PortfolioStopTradingBlocked Then
                'Generates Entry order cancellation to be removed from reports
                mPortfolio.AddTraceLog(mPortfolio.CurrentBar, 0, pmStruct.pmData.enumTraceLogType.meLogPS, dPrice.Instrument.Symbol & " Entry Order Cancelled")
                'Record all order details and new order transaction log entry?
                If dspLogCfg.DebugLogsEnabled Then
                    theFields = New List(Of String)
                    theFields.Clear()
                    theFields.Add("PreNewOrder")
                    theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                    theFields.Add(theData.BarStartTime.ToString("HHmm"))
                    theFields.Add(theData.SecurityID.ToString)
                    theFields.Add(dPrice.Instrument.Symbol)
                    theFields.Add("********* Cancelled due to Portfolio Stop")
                    PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                End If

                theData.Cancelled = True
                'Added to report
                mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "Cancelled", theData.BarStartTime, mPortfolio))
                'Don't all the other new order tests
                Return True

            ElseIf Not (mRanking Is Nothing) AndAlso
                (Not mRankBlockedInstruments Is Nothing AndAlso
                mRankBlockedInstruments.Contains(dPrice.InstrumentID)) Then
                'Record all order details and new order transaction log entry?
                If dspLogCfg.DebugLogsEnabled Then
                    theFields = New List(Of String)
                    theFields.Clear()
                    theFields.Add("PreNewOrder")
                    theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                    theFields.Add(theData.BarStartTime.ToString("HHmm"))
                    theFields.Add(theData.SecurityID.ToString)
                    theFields.Add(dPrice.Instrument.Symbol)
                    theFields.Add("********* Cancelled due to Ranking Position")
                    PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                End If

                ' Ranking blocks apply only after BacktestInitiated has created mRanking and
                ' PerformGroupRanking has supplied a blocked list containing this instrument.
                theData.Cancelled = True
                'Added to report
                mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "Cancelled", theData.BarStartTime, mPortfolio))
                'Don't all the other new order tests
                Return True

            End If

            ' *** Money Management Checks *** 
            '  Make sure we have the fill bar open price set (they MM might use open price)
            '  Process money management for this strategy group, set number of contracts
            If Not (mMoneyManagement Is Nothing) AndAlso Not (dPrice Is Nothing) Then
                ' Runs only when ConstructMoneyManagement produced a money manager; the result can
                ' cancel the entry, resize it or leave it as it is.
                Dim mmr As New exMMResultRecord
                Try
                    mmr = Me.mMoneyManagement.ApplyMoneyManagement(Me, dPrice, theData)
                Catch ex As Exception
                    ' If any errors pop up, stop exec and return error message
                    mPortfolio.StopExecutionWithError(ex.Message)
                    ' The run is stopped and False is returned without cancelling the order or
                    ' writing a report record.
                    Return False
                End Try
                ' CInt rounds a fractional contract count to the nearest whole number, with halves
                ' going to the even neighbour: 2.5 gives 2 and 3.5 gives 4.
                Dim MMContracts As Integer = CInt(mmr.MMContracts)
                ' Zero or negative contracts cancel the entry, and the money manager's info text
                ' goes to the trace log.
                If MMContracts <= 0 Then
                    'Generates Entry order cancellation to be removed from reports
                    mPortfolio.AddTraceLog(mPortfolio.CurrentBar, 0, pmStruct.pmData.enumTraceLogType.meLogMM, dPrice.Instrument.Symbol & " = " & mmr.MMInfo)
                    'Record all order details and new order transaction log entry?
                    If dspLogCfg.DebugLogsEnabled Then
                        theFields = New List(Of String)
                        theFields.Clear()
                        theFields.Add("PreNewOrder")
                        theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                        theFields.Add(theData.BarStartTime.ToString("HHmm"))
                        theFields.Add(theData.SecurityID.ToString)
                        theFields.Add(dPrice.Instrument.Symbol)
                        theFields.Add("********* Cancelled due to Money Management - " & mmr.MMInfo)
                        PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                    End If

                    theData.Cancelled = True
                    'Added to report
                    mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "Cancelled", theData.BarStartTime, mPortfolio))
                    'Don't all the other new order tests
                    Return True

                ElseIf MMContracts <> theData.RequestedQty Then
                    If dspLogCfg.DebugLogsEnabled Then
                        theFields = New List(Of String)
                        theFields.Clear()
                        theFields.Add("PreNewOrder")
                        theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                        theFields.Add(theData.BarStartTime.ToString("HHmm"))
                        theFields.Add(theData.SecurityID.ToString)
                        theFields.Add(dPrice.Instrument.Symbol)
                        theFields.Add("Order Quantity changed from " & theData.RequestedQty.ToString & " to " & MMContracts.ToString & " due to MoneyManagement: " & mmr.MMInfo)
                        PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                    End If

                    ' The resized quantity is written into the order itself, so the constraint
                    ' checks below see the new size.
                    theData.RequestedQty = MMContracts

                    bOrderQtyUpdated = True

                Else
                    If dspLogCfg.DebugLogsEnabled Then
                        theFields = New List(Of String)
                        theFields.Clear()
                        theFields.Add("PreNewOrder")
                        theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                        theFields.Add(theData.BarStartTime.ToString("HHmm"))
                        theFields.Add(theData.SecurityID.ToString)
                        theFields.Add(dPrice.Instrument.Symbol)
                        theFields.Add("Order Quantity was not changed from " & theData.RequestedQty.ToString & " due to MoneyManagement: " & mmr.MMInfo)
                        PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                    End If
                End If
            End If

            ' *** Check Constraints *** 
            ' Check if any constraints are violated
            ' (do only after MoneyManagement checks, because MoneyManagement may change order quantity)
            If Not (mPortfolio.Constraints Is Nothing) AndAlso Not (dPrice Is Nothing) Then
                Dim theReason As String
                ' The loop does not stop at the first violation; each violating constraint adds
                ' its own log row and its own cancelled report record.
                For Each AConstraint As pcConstraint In mPortfolio.Constraints
                    Try
                        ' StopTrading constraints are not evaluated per order here.
                        If AConstraint.Type <> enumConstraintType.StopTrading Then
                            theReason = ""
                            If AConstraint.CheckConstraint(Me.mPortfolio.CurrentBar, Me, dPrice, theData, theReason) Then
                                'Cancel proposed position
                                'Generates Entry order cancellation to be removed from reports
                                'Record all order details and new order transaction log entry?
                                If dspLogCfg.DebugLogsEnabled Then
                                    theFields = New List(Of String)
                                    theFields.Clear()
                                    theFields.Add("PreNewOrder")
                                    theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                                    theFields.Add(theData.BarStartTime.ToString("HHmm"))
                                    theFields.Add(theData.SecurityID.ToString)
                                    theFields.Add(dPrice.Instrument.Symbol)
                                    theFields.Add("********* Cancelled due to Constraint Violation - " & theReason)
                                    PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                                End If

                                theData.Cancelled = True
                                'Added to report
                                mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "Cancelled", theData.BarStartTime, mPortfolio))
                                ' Marks the result True so the caller learns the order was
                                ' altered.
                                bOrderQtyUpdated = True
                            End If
                        End If
                    Catch ex As Exception
                        PexErrorLog.Write("Error in AddPosition - CheckConstraints: " & ex.Message)
                        ' Logged, then rethrown with Throw, which keeps the original exception and
                        ' stack trace.
                        Throw
                    End Try
                Next AConstraint
            End If

        Else 'exit order checks

            ' Only open-reversal exits are checked on the exit side; cancelling one sets
            ' mReversalCancelled so the paired entry is dropped as well.
            If theData.OrderFillType = TSEngineWrapper.OrderFillTypeEnum.OrderOnOpenReversal Then
                'early exit orders- for reversals that need to be cancelled if the portfolio stop kicked in

                If mPortfolio.PortfolioStopTradingBlocked Then
                    'Generates Entry order cancellation to be removed from reports
                    mPortfolio.AddTraceLog(mPortfolio.CurrentBar, 0, pmStruct.pmData.enumTraceLogType.meLogPS, dPrice.Instrument.Symbol & " Reversal Order Cancelled")
                    'Record all order details and new order transaction log entry?
                    If dspLogCfg.DebugLogsEnabled Then
                        theFields = New List(Of String)
                        theFields.Clear()
                        theFields.Add("PreNewOrder")
                        theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                        theFields.Add(theData.BarStartTime.ToString("HHmm"))
                        theFields.Add(theData.SecurityID.ToString)
                        theFields.Add(dPrice.Instrument.Symbol)
                        theFields.Add("********* Cancelled due to Portfolio Stop")
                        PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                    End If

                    theData.Cancelled = True
                    'Notify the Entry logic that this reversal was cancelled
                    mReversalCancelled = True
                    'Added to report
                    mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "Cancelled", theData.BarStartTime, mPortfolio))
                    'Don't all the other new order tests
                    Return True

                ElseIf Not (mRanking Is Nothing) AndAlso
                    (Not mRankBlockedInstruments Is Nothing AndAlso
                    mRankBlockedInstruments.Contains(dPrice.InstrumentID)) Then
                    'Record all order details and new order transaction log entry?
                    If dspLogCfg.DebugLogsEnabled Then
                        theFields = New List(Of String)
                        theFields.Clear()
                        theFields.Add("PreNewOrder")
                        theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                        theFields.Add(theData.BarStartTime.ToString("HHmm"))
                        theFields.Add(theData.SecurityID.ToString)
                        theFields.Add(dPrice.Instrument.Symbol)
                        theFields.Add("********* Cancelled due to Ranking Position")
                        PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                    End If

                    theData.Cancelled = True
                    'Notify the Entry logic that this reversal was cancelled
                    mReversalCancelled = True
                    'Added to report
                    mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "Cancelled", theData.BarStartTime, mPortfolio))
                    'Don't all the other new order tests
                    Return True

                End If

                ' *** Money Management Checks *** 
                '  Make sure we have the fill bar open price set (they MM might use open price)
                '  Process money management for this strategy group, set number of contracts
                If Not (mMoneyManagement Is Nothing) AndAlso Not (dPrice Is Nothing) Then
                    ' For a reversal exit, money management is used only to decide on
                    ' cancellation; this method does not write its contract count back into the
                    ' order.
                    Dim mmr As New exMMResultRecord
                    Try
                        mmr = Me.mMoneyManagement.ApplyMoneyManagement(Me, dPrice, theData)
                    Catch ex As Exception
                        ' If any errors pop up, stop exec and return error message
                        mPortfolio.StopExecutionWithError(ex.Message)
                        Return False
                    End Try
                    Dim MMContracts As Integer = CInt(mmr.MMContracts)
                    ' Only exactly zero cancels the reversal here; a negative count lets it pass,
                    ' unlike on the entry side.
                    If MMContracts = 0 Then
                        'Generates Entry order cancellation to be removed from reports
                        mPortfolio.AddTraceLog(mPortfolio.CurrentBar, 0, pmStruct.pmData.enumTraceLogType.meLogMM, dPrice.Instrument.Symbol & " Reversal Cancelled = " & mmr.MMInfo)
                        'Record all order details and new order transaction log entry?
                        If dspLogCfg.DebugLogsEnabled Then
                            theFields = New List(Of String)
                            theFields.Clear()
                            theFields.Add("PreNewOrder")
                            theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                            theFields.Add(theData.BarStartTime.ToString("HHmm"))
                            theFields.Add(theData.SecurityID.ToString)
                            theFields.Add(dPrice.Instrument.Symbol)
                            theFields.Add("********* Cancelled due to Money Management - " & mmr.MMInfo)
                            PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                        End If

                        theData.Cancelled = True
                        'Notify the reversal entry logic that this was cancelled
                        mReversalCancelled = True

                        'Added to report
                        mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "Cancelled", theData.BarStartTime, mPortfolio))
                        'Don't all the other new order tests
                        Return True

                    End If
                End If

                ' *** Check Constraints *** 
                ' Check if any constraints are violated
                ' (do only after MoneyManagement checks, because MoneyManagement may change order quantity)
                If Not (mPortfolio.Constraints Is Nothing) AndAlso Not (dPrice Is Nothing) Then
                    Dim theReason As String
                    For Each AConstraint As pcConstraint In mPortfolio.Constraints
                        Try
                            If AConstraint.Type <> enumConstraintType.StopTrading Then
                                theReason = ""
                                If AConstraint.CheckConstraint(Me.mPortfolio.CurrentBar, Me, dPrice, theData, theReason) Then
                                    'Cancel proposed position
                                    'Generates Entry order cancellation to be removed from reports
                                    'Record all order details and new order transaction log entry?
                                    If dspLogCfg.DebugLogsEnabled Then
                                        theFields = New List(Of String)
                                        theFields.Clear()
                                        theFields.Add("PreNewOrder")
                                        theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
                                        theFields.Add(theData.BarStartTime.ToString("HHmm"))
                                        theFields.Add(theData.SecurityID.ToString)
                                        theFields.Add(dPrice.Instrument.Symbol)
                                        theFields.Add("********* Cancelled due to Constraint Violation - " & theReason)
                                        PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
                                    End If

                                    ' Each violation here also marks the reversal, so the
                                    ' following entry order is cancelled too.
                                    theData.Cancelled = True
                                    'Notify the reversal entry logic that this was cancelled
                                    mReversalCancelled = True

                                    'NOTE: we are potentially cancelling order 
                                    '      which has already been changed before on reversal conversion

                                    bOrderQtyUpdated = True
                                    'Added to report
                                    mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "Cancelled", theData.BarStartTime, mPortfolio))
                                End If
                            End If
                        Catch ex As Exception
                            PexErrorLog.Write("Error in AddPosition - CheckConstraints: " & ex.Message)
                            Throw
                        End Try
                    Next AConstraint
                End If

            End If

        End If

        ' False for exits that are not open reversals and for orders that passed every check
        ' unchanged.
        Return bOrderQtyUpdated
    End Function

    ''' <summary>
    ''' Only writes a debug row and never changes the order; a missing price leaves the symbol empty
    ''' instead of raising an error.
    ''' </summary>
    Public Function tsPreFillOrder(ByRef theData As TSEngineWrapper.CTradeOrderEvent) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.tsPreFillOrder
        If dspLogCfg.DebugLogsEnabled Then
            Dim theFields As New List(Of String)
            Dim sSymbol As String = ""
            Dim dPrice As pcPrice = PriceIDPrices(SecurityIDToPriceID(theData.SecurityID))
            If Not dPrice Is Nothing Then
                sSymbol = dPrice.Instrument.Symbol
            End If

            'Record all order details and new order transaction log entry?
            theFields.Clear()
            theFields.Add("PreFill Order")
            theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
            theFields.Add(theData.BarStartTime.ToString("HHmm"))
            theFields.Add(theData.SecurityID.ToString)
            theFields.Add(sSymbol)
            theFields.Add(theData.RequestedQty.ToString)
            theFields.Add(theData.TargetPrice.ToString)
            theFields.Add(theData.Quantity.ToString)
            theFields.Add(theData.AveragePrice.ToString)
            If theData.IsEntryOrder Then
                theFields.Add("Entry")
            Else
                theFields.Add("Exit")
            End If
            If theData.IsLongOrder Then
                theFields.Add("Long")
            Else
                theFields.Add("Short")
            End If
            theFields.Add(theData.SignalName)
            theFields.Add(theData.IsCancellable.ToString)
            theFields.Add(theData.IsPriceEditable.ToString)
            theFields.Add(theData.IsQtyEditable.ToString)
            theFields.Add(theData.OrderFillTime.ToString("MM/dd/yyyy"))
            theFields.Add(theData.OrderFillTime.ToString("HHmm"))
            theFields.Add(theData.OrderFillType.ToString)
            theFields.Add(theData.OrderDirection.ToString)
            theFields.Add(theData.EntrySignalID.ToString)
            theFields.Add(theData.EntrySignalName.ToString)
            PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
        End If

        ' Returns False in every case, and the order is left unaltered.
        Return False
    End Function

    ''' <summary>
    ''' Records an order the engine accepted as New in the portfolio's order report.
    ''' </summary>
    Public Function tsNewOrder(ByRef theData As TSEngineWrapper.CTradeOrderEvent) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.tsNewOrder

        Dim dPrice As pcPrice = PriceIDPrices(SecurityIDToPriceID(theData.SecurityID))
        ' Unlike tsPreFillOrder, a missing price is treated as an error here.
        If dPrice Is Nothing Then
            Throw New System.Exception(pmResources.Properties.Resources.ERROR_PRICE_OBJECT_MISSING)
        End If

        ' Restores the fill type saved by tsPreNewOrder. The field holds whatever the latest
        ' tsPreNewOrder call captured, so it matches this order only if that call was for this
        ' same order.
        theData.OrderFillType = mPreNewOrderFillType

        'Record all order details and new order transaction log entry?
        If dspLogCfg.DebugLogsEnabled Then
            Dim theFields As New List(Of String)
            theFields.Clear()
            theFields.Add("NewOrder")
            theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
            theFields.Add(theData.BarStartTime.ToString("HHmm"))
            theFields.Add(theData.SecurityID.ToString)
            theFields.Add(dPrice.Instrument.Symbol)
            theFields.Add(theData.RequestedQty.ToString)
            theFields.Add(theData.TargetPrice.ToString)
            theFields.Add(theData.Quantity.ToString)
            theFields.Add(theData.AveragePrice.ToString)
            If theData.IsEntryOrder Then
                theFields.Add("Entry")
            Else
                theFields.Add("Exit")
            End If
            If theData.IsLongOrder Then
                theFields.Add("Long")
            Else
                theFields.Add("Short")
            End If
            theFields.Add(theData.SignalName)
            theFields.Add(theData.IsCancellable.ToString)
            theFields.Add(theData.IsPriceEditable.ToString)
            theFields.Add(theData.IsQtyEditable.ToString)
            theFields.Add(theData.OrderFillTime.ToString("MM/dd/yyyy"))
            theFields.Add(theData.OrderFillTime.ToString("HHmm"))
            theFields.Add(theData.OrderFillType.ToString)
            theFields.Add(theData.OrderDirection.ToString)
            theFields.Add(theData.EntrySignalID.ToString)
            theFields.Add(theData.EntrySignalName.ToString)
            PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
        End If

        'Added to report + create entry order record

        mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "New", theData.BarStartTime, mPortfolio))
        Return False
    End Function

    ''' <summary>
    ''' Turns each engine fill into a position change in the portfolio and adds an Executed report
    ''' record.
    ''' </summary>
    Public Function tsOrderFilled(ByRef theData As TSEngineWrapper.CTradeOrderEvent) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.tsOrderFilled
        Dim dPrice As pcPrice = PriceIDPrices(SecurityIDToPriceID(theData.SecurityID))
        If dPrice Is Nothing Then
            Throw New System.Exception(pmResources.Properties.Resources.ERROR_PRICE_OBJECT_MISSING)
        End If

        'Record all order details and new order transaction log entry?
        If dspLogCfg.DebugLogsEnabled Then
            Dim theFields As New List(Of String)
            theFields.Clear()
            theFields.Add("OrderFilled")
            theFields.Add(theData.BarStartTime.ToString("MM/dd/yyyy"))
            theFields.Add(theData.BarStartTime.ToString("HHmm"))
            theFields.Add(theData.SecurityID.ToString)
            theFields.Add(dPrice.Instrument.Symbol)
            theFields.Add(theData.RequestedQty.ToString)
            theFields.Add(theData.TargetPrice.ToString)
            theFields.Add(theData.Quantity.ToString)
            theFields.Add(theData.AveragePrice.ToString)
            If theData.IsEntryOrder Then
                theFields.Add("Entry")
            Else
                theFields.Add("Exit")
            End If
            If theData.IsLongOrder Then
                theFields.Add("Long")
            Else
                theFields.Add("Short")
            End If
            theFields.Add(theData.SignalName)
            theFields.Add(theData.IsCancellable.ToString)
            theFields.Add(theData.IsPriceEditable.ToString)
            theFields.Add(theData.IsQtyEditable.ToString)
            theFields.Add(theData.OrderFillTime.ToString("MM/dd/yyyy"))
            theFields.Add(theData.OrderFillTime.ToString("HHmm"))
            theFields.Add(theData.OrderFillType.ToString)
            theFields.Add(theData.OrderDirection.ToString)
            theFields.Add(theData.EntrySignalID.ToString)
            theFields.Add(theData.EntrySignalName.ToString)
            PexErrorLog.WriteTabbedData(theFields, "EventList.txt")
        End If

        'Process order fill
        If theData.IsEntryOrder Then
            'Entry Logic
            mPortfolio.Positions.AddPosition(Me, dPrice, theData, False)
        Else
            ' Every non-entry fill goes through ClosePosition, including reversal exits.
            mPortfolio.Positions.ClosePosition(Me, dPrice, theData)
        End If

        'Added to report
        mPortfolio.ReportOrders.Add(New pcPortfolio.OrderReportRecord(Me, dPrice, theData, "Executed", theData.BarStartTime, mPortfolio))
        Return False
    End Function

    Public Function SecurityIDToPriceID(ByRef secID As UInteger) As Integer
        ' Drops the group and stream digits: 370201 / 10000 = 37.0201, which floors to 37.
        Return CInt(Math.Floor((secID / 10000.0)))
    End Function

    Public Function SecurityIDToPrice(ByRef secID As UInteger) As pcPrice
        Dim iPriceID As Integer = SecurityIDToPriceID(secID)
        ' Returns Nothing when no group price has that price ID.
        Return PriceIDPrices(iPriceID)
    End Function

    Public Function SecurityIDToSymbol(ByRef secID As UInteger) As String
        Dim iPriceID As Integer = SecurityIDToPriceID(secID)
        ' Throws NullReferenceException for an unknown price ID, because the lookup then returns
        ' Nothing.
        Return PriceIDPrices(iPriceID).Instrument.Symbol
    End Function

    Public ReadOnly Property LastGroupBarDate() As Date
        Get
            Return mLastGroupBarDate
        End Get
    End Property

    Public Property Sessions() As Dictionary(Of Integer, String)
        Get
            Return mSessions
        End Get
        Set(ByVal Value As Dictionary(Of Integer, String))
            mSessions = Value
        End Set
    End Property

    Public ReadOnly Property LookInsideBarEnabled() As Boolean
        Get
            Return Me.mSettings.LookInsideBarCfg.IsEnabled
        End Get
    End Property

    Public ReadOnly Property PortfolioObjectsEnabled() As Boolean
        Get
            Return Me.mSettings.EnablePortfolioObjects
        End Get
    End Property

    Public ReadOnly Property Settings() As pcStrategyGroupProperties
        Get
            Return mSettings
        End Get
    End Property

    Public ReadOnly Property GroupUID() As UInteger
        Get
            ' Convert.ToUInt32 throws OverflowException for a negative group ID.
            Return Convert.ToUInt32(Me.GroupID)
        End Get
    End Property

    Public ReadOnly Property GroupID() As Integer
        Get
            Return mSettings.ID
        End Get
    End Property

    Public ReadOnly Property GroupIDX() As Integer
        Get
            Return mGroupIDX
        End Get
    End Property

    Public ReadOnly Property Portfolio() As pcPortfolio
        Get
            Return mPortfolio
        End Get
    End Property

    Public ReadOnly Property Prices() As pcPrice()
        Get
            Return mGroupPrices
        End Get
    End Property

    Public Function InstrumentPrices(ByVal instID As Integer) As pcPrice
        For i As Integer = 0 To mTradeInstrumentIDs.Length - 1
            ' Searches only the trading instruments and returns the first match; an instrument
            ' that is not in the trading set gives Nothing.
            If mTradeInstrumentIDs(i) = instID Then Return mGroupPrices(mTradeInstrumentIdx(i))
        Next
        Return Nothing
    End Function

    Public Function PriceIDPrices(ByVal pID As Integer) As pcPrice
        For i As Integer = 0 To mGroupPrices.Length - 1
            ' Linear search over all group prices, trading and reference alike, returning the
            ' first price with that ID; it throws if no price was ever added.
            If mGroupPrices(i).PriceID = pID Then Return mGroupPrices(i)
        Next
        Return Nothing
    End Function

    Public Function PriceDataStream(ByVal pID As Integer) As Integer
        ' Returns the lowest stream the price was registered on while InitializeTSEngine ran, or 1
        ' when it was never registered.
        Dim dStream As Integer = 1
        If mGroupPriceMinDataStream.ContainsKey(pID) Then
            dStream = mGroupPriceMinDataStream.Item(pID)
        End If
        Return dStream
    End Function

    Public ReadOnly Property TradeSymbolPerformance() As Dictionary(Of Integer, StrategyGroupSymbolPerformance)
        Get
            Return mTradeSymbolPerformance
        End Get
    End Property

    Public ReadOnly Property GroupRankingStrategy() As pmStruct.pmData.RankingStrategy
        Get
            Return mRankStrategy
        End Get
    End Property

    Public ReadOnly Property RankingParameters() As pcParameter()
        Get
            Return mRankParameters
        End Get
    End Property

    Public ReadOnly Property RankingPrices As pcPrice()
        Get
            Return mGroupRankingPrices
        End Get
    End Property


    Public Property MonentMgmtComponent() As MoneyManager
        Get
            Return mMoneyManagement
        End Get
        Set(ByVal value As MoneyManager)
            mMoneyManagement = value
        End Set
    End Property

    Public Sub SetMoneyManagementParameterValue(ByVal sPName As String, ByVal dCurrentValue As Double)
        ' Does nothing, without any error, when there is no money manager or it has no parameter
        ' array.
        If IsNothing(mMoneyManagement) OrElse IsNothing(mMoneyManagement.MMParameters) Then Return

        For i As Integer = 0 To mMoneyManagement.MMParameters.Length - 1
            ' Names compare without regard to case. Each matching entry updates both the parameter
            ' array and the money manager through SetParameter.
            If mMoneyManagement.MMParameters(i).Name.ToUpper = sPName.ToUpper Then
                mMoneyManagement.MMParameters(i).Value = dCurrentValue
                mMoneyManagement.SetParameter(sPName, dCurrentValue)
            End If
        Next

    End Sub

    Public Property GroupAllocation() As pcGroupAllocation
        Get
            Return mGroupAllocation
        End Get
        Set(ByVal value As pcGroupAllocation)
            mGroupAllocation = value
            ' Assigning Nothing stores Nothing but keeps mUseGroupAllocation at its previous
            ' value.
            If mGroupAllocation IsNot Nothing Then
                mUseGroupAllocation = True
            End If
        End Set
    End Property

    Public ReadOnly Property RefInstrumentCount() As Integer
        Get
            Return mRefInstCount
        End Get
    End Property

    Public ReadOnly Property RefDataIndex() As SystemGroupReferenceSeries()
        Get
            Return mRefDataIndex
        End Get
    End Property

    Public Function RefInstrumentIsDefined(ByVal refIdx As Integer) As Boolean
        ' Matches by DataIndex, the stream number, not by array position; a Nothing array gives
        ' False.
        If mRefDataIndex Is Nothing Then Return False
        For Each ri As SystemGroupReferenceSeries In mRefDataIndex
            If ri.DataIndex = refIdx Then Return True
        Next
        Return False
    End Function
    Public Function RefInstDataIndex(ByVal refIdx As Integer) As Integer
        ' refIdx here is a position in the reference array, unlike RefInstrumentIsDefined, which
        ' takes a DataIndex.
        Return mRefDataIndex(refIdx).DataIndex
    End Function

    Public Function RefInstBarInterval(ByVal refidx As Integer, ByVal tradInstID As Integer) As String
        Dim refInt As String = ""
        ' The first entry for the trading instrument wins, and no match returns an empty string.
        ' Intraday compressions get the minute count appended, giving text such as Intraday - 15
        ' Minutes.
        For j As Integer = 0 To mRefDataIndex(refidx).TradingInstrumentID.Length - 1
            If mRefDataIndex(refidx).TradingInstrumentID(j) = tradInstID Then
                refInt = dspBase.GetCompressionFromID(mRefDataIndex(refidx).CompressionID(j))
                If refInt = "Intraday" Then
                    refInt &= " - " & mRefDataIndex(refidx).Minutes(j) & " Minutes"
                End If
                Exit For
            End If
        Next
        Return refInt
    End Function

    Public Function RefInstDataCompression(ByVal refidx As Integer, ByVal tradInstID As Integer) As Integer
        For j As Integer = 0 To mRefDataIndex(refidx).TradingInstrumentID.Length - 1
            If mRefDataIndex(refidx).TradingInstrumentID(j) = tradInstID Then
                Return mRefDataIndex(refidx).CompressionID(j)
            End If
        Next
        ' Nothing converts to 0 for an Integer result, so an unmatched instrument reads as
        ' compression 0.
        Return Nothing
    End Function

    Public Function RefInstIntradayMinutes(ByVal refidx As Integer, ByVal tradInstID As Integer) As Integer
        For j As Integer = 0 To mRefDataIndex(refidx).TradingInstrumentID.Length - 1
            If mRefDataIndex(refidx).TradingInstrumentID(j) = tradInstID Then
                Return mRefDataIndex(refidx).Minutes(j)
            End If
        Next
        ' Returns 0 when no entry matches the trading instrument.
        Return Nothing
    End Function

    Public Function RefInstPrices(ByVal refIdx As Integer, ByVal tradInstID As Integer) As pcPrice
        Dim pID As Integer = 0
        For i As Integer = 0 To mRefDataIndex(refIdx).TradingInstrumentID.Length - 1
            If mRefDataIndex(refIdx).TradingInstrumentID(i) = tradInstID Then
                ' PriceID is a 1-based position into Prices, so 0 doubles as the not-found marker.
                pID = mRefDataIndex(refIdx).PriceID(i)
                Exit For
            End If
        Next
        If pID = 0 Then
            Return Nothing
        Else
            Return Prices(pID - 1)
        End If
    End Function

    Public Sub AddSysGroupPrice(ByVal pID As Integer, ByVal inst As pcInstrument, ByVal startDate As Date, ByVal endDate As Date, ByVal IncludeStartDateHistory As Boolean)
        ' The array grows by one slot per call, copying the existing elements. The new price's
        ' position, passed to SetSymbolInfo, is the index that TradingInstruments and reference
        ' series later use.
        If mPriceCount = 0 Then
            ReDim mGroupPrices(0)
        Else
            ReDim Preserve mGroupPrices(mPriceCount)
        End If
        ' Each price receives the bar requirement held at this call, so requirement increases made
        ' afterwards are not passed to prices already added.
        mGroupPrices(mPriceCount) = New pcPrice(pID, Me, inst, startDate, endDate, mBarsRequired)
        mGroupPrices(mPriceCount).SetSymbolInfo(inst.Symbol, mPriceCount)
        mPriceCount += 1
    End Sub

    Public ReadOnly Property NextBarDate() As Date
        Get
            Return mNextBarDate
        End Get
    End Property

    Public ReadOnly Property IsMissing() As Boolean
        Get
            Return mBarMissing
        End Get
    End Property

    Public ReadOnly Property IsDaily() As Boolean
        Get
            ' Any compression other than minute, second or tick counts as daily, so weekly and
            ' monthly groups return True.
            If mCompressionID = enumCompressionTypes.Minute Or mCompressionID = enumCompressionTypes.Second Or mCompressionID = enumCompressionTypes.Tick Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Sub ResetPrices()
        'Empty the bars in the price records but leave the raw data in place
        '(does not need to reload data when reusing the price object everytime)
        For i As Integer = 0 To mPriceCount - 1
            mGroupPrices(i).ResetPriceBars()
        Next
    End Sub

    Public Sub SetWFSymbols(ByRef wfSymbols As List(Of WalkForwardOptimizationSymbolBars))
        mWFTradeSymbols = wfSymbols
    End Sub

    Public Function GetWFSymbolPriceBars(ByVal startdate As Date, ByVal enddate As Date) As List(Of WalkForwardOptimizationSymbolBars)
        Dim bi As Integer = 0
        Dim bc As Integer = 0
        Dim wfSymbProps As New List(Of WalkForwardOptimizationSymbolBars)
        Dim WFsym As New WalkForwardOptimizationSymbolBars
        'Here we can use the core date range method of a specific start bar date and end bar date without a range daterange type
        For i As Integer = 0 To mTradeSymbols.Length - 1
            ' The start is widened to midnight and the end to 23:59:59, so whole days are covered
            ' whatever times the caller passes in.
            Dim wfSD As DateTime = New Date(startdate.Year, startdate.Month, startdate.Day, 0, 0, 0)
            Dim wfED As DateTime = New Date(enddate.Year, enddate.Month, enddate.Day, 23, 59, 59)
            Dim thisDate As DateTime = DateTime.MinValue
            bi = mGroupPrices(mTradeInstrumentIdx(i)).GetEffectiveBarForDate(wfSD, False, thisDate)
            ' The bar count spans the two effective bars plus mBarsRequired of warm-up: start bar
            ' 100, end bar 350 and 50 required bars give 300.
            bc = mGroupPrices(mTradeInstrumentIdx(i)).GetEffectiveBarForDate(wfED, False, thisDate) - bi + mBarsRequired
            WFsym.Symbol = mTradeSymbols(i)
            WFsym.SystemGroupIDX = Me.mGroupIDX
            WFsym.NumberOfBars = bc
            wfSymbProps.Add(WFsym)
        Next
        Return wfSymbProps
    End Function

    Public Function InitializePrices(ByVal startdate As Date, ByVal enddate As Date, ByVal ForcePriceLoad As Boolean, ByVal adjustBarsToStartDate As Boolean) As Date
        Return Date.MaxValue
    End Function

    Public Function InitializeCurrentBar(ByVal bardate As Date) As Date
        Dim bi As Integer = 0
        Dim thisDate As Date = DateTime.MaxValue

        ' Reset on every call so the minimum and the missing flag reflect this bar date only.
        mNextBarDate = Date.MaxValue
        mBarMissing = True

        'Initialize only the active trading instruments for this group
        For bi = 0 To mTradeInstrumentIdx.Length - 1
            Try
                ' Each trading price returns its next bar date, and the group keeps the earliest
                ' one; 10:05 and 10:15 give 10:05.
                thisDate = mGroupPrices(mTradeInstrumentIdx(bi)).InitializeCurrentBar(bardate)
                If thisDate < mNextBarDate Then
                    mNextBarDate = thisDate
                End If
                ' Any trading instrument with a bar clears the group's missing flag and its
                ' pending report orders for that instrument.
                If Not mGroupPrices(mTradeInstrumentIdx(bi)).IsMissing Then
                    mBarMissing = False
                    mPortfolio.ClearReportOrders(Me.GroupID, mGroupPrices(mTradeInstrumentIdx(bi)).InstrumentID)
                End If
            Catch ex As Exception
                PexErrorLog.Write("Error InitializeCurrentBar - " & mGroupPrices(mTradeInstrumentIdx(bi)).Instrument.Symbol & " on " & bardate.ToString("MM/dd/yyyy"))
                ' Rethrown with the symbol name added; the new exception carries only the original
                ' message text.
                Throw New System.Exception("Error Initializing the Current Bar for " & mGroupPrices(mTradeInstrumentIdx(bi)).Instrument.Symbol & ". " & ex.Message)
            End Try
        Next

        If Not (mNonTradeInstrumentIdx Is Nothing) Then
            'Initialize only the reference instruments for this group: enabling conversions for trading instruments
            For Each pi As Integer In mNonTradeInstrumentIdx
                Try
                    ' Reference-only prices are advanced as well, but they do not affect the next
                    ' bar date or the missing flag.
                    mGroupPrices(pi).InitializeCurrentBar(bardate)
                Catch ex As Exception
                    PexErrorLog.Write("Error InitializeCurrentBar for non trading instrument - " & mGroupPrices(pi).Instrument.Symbol & " on " & bardate.ToString("MM/dd/yyyy"))
                    Throw New System.Exception("Error Initializing the Current Bar for " & mGroupPrices(pi).Instrument.Symbol & ". " & ex.Message)
                End Try
            Next
        End If

        Return mNextBarDate 'Returns the earliest next bar date 
    End Function

    Private Function ConvertToExSpr(ByVal sgID As Integer, ByRef sgpr As StrategyGroupSymbolPerformance) As exStrategyGroupSymbolPerformanceRecord
        ' Copies the per-symbol realized and unrealized figures into an exported record tagged
        ' with the given group ID.
        Dim sprx As New exStrategyGroupSymbolPerformanceRecord
        With sprx
            .StrategyGroupID = sgID
            .InstrumentID = sgpr.InstrumentID
            .Symbol = sgpr.Symbol
            .RealizedInvestment = sgpr.RealizedInvestment
            .RealizedReturn = sgpr.RealizedReturn
            .RealizedTradeCount = sgpr.RealizedTradeCount
            .RealizedQuantity = sgpr.RealizedQuantity
            .UnrealizedInvestment = sgpr.UnrealizedInvestment
            .UnrealizedReturn = sgpr.UnrealizedReturn
            .UnrealizedTradeCount = sgpr.UnrealizedTradeCount
            .UnrealizedQuantity = sgpr.UnrealizedQuantity
        End With
        Return sprx
    End Function

    Public Sub PositionNextBar(ByVal bardate As Date)
        For i As Integer = 0 To mPriceCount - 1
            ' Advances every price of the group, trading and reference alike.
            mGroupPrices(i).PositionNextBar(bardate)
        Next
    End Sub

    Public Function PerformGroupRanking(ByRef instlist As List(Of TSEngineWrapper.SecurityID), ByVal bFinalRanking As Boolean) As Boolean
        Dim bNewTradeList As Boolean = False

        If Not mRanking Is Nothing Then
            Try
                ' A final ranking is computed on request; otherwise the ranking object's current
                ' result is used.
                If bFinalRanking Then
                    mPriceRank = mRanking.PerformFinalRanking()
                Else
                    mPriceRank = mRanking.Ranking
                End If

            Catch ex As Exception
                ' A ranking error stops the whole run and returns False without touching instlist.
                mPortfolio.StopExecutionWithError(ex.Message)
                Return False
            End Try

            ' The ranked lists and security ranks are replaced only when the ranking object
            ' reports a new result.
            bNewTradeList = mRanking.NewRanking

            If bNewTradeList Then
                mRankBlockedInstruments = mRanking.RankedBlockedInstruments
                mTradeSymbolList = mRanking.RankedSymbols
                mTradeInstrumentList = mRanking.RankedInstrumentList
                mRankOrderedInstruments = mRanking.RankOrderedInstruments
                Dim txpid As Integer = 0
                Dim dsi As Integer = 1
                Dim si As UInteger = 0
                ' RankValues(j).ID is a trading symbol position. It is turned into that symbol's
                ' price ID and then into the primary security ID on stream 1. Only those IDs were
                ' registered in mSecurityRank, so ranks for any other stream are never stored.
                For j As Integer = 0 To mRanking.RankValues.Length - 1
                    txpid = mRanking.RankValues(j).ID
                    txpid = mGroupPrices(mTradeInstrumentIdx(txpid)).PriceID
                    si = CType(SetSymbolID(txpid, dsi), UInteger)
                    ' IDs that InitializeTSEngine did not register are skipped.
                    If mSecurityRank.ContainsKey(si) Then
                        mSecurityRank(si).Position = mRanking.RankValues(j).RankPosition
                        mSecurityRank(si).Percentile = CType(mRanking.RankValues(j).RankPercentile, Single)
                        mSecurityRank(si).Value = CType(mRanking.RankValues(j).RankValue, Single)
                    End If
                Next
            End If

            Dim secID2 As TSEngineWrapper.SecurityID
            ' Rebuilt on every call while a ranking object exists, even without a new ranking,
            ' from the current trade instrument list with each entry wrapped in a SecurityID.
            instlist = New List(Of TSEngineWrapper.SecurityID)
            For k As Integer = 0 To mTradeInstrumentList.Count - 1
                'Exclude missing symbols from being used as the list of ranked symbols
                If Not Portfolio.MissingSymbols.Contains(mTradeInstrumentList(k)) Then
                    secID2 = New TSEngineWrapper.SecurityID(mTradeInstrumentList(k))
                    instlist.Add(secID2)
                End If
            Next

        End If

        ' Also False when there is no ranking object, in which case instlist is left as the caller
        ' passed it.
        Return bNewTradeList
    End Function


    Public Sub ResetRankingFlag()
        If Not mRanking Is Nothing Then
            mRanking.ResetNewRankingFlag()
        End If
    End Sub


    Public Sub LogSymbolRanking(ByVal sSymbList As String, ByVal bDate As Date)
        mPortfolio.AddTraceLog(mPortfolio.CurrentBar, 0, bDate, pmStruct.pmData.enumTraceLogType.meLogRank, sSymbList)
    End Sub

    Public Sub LogSymbolRanking(ByVal sSymbList As String)
        mPortfolio.AddTraceLog(mPortfolio.CurrentBar, 0, pmStruct.pmData.enumTraceLogType.meLogRank, sSymbList)
    End Sub

    Public Sub ClearPrices()
        If Not mGroupPrices Is Nothing Then
            For Each prc As pcPrice In mGroupPrices
                If Not IsNothing(prc) Then
                    prc.ClosePrices()
                End If
            Next
        End If
        ' Ranking slots can be Nothing when no price record was found, which is why each item is
        ' checked.
        If Not mGroupRankingPrices Is Nothing Then
            For Each prc As pcPrice In mGroupRankingPrices
                If Not IsNothing(prc) Then
                    prc.ClosePrices()
                End If
            Next
        End If
    End Sub

    Public Sub ClearMemory()
        ' Afterwards prices, trading lists and strategies are Nothing, so methods that iterate
        ' them, such as BacktestCompleted, would throw.
        ClearPrices()

        mGroupPrices = Nothing
        mTradeSymbols = Nothing
        mTradeInstrumentIdx = Nothing
        mPriceRank = Nothing
        mRankParameters = Nothing
        mGroupRankingPrices = Nothing

        Dim ps As pcStrategy
        If mStrategies IsNot Nothing Then
            For Each ps In mStrategies
                If Not IsNothing(ps) Then
                    ps.ClearMemory()
                End If
            Next
        End If
        mStrategies = Nothing
    End Sub

    Public Property TradingInstruments() As Integer()
        Get
            Return mTradeInstrumentIdx
        End Get
        Set(ByVal value As Integer())
            Dim nPriceIdx, nGroupIdx, nDiff As Integer

            ' An empty or Nothing list clears only the index array; symbols, IDs, lists and
            ' performance entries keep their previous contents.
            If value Is Nothing OrElse value.Length = 0 Then
                mTradeInstrumentIdx = Nothing
                Exit Property
            End If

            ' All parallel arrays and lists are rebuilt together so their positions line up, and
            ' performance totals start fresh.
            ReDim mTradeInstrumentIdx(value.Length - 1)
            ReDim mTradeSymbols(value.Length - 1)
            ReDim mTradeInstrumentIDs(value.Length - 1)
            ReDim mTradeInstrumentDebug(value.Length - 1)
            mTradeSymbolPerformance = New Dictionary(Of Integer, StrategyGroupSymbolPerformance)
            mTradeSymbolList = New List(Of String)
            mTradeInstrumentList = New List(Of UInteger)()

            For i As Integer = 0 To value.Length - 1
                mTradeInstrumentDebug(i) = False
                For nGroupIdx = 0 To mPriceCount - 1
                    ' value holds price IDs, and each one is matched to its position in
                    ' mGroupPrices, so prices must be added before this setter runs. An unmatched
                    ' ID leaves position 0 and a Nothing symbol in its slot.
                    If value(i) = mGroupPrices(nGroupIdx).PriceID Then
                        mTradeInstrumentIdx(i) = nGroupIdx
                        mTradeSymbols(i) = mGroupPrices(nGroupIdx).Instrument.Symbol.ToUpper
                        mTradeSymbolList.Add(mTradeSymbols(i))
                        mTradeInstrumentList.Add(CType(mGroupPrices(nGroupIdx).Instrument.InstrumentID, UInteger))
                        mTradeInstrumentIDs(i) = mGroupPrices(nGroupIdx).Instrument.InstrumentID
                        ' Dictionary.Add throws if two of the given price IDs belong to the same
                        ' instrument.
                        mTradeSymbolPerformance.Add(mGroupPrices(nGroupIdx).Instrument.InstrumentID, New StrategyGroupSymbolPerformance(mGroupPrices(nGroupIdx).Instrument.InstrumentID, mGroupPrices(nGroupIdx).Instrument.Symbol))
                        Exit For
                    End If
                Next
            Next

            ' Number of prices left for reference use: 5 prices with 3 trading give 2.
            nDiff = mPriceCount - value.Length
            If nDiff <= 0 Then
                mNonTradeInstrumentIdx = Nothing
                Exit Property
            End If

            mNonTradeInstrumentIdx = New List(Of Integer)(nDiff - 1)

            ' Collects every price position that no trading slot uses, in ascending order.
            For nPriceIdx = 0 To mPriceCount - 1
                Dim bFound As Boolean = False
                For j As Integer = 0 To mTradeInstrumentIdx.Length - 1
                    If mTradeInstrumentIdx(j) = nPriceIdx Then
                        bFound = True
                        Exit For
                    End If
                Next
                If Not bFound Then
                    mNonTradeInstrumentIdx.Add(nPriceIdx)
                End If
            Next
        End Set
    End Property

    Public ReadOnly Property TradingSymbols() As String()
        Get
            Return mTradeSymbols
        End Get
    End Property

    Public ReadOnly Property TradingInstrumentIDs() As Integer()
        Get
            Return mTradeInstrumentIDs
        End Get
    End Property

    Public Function TradingInstrumentIDFromSymbol(ByVal sSymbol As String) As Integer
        For i As Integer = 0 To mTradeSymbols.Length - 1
            ' Matches without regard to case and returns 0 when the symbol is not traded; it
            ' throws if trading instruments were never set.
            If String.Compare(mTradeSymbols(i), sSymbol, True) = 0 Then Return mTradeInstrumentIDs(i)
        Next
        Return 0
    End Function

    Public ReadOnly Property TradingInstrumentIDX() As Integer()
        Get
            Return mTradeInstrumentIdx
        End Get
    End Property

    Public ReadOnly Property RankingStrategy() As String
        Get
            If Not mRankingEnabled Then
                Return String.Empty
            Else
                Return mRankStrategy.ComponentName
            End If
        End Get
    End Property

    Public ReadOnly Property RankingApplied() As Boolean
        Get
            Return mRankingEnabled
        End Get
    End Property

    Public ReadOnly Property RankOnDifferentTiming() As Boolean
        Get
            Return mRankingOnDifferentTiming
        End Get
    End Property

    Public ReadOnly Property RankedInstruments() As Integer()
        Get
            Return mPriceRank
        End Get
    End Property

    Public ReadOnly Property RankBlockedInstruments() As List(Of Integer)
        Get
            Return mRankBlockedInstruments
        End Get
    End Property

    Public ReadOnly Property RankOrderdedInstruments() As List(Of Integer)
        Get
            Return mRankOrderedInstruments
        End Get
    End Property

    Public ReadOnly Property RankedValues() As PriceRankRecord()
        Get
            If mRanking Is Nothing Then
                Return Nothing
            Else
                Return mRanking.RankValues
            End If
        End Get
    End Property

    Public ReadOnly Property TradeSymbolList() As List(Of String)
        Get
            Return mTradeSymbolList
        End Get
    End Property

    Public ReadOnly Property TradeInstrumentList() As List(Of UInteger)
        Get
            Return mTradeInstrumentList
        End Get
    End Property

    Private Sub LoadRankParameters(ByVal theRankParametersArray As ParameterRecord())
        ' A Nothing array leaves mRankParameters as Nothing, which also makes
        ' SetRankingParameterValue do nothing.
        If IsNothing(theRankParametersArray) Then Exit Sub
        ReDim mRankParameters(theRankParametersArray.Length - 1)
        For i As Integer = 0 To theRankParametersArray.Length - 1
            mRankParameters(i) = New pcParameter(theRankParametersArray(i).Name, theRankParametersArray(i).Description, _
                theRankParametersArray(i).Type, theRankParametersArray(i).Value, False, False)
        Next
    End Sub

    Public Sub SetRankingParameterValue(ByVal sPName As String, ByVal dCurrentValue As Double)
        'Set the CurVal for the given parameter name
        If Not IsNothing(mRankParameters) Then
            ' Updates both the local parameter copies and the ranking strategy's own Parms,
            ' setting CurVal and Value alike; names compare without regard to case.
            For i As Integer = 0 To mRankParameters.Length - 1
                If mRankParameters(i).Name.ToUpper = sPName.ToUpper Then
                    mRankParameters(i).Value = dCurrentValue
                End If
            Next

            For i As Integer = 0 To mRankStrategy.Parms.Length - 1
                If mRankStrategy.Parms(i).Name.ToUpper = sPName.ToUpper Then
                    mRankStrategy.Parms(i).CurVal = dCurrentValue
                    mRankStrategy.Parms(i).Value = dCurrentValue
                End If
            Next
        End If
    End Sub

    Public ReadOnly Property NextRankingTime() As Date
        Get
            Return mNextLiveRankingTime
        End Get
    End Property

    ''' <summary>
    ''' Is Instrument tradable in group (safe for multiple systems to call)
    ''' </summary>
    ''' <param name="instId">Instrument ID</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function ContainsInstrument(ByVal instId As Integer) As Boolean
        ' Throws when trading instruments were never set; IsTradingInstrument guards against that
        ' case.
        For Each id As Integer In mTradeInstrumentIDs
            If id = instId Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' As ContainsInstrument, but False while no trading instruments are set.
    ''' </summary>
    Public Function IsTradingInstrument(ByVal instId As Integer) As Boolean
        Return mTradeInstrumentIDs IsNot Nothing AndAlso ContainsInstrument(instId)
    End Function

    Public Function Strategy(ByVal index As Integer) As pcStrategy
        ' Only the upper bound is checked here; a negative index fails inside the list itself.
        If mStrategies Is Nothing OrElse index >= mStrategies.Count Then
            Throw New Exception("Group " & mName & " does not contain strategy with index " & index & ".")
        End If
        Return mStrategies(index)
    End Function

    Public Function StrategyByInstanceId(ByVal id As Integer) As pcStrategy
        ' Returns Nothing when no strategy has that ID, and throws if no strategy was ever added.
        Return mStrategies.Find(Function(s) s.StrategyId = id)
    End Function

    Public ReadOnly Property StrategyCount() As Integer
        Get
            If mStrategies Is Nothing Then
                Return 0
            Else
                Return mStrategies.Count
            End If
        End Get
    End Property

    Public Function StrategyInstanceId(ByVal index As Integer) As Integer
        If mStrategies Is Nothing OrElse index >= mStrategies.Count Then
            Throw New Exception("Group " & mName & " does not contain strategy with index " & index & ".")
        End If
        Return mStrategies(index).StrategyId
    End Function

    Public Sub AddStrategy(ByVal st As pmStruct.pmData.SystemGroupStrategy)
        If mStrategies Is Nothing Then
            ' The list is created on the first add with room for eight strategies.
            mStrategies = New List(Of pcStrategy)(8)
        End If
        ' Nothing strategy parameters stay Nothing instead of becoming an empty list.
        Dim instParams As List(Of pcParameter) = ConvertParameters(st.Parameters)
        mStrategies.Add(New pcStrategy(mPortfolio, Me, st.Name, st.StrategyInstId, st.StrategyType, st.StrategyVersion,
                                       st.StrategyDLLName, st.StrategyDLLClass, instParams, False, _
                                       mPortfolio.BacktestingRange.StartDate, mPortfolio.BacktestingRange.EndDate))
    End Sub

    Public Sub AddStrategy(ByVal theName As String, ByVal theStratInstanceID As Integer, ByVal theStrategyType As String, _
                           ByVal theStrategyVersion As String, ByVal theStrategyDLLName As String, ByVal theStrategyDLLClass As String, _
                           ByVal theStrategyParameters As List(Of pcParameter))
        If mStrategies Is Nothing Then
            mStrategies = New List(Of pcStrategy)(8)
        End If
        mStrategies.Add(New pcStrategy(mPortfolio, Me, theName, theStratInstanceID, theStrategyType, theStrategyVersion, theStrategyDLLName, theStrategyDLLClass, _
                                       theStrategyParameters, False, _
                                       mPortfolio.BacktestingRange.StartDate, mPortfolio.BacktestingRange.EndDate))
    End Sub

    Public ReadOnly Property Strategies() As IList(Of pcStrategy)
        Get
            Return mStrategies
        End Get
    End Property

    Public Property Name() As String        'property name of strategy group
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Function StrategyName(ByVal stratId As Integer) As String
        ' Returns Nothing when no strategy matches the ID.
        For Each st As pcStrategy In mStrategies
            If st.StrategyId = stratId Then
                Return st.StrategyName
            End If
        Next
        Return Nothing
    End Function

    Public Property Scaling() As Boolean    'ScalingEntry or Scaling Trade - true, overriding false
        Get
            Return mScaling
        End Get
        Set(ByVal Value As Boolean)
            mScaling = Value
        End Set
    End Property

    Public ReadOnly Property BarsRequired() As Integer   'set minimum number of bars
        Get
            Return mBarsRequired
        End Get
    End Property

    Public Property MaxBarsRequiredForOptimization() As Integer   'Calculate the maximum # of bars used in the system and set minimum number of bars
        Get
            Return mMaxBarsRequiredForOptimization
        End Get
        Set(ByVal Value As Integer)
            mMaxBarsRequiredForOptimization = Value
        End Set
    End Property

    Public ReadOnly Property VolumeType() As Integer  'Volume to be used: 1-Total, 2-Tick of Exchange specific
        Get
            Return mVolumeType
        End Get
    End Property

    Public ReadOnly Property RankingEnabled() As Boolean
        Get
            Return mRankingEnabled
        End Get
    End Property

    Public ReadOnly Property RankingBarsRequired() As Integer
        Get
            Return mRankingBarsRequired
        End Get
    End Property

    Public ReadOnly Property RankingPricesDataSeries() As Integer
        Get
            Return mRankingPricesDataSeries
        End Get
    End Property

    Public ReadOnly Property MaxInstrumentCount() As Integer
        Get
            Dim ic As Integer = 0
            ' Sums the instrument counts over all strategies; it throws if no strategy was ever
            ' added.
            For Each pst As pcStrategy In mStrategies
                ic += pst.MaxInstrumentCount
            Next
            Return ic
        End Get
    End Property
    Public Sub ReinitializeEasyLanguageEnvironment()
        mStrategies.ForEach(Sub(s) s.ReloadStrategy())
    End Sub

    Public Sub BacktestInitiated()
        If mRankingEnabled Then
            Try
                ' Ranking is created here rather than in the constructor, so tsPreNewOrder ranking
                ' blocks and PerformGroupRanking do nothing until this runs.
                mRanking = New pcRanking(Me, mRankStrategy)
                If mRanking Is Nothing Then
                    PexErrorLog.Write("Ranking is requested but the ranking logic (" & mRankStrategy.DLLName & ") could not be initialized.")
                    Throw New Exception("Failed to initialize ranking using (" & mRankStrategy.DLLName & ") .")
                End If
            Catch ex As Exception
                PexErrorLog.Write("Error initializing ranking support (" & mRankStrategy.DLLName & ") - " & ex.Message)
                ' Any failure is logged and rethrown as a plain Exception carrying the DLL name,
                ' which loses the original exception type.
                Throw New Exception("Error initializing ranking support (" & mRankStrategy.DLLName & ") - " & ex.Message)
            End Try
            ' A ranking that needs more bars raises the group requirement; only code reading
            ' BarsRequired after this point sees the raised value.
            If mRanking.RankingBarsRequired > mBarsRequired Then
                mBarsRequired = mRanking.RankingBarsRequired
            End If
        End If
    End Sub

    Public Sub BacktestCompleted()
        mStrategies.ForEach(Sub(s) s.FinalizeSystem())
    End Sub

    Public ReadOnly Property DataCompression() As pmStruct.pmData.enumCompressionTypes
        Get
            Return Me.mCompression
        End Get
    End Property

    Public ReadOnly Property Compression() As Integer
        Get
            Return Me.mCompressionID
        End Get
    End Property

    Public ReadOnly Property IntradayMinutes() As Integer
        Get
            Return Me.mIntradayMinutes
        End Get
    End Property

    Public ReadOnly Property AssetType() As Integer
        Get
            Return mAssetClass
        End Get
    End Property

    Public ReadOnly Property PriceIntervalString() As String
        Get
            ' Minute and second groups show their count followed by a unit suffix from the
            ' resources; every other compression shows its enum name.
            Dim intervalstring As String = Me.mCompression.ToString
            If mCompression = pmStruct.pmData.enumCompressionTypes.Minute Then
                intervalstring = Me.mIntradayMinutes.ToString & pmResources.Properties.Resources.GENERIC_UNITS_MINUTES
            End If
            If mCompression = pmStruct.pmData.enumCompressionTypes.Second Then
                intervalstring = Me.mIntradayMinutes.ToString & pmResources.Properties.Resources.GENERIC_UNITS_SECONDS
            End If
            Return intervalstring
        End Get
    End Property

    Private Function ConvertParameters(ByVal theStrategyGroupParams As IEnumerable(Of SystemGroupStrategyParameter)) As List(Of pcParameter)
        ' A Nothing input gives Nothing back, not an empty list.
        If Not IsNothing(theStrategyGroupParams) Then
            Dim theStrategyParameters As New List(Of pcParameter)
            For Each tp As SystemGroupStrategyParameter In theStrategyGroupParams
                theStrategyParameters.Add(New pcParameter(tp.Name, tp.Descr, CType(tp.ParamType, enumParamType), _
                                                          tp.InstanceValue, tp.Ranged, True))
            Next
            Return theStrategyParameters
        Else
            Return Nothing
        End If
    End Function

    Public Sub AddRealizedPerformance(ByVal iInstrumentID As Integer, ByVal dEntryInvestment As Double, ByVal dTradeProfit As Double, ByVal dExitQuantity As Integer)
        ' Instruments outside the trading set are ignored, and the call throws if
        ' TradingInstruments was never set.
        If mTradeSymbolPerformance.ContainsKey(iInstrumentID) Then
            mTradeSymbolPerformance(iInstrumentID).AddRealizedPosition(dEntryInvestment, dTradeProfit, dExitQuantity)
        End If
    End Sub

    Public Sub AddUnrealizedPerformance(ByVal iInstrumentID As Integer, ByVal dEntryInvestment As Double, ByVal dTradeProfit As Double, ByVal dEntryQuantity As Integer)
        If mTradeSymbolPerformance.ContainsKey(iInstrumentID) Then
            mTradeSymbolPerformance(iInstrumentID).AddUnrealizedPosition(dEntryInvestment, dTradeProfit, dEntryQuantity)
        End If
    End Sub

    Public Sub ClearUnrealizedPerformance()
        ' Throws if TradingInstruments was never set, because the dictionary is then Nothing.
        For Each entry As KeyValuePair(Of Integer, StrategyGroupSymbolPerformance) In mTradeSymbolPerformance
            entry.Value.InitializeUnrealized()
        Next
    End Sub

#Region "1.3 group strategy int'face"

    Private ReadOnly Property IDataProviderStrategyGroup_GroupID() As Integer Implements TSEngineWrapper.IDataProviderStrategyGroup.GroupID
        Get
            Return Me.GroupID
        End Get
    End Property

    ''' <summary>
    ''' Returns the enum name computed once in the constructor from the asset class code.
    ''' </summary>
    Public ReadOnly Property AssetClass() As String Implements TSEngineWrapper.IDataProviderStrategyGroup.AssetClass
        Get
            Return mAssetClassName
        End Get
    End Property

    Public Function GetRanking(ByVal theSecurityID As UInteger, ByRef theReceiverObject As TSEngineWrapper.SecurityRanking) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.GetRanking
        ' Only stream-1 trading security IDs have entries. Reference or ranking feeds, and groups
        ' without ranking, return False with the receiver unchanged.
        If mSecurityRank.ContainsKey(theSecurityID) Then
            Dim secRank As TSEngineWrapper.SecurityRanking = mSecurityRank(theSecurityID)
            theReceiverObject.Position = secRank.Position
            theReceiverObject.Percentile = secRank.Percentile
            theReceiverObject.Value = secRank.Value
            Return True
        Else
            Return False
        End If

    End Function

    Private ReadOnly Property IDataProviderStrategyGroup_Name() As String Implements TSEngineWrapper.IDataProviderStrategyGroup.Name
        Get
            Return mName
        End Get
    End Property

    'SCR229-Portfolio Statistics/Summary Realized
    Public Function GetRealizedSummary(ByRef Param As TSEngineWrapper.RealizedTradeSummary) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.GetRealizedSummary
        Dim eq As pcEquity = Me.Portfolio.Equity
        ' Reads this group's equity bar at the portfolio's CurrentBar and copies its realized
        ' totals; the result is True in every case.
        Dim eqbar As pcEquity.EquityBar = eq.GroupEquityBar(Me.GroupID, Me.Portfolio.CurrentBar)
        Param.GrossLoss = eqbar.RealizedGrossLoss
        Param.GrossProfit = eqbar.RealizedGrossProfit
        Param.NetProfit = eqbar.RealizedGain
        Param.NumLosTrades = eqbar.NumLossTrades
        Param.NumWinTrades = eqbar.NumWinTrades
        Param.TotalTrades = eqbar.NumTrades
        Return True
    End Function

    'SCR229-Portfolio Statistics/Summary Realized Long
    Public Function GetRealizedSummaryLong(ByRef Param As TSEngineWrapper.RealizedTradeSummary) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.GetRealizedSummaryLong
        Dim eq As pcEquity = Me.Portfolio.Equity
        Dim eqbar As pcEquity.EquityBar = eq.GroupEquityBar(Me.GroupID, Me.Portfolio.CurrentBar)
        Param.GrossLoss = eqbar.RealizedLongGrossLoss
        Param.GrossProfit = eqbar.RealizedLongGrossProfit
        Param.NetProfit = eqbar.RealizedLongGain
        Param.NumLosTrades = eqbar.NumLongLossTrades
        Param.NumWinTrades = eqbar.NumLongWinTrades
        Param.TotalTrades = eqbar.NumLongTrades
        Return True
    End Function

    'SCR229-Portfolio Statistics/Summary Realized Short
    Public Function GetRealizedSummaryShort(ByRef Param As TSEngineWrapper.RealizedTradeSummary) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.GetRealizedSummaryShort
        Dim eq As pcEquity = Me.Portfolio.Equity
        Dim eqbar As pcEquity.EquityBar = eq.GroupEquityBar(Me.GroupID, Me.Portfolio.CurrentBar)
        Param.GrossLoss = eqbar.RealizedShortGrossLoss
        Param.GrossProfit = eqbar.RealizedShortGrossProfit
        Param.NetProfit = eqbar.RealizedShortGain
        Param.NumLosTrades = eqbar.NumShortLossTrades
        Param.NumWinTrades = eqbar.NumShortWinTrades
        Param.TotalTrades = eqbar.NumShortTrades
        Return True
    End Function

    'Portfolio Unrealized/Open

    Public Function GetUnrealizedSummary(ByRef Param As TSEngineWrapper.UnrealizedTradeSummary) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.GetUnrealizedSummary
        Dim eq As pcEquity = Me.Portfolio.Equity
        Dim eqbar As pcEquity.EquityBar = eq.GroupEquityBar(Me.GroupID, Me.Portfolio.CurrentBar)
        ' The position count comes from the portfolio's open positions for this group, while
        ' equity and profit come from the group's equity bar.
        Param.Count = Me.Portfolio.Positions.GroupCount(Me.GroupID)
        Param.Equity = eqbar.OpenAmt
        Param.NetProfit = eqbar.OpenProfit

        Return True
    End Function

    'Portfolio Unrealized/Open Long

    Public Function GetUnrealizedSummaryLong(ByRef Param As TSEngineWrapper.UnrealizedTradeSummary) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.GetUnrealizedSummaryLong
        Dim eq As pcEquity = Me.Portfolio.Equity
        Dim eqbar As pcEquity.EquityBar = eq.GroupEquityBar(Me.GroupID, Me.Portfolio.CurrentBar)
        Param.Count = Me.Portfolio.Positions.GroupNumberOfLongPositions(Me.GroupID)
        Param.Equity = eqbar.OpenLong
        Param.NetProfit = eqbar.OpenLongProfit

        Return True
    End Function

    'Portfolio Unrealized/Open Short

    Public Function GetUnrealizedSummaryShort(ByRef Param As TSEngineWrapper.UnrealizedTradeSummary) As Boolean Implements TSEngineWrapper.IDataProviderStrategyGroup.GetUnrealizedSummaryShort
        Dim eq As pcEquity = Me.Portfolio.Equity
        Dim eqbar As pcEquity.EquityBar = eq.GroupEquityBar(Me.GroupID, Me.Portfolio.CurrentBar)
        Param.Count = Me.Portfolio.Positions.GroupNumberOfShortPositions(Me.GroupID)
        Param.Equity = eqbar.OpenShort
        Param.NetProfit = eqbar.OpenShortProfit

        Return True
    End Function

#End Region

End Class
