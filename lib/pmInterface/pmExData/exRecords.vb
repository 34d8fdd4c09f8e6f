' Records and enums the library exchanges with plug-in components (pmInterface).

Namespace pmInterface.pmExData

 ' Each type carries the number of its kind in pmStruct.pmData.enumParamType, which pcStrategy and
 ' Moneymanager convert it to by number.
 Public Enum exParamType
  EX_INT_PARAM = 1
  EX_REAL_PARAM = 1
  EX_STRING_PARAM = 2
  eptBooleanT = 3
  eptDouble = 1
  eptIntegerNonneg = 1
 End Enum

 ''' <summary>
 ''' The members take the default numbers 0 to 3 in declaration order, so Buy is also the value of
 ''' an unset field of this type, such as exTradeDetailRecord.Type.
 ''' </summary>
 Public Enum enumTradeType
  Buy
  Sell
  SellShort
  CoverShort
 End Enum

 ''' <summary>
 ''' ActiveTrading is the only member and is 0, so CurrentTradingStatus in a new
 ''' exPortfolioEquityRecord is ActiveTrading.
 ''' </summary>
 Public Enum exPortfolioTradingStatus
  ActiveTrading
 End Enum

 ''' <summary>One parameter a plug-in exposes.</summary>
 Public Structure exParameterRecord
  Public Name As String
  Public Description As String
  Public PType As exParamType
  ''' <summary>
  ''' Value is an Object so one record type serves every PType; reading it needs a conversion chosen
  ''' by PType.
  ''' </summary>
  Public Value As Object
 End Structure

 ''' <summary>One price bar. The layout (a date then six doubles, 56 bytes marshalled) is the record
 ''' size of the price cache files.</summary>
 Public Structure exPriceBarRecord
  ''' <summary>
  ''' Adding, removing, resizing or reordering a field changes the 56-byte record that the price
  ''' cache files depend on.
  ''' </summary>
  Public PriceDate As Date
  Public openPrice As Double
  Public highPrice As Double
  Public lowPrice As Double
  Public closePrice As Double
  Public vol As Double
  Public openInterest As Double
 End Structure

 ''' <summary>
 ''' This record is passed with the price bars to SetMoneyManagementPriceBars and
 ''' SetRankingPriceBars. Those plug-ins therefore receive the point value, minimum move, margin and
 ''' session times together with each set of bars.
 ''' </summary>
 Public Structure exInstrumentRecord
  Public InstrumentID As Integer
  Public Symbol As String
  Public InstrumentCategory As Integer
  Public AssetClass As Integer
  Public PointValue As Double
  Public MinMove As Double
  Public Margin As Double
  Public MarginType As pmStruct.pmData.MarginTypeCode
  Public InvestmentType As pmStruct.pmData.ConversionTypeCode
  Public SessionStartTime As Integer
  Public SessionEndTime As Integer
  Public Compression As pmStruct.pmData.enumCompressionTypes
  Public BarInterval As Integer
 End Structure

 ''' <summary>What a money-management plug-in returns for one order: the quantity and a note.</summary>
 Public Structure exMMResultRecord
  ''' <summary>
  ''' MMContracts is a Double, so a quantity need not be a whole number.
  ''' </summary>
  Public MMContracts As Double
  Public MMInfo As String
 End Structure

 ''' <summary>A name/value pair a plug-in reports for tracing.</summary>
 Public Structure exTraceValue
  Public VarName As String
  ''' <summary>
  ''' VarValue is already a String, unlike exVariableValue.VarValue, which is an Object.
  ''' </summary>
  Public VarValue As String
 End Structure

 ''' <summary>A variable a ranking plug-in keeps across calls at portfolio or group level.</summary>
 Public Structure exVariableValue
  Public VarName As String
  Public VarValue As Object
 End Structure

 ''' <summary>
 ''' This is the argument of IpmRankingCalculation.SetSymbolPerformance. It splits a symbol's
 ''' figures into a realized and an unrealized set, each with investment, return, trade count and
 ''' quantity.
 ''' </summary>
 Public Structure exStrategyGroupSymbolPerformanceRecord
  Public StrategyGroupID As Integer
  Public InstrumentID As Integer
  Public Symbol As String
  Public RealizedInvestment As Double
  Public RealizedReturn As Double
  Public RealizedTradeCount As Integer
  Public RealizedQuantity As Integer
  Public UnrealizedInvestment As Double
  Public UnrealizedReturn As Double
  Public UnrealizedTradeCount As Integer
  Public UnrealizedQuantity As Integer
 End Structure

 ''' <summary>Portfolio equity on one bar, handed to portfolio stops.</summary>
 Public Structure exPortfolioEquityRecord
  ''' <summary>
  ''' This is the argument of IpmPortfolioStopCalculation.ProcessPortfolioBar. It carries both the
  ''' amount of the change (TotalEquityChange) and its percent (TotalEquityPercentChange).
  ''' </summary>
  Public BarDate As Date
  Public CashOnHand As Double
  Public Equity As Double
  Public TotalEquityChange As Double
  Public OpenAmt As Double
  Public OpenLong As Double
  Public OpenGross As Double
  Public OpenProfit As Double
  Public OpenShort As Double
  Public TotalEquityPercentChange As Double
  Public CurrentTradingStatus As exPortfolioTradingStatus
 End Structure

 ''' <summary>Equity and its change over one period (day, week, month or year).</summary>
 Public Structure exPeriodReturn
  ''' <summary>
  ''' These are the fields of ReportPeriodic.EquityPeriod without EndDate. There, Change is measured
  ''' from the previous period's equity; PctChange divides it by that equity and PctChangeFixed by
  ''' the initial capital.
  ''' </summary>
  Public StartDate As Date
  Public Equity As Double
  Public Change As Double
  Public PctChange As Double
  Public PctChangeFixed As Double

  ''' <summary>
  ''' VB names ignore case, so each parameter hides the field of the same name. The Me. prefix makes
  ''' these assignments reach the fields rather than the parameters.
  ''' </summary>
  Public Sub New(startDate As Date, equity As Double, change As Double, pctChange As Double, pctChangeFixed As Double)
   Me.StartDate = startDate
   Me.Equity = equity
   Me.Change = change
   Me.PctChange = pctChange
   Me.PctChangeFixed = pctChangeFixed
  End Sub
 End Structure

 ''' <summary>
 ''' The field names match the PeriodResult that ReportPeriodic.CalculatePeriodReturnData fills.
 ''' There, percentages are fractions, drawdowns are negative and figures that cannot be computed
 ''' are NaN. The fixed-capital figures computed there have no field here.
 ''' </summary>
 Public Structure exPeriodResult
  Public AverageDailyReturn, StdDevDailyReturn, AverageMonthlyReturn, StdDevMonthlyReturn As Double
  Public AverageAnnualReturn, StdDevAnnualReturn, AverageWeeklyReturn, StdDevWeeklyReturn As Double
  Public AverageDailyReturnPct, StdDevDailyReturnPct, AverageMonthlyReturnPct, StdDevMonthlyReturnPct As Double
  Public AverageAnnualReturnPct, StdDevAnnualReturnPct, AverageWeeklyReturnPct, StdDevWeeklyReturnPct As Double
  Public PctYearsProfitable, PctMonthsProfitable, PctWeeksProfitable, PctDaysProfitable As Double
  Public BestTwelveMonthReturn, BestTwelveMonthReturnPct As Double
  Public BestTwelveMonthReturnStart, BestTwelveMonthReturnEnd, BestTwelveMonthReturnPctStart, BestTwelveMonthReturnPctEnd As Date
  Public WorstTwelveMonthReturn, WorstTwelveMonthReturnPct As Double
  Public WorstTwelveMonthReturnStart, WorstTwelveMonthReturnEnd, WorstTwelveMonthReturnPctStart, WorstTwelveMonthReturnPctEnd As Date
  Public NumMonths, NumYears, NumWeeks, NumDays As Integer
  Public CompoundAnnualReturn, CompoundMonthlyReturn, AnnualizedSharpeRatio, ReturnNDaysOut As Double
  Public KRatio, RRR, SharpeRatio As Double
  Public MaxEquityDrawdown, AvgEquityDrawdown, StdDevEquityDrawdown As Double
  Public MaxEquityDrawdownDate As Date
  Public MaxEquityPctDrawdown, AvgEquityPctDrawdown, StdDevEquityPctDrawdown As Double
  Public MaxEquityPctDrawdownDate As Date
  Public MaxEquityRunup, AvgEquityRunup, StdDevEquityRunup As Double
  Public MaxEquityRunupDate As Date
  Public MaxEquityPctRunup, AvgEquityPctRunup, StdDevEquityPctRunup As Double
  Public MaxEquityPctRunupDate As Date
  ''' <summary>
  ''' In the matching PeriodResult fields these come only from drawdowns that recovered, and they
  ''' stay zero when none did.
  ''' </summary>
  Public AverageTimeToRecovery, AverageTimeBetweenEquityPeaks, LongestTimeBetweenEquityPeaks As TimeSpan
 End Structure

 ''' <summary>
 ''' SetTradeResults hands this to IpmCustomObjectiveVariable as one record summarising all trades,
 ''' with counts as Integer and amounts as Double.
 ''' </summary>
 Public Structure exTradeResultRecord
  Public NumTrades, NumWinningTrades, NumLosingTrades, NumSymbolsTraded As Integer
  Public NetProfit, GrossProfit, GrossLoss, PercentProfitable, ProfitFactor, WinLossRatio As Double
  Public MaxWin, MaxLoss, MaxWinPct, MaxLossPct As Double
  Public MaxTradeRunup, MaxTradeRunupPct, MaxTradeDrawdown, MaxTradeDrawdownPct As Double
  Public MaxTradeRunupDate, MaxTradeRunupPctDate, MaxTradeDrawdownDate, MaxTradeDrawdownPctDate As Date
  Public AverageTradeRunup, AverageTradeRunupPct, AverageTradeDrawdown, AverageTradeDrawdownPct As Double
  Public AverageTotalEfficiency, AverageEntryEfficiency, AverageExitEfficiency As Double
  Public AverageTrade, AverageTradeBars, AverageTradePercent As Double
  Public AverageTradeTime, AverageWinTradeTime, AverageLoseTradeTime As TimeSpan
  Public MaxConsecutiveWinners, MaxConsecutiveLosers As Integer
 End Structure

 Public Structure exTradeDetailRecord
  Public TradeNumber, InstrumentID, InstrumentCat, AssetClass, BarIndex As Integer
  Public Symbol As String
  Public PositionID, PointVal As Double
  Public TradeDate, SignalDate As Date
  Public Type As enumTradeType
  Public TradeTypeDesc As String
  Public Price, Contracts, Commissions, Profit, PercentProfit, BarsInTrade As Double
  Public TimeInTrade As TimeSpan
  Public GroupIndex, StrategyIndex As Integer
  Public StrategyName, SubStrategy, WinLoss As String
  Public OpenPrice, HighPrice, LowPrice As Double
  Public DrawDown, DrawdownPct, Runup, RunupPct As Double
  Public DrawdownDate, DrawdownPctDate, RunupDate, RunupPctDate As Date
  Public MoneyManagement, MoneyManagementType, Constraint As String
  Public RealizedPriceChange, PotentialPriceChange, EntryPrice As Double
  Public Efficiency, EntryEfficiency, ExitEfficiency As Double
  Public IsExit As Boolean
 End Structure

End Namespace
