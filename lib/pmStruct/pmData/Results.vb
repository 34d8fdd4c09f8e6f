Namespace pmStruct.pmData

 ''' <summary>
 ''' Most measures come as an amount and a Pct figure for each period (daily, weekly, monthly,
 ''' annual); the Fixed group adds Pct forms only. Unset Date properties hold Date.MinValue and
 ''' unset TimeSpan properties hold TimeSpan.Zero, so check for these before reporting.
 ''' </summary>
 Public Class PeriodResult
  Public Property AverageDailyReturn As Double
  Public Property StdDevDailyReturn As Double
  Public Property AverageMonthlyReturn As Double
  Public Property StdDevMonthlyReturn As Double
  Public Property AverageAnnualReturn As Double
  Public Property StdDevAnnualReturn As Double
  Public Property AverageWeeklyReturn As Double
  Public Property StdDevWeeklyReturn As Double
  Public Property AverageDailyReturnPct As Double
  Public Property StdDevDailyReturnPct As Double
  Public Property AverageMonthlyReturnPct As Double
  Public Property StdDevMonthlyReturnPct As Double
  Public Property AverageAnnualReturnPct As Double
  Public Property StdDevAnnualReturnPct As Double
  Public Property AverageWeeklyReturnPct As Double
  Public Property StdDevWeeklyReturnPct As Double
  Public Property PctYearsProfitable As Double
  Public Property PctMonthsProfitable As Double
  Public Property PctWeeksProfitable As Double
  Public Property PctDaysProfitable As Double
  ''' <summary>
  ''' Best and worst twelve-month returns each have their own start and end dates, kept separately
  ''' for the amount and the Pct figure. The two can therefore describe different windows.
  ''' </summary>
  Public Property BestTwelveMonthReturn As Double
  Public Property BestTwelveMonthReturnPct As Double
  Public Property BestTwelveMonthReturnStart As Date
  Public Property BestTwelveMonthReturnEnd As Date
  Public Property BestTwelveMonthReturnPctStart As Date
  Public Property BestTwelveMonthReturnPctEnd As Date
  Public Property WorstTwelveMonthReturn As Double
  Public Property WorstTwelveMonthReturnPct As Double
  Public Property WorstTwelveMonthReturnStart As Date
  Public Property WorstTwelveMonthReturnEnd As Date
  Public Property WorstTwelveMonthReturnPctStart As Date
  Public Property WorstTwelveMonthReturnPctEnd As Date
  Public Property NumMonths As Integer
  Public Property NumYears As Integer
  Public Property NumWeeks As Integer
  Public Property NumDays As Integer
  Public Property CompoundAnnualReturn As Double
  Public Property CompoundMonthlyReturn As Double
  Public Property AnnualizedSharpeRatio As Double
  Public Property ReturnNDaysOut As Double
  Public Property KRatio As Double
  Public Property RRR As Double
  Public Property SharpeRatio As Double
  Public Property MaxEquityDrawdown As Double
  Public Property AvgEquityDrawdown As Double
  Public Property StdDevEquityDrawdown As Double
  Public Property MaxEquityDrawdownDate As Date
  Public Property MaxEquityPctDrawdown As Double
  Public Property AvgEquityPctDrawdown As Double
  Public Property StdDevEquityPctDrawdown As Double
  Public Property MaxEquityPctDrawdownDate As Date
  Public Property MaxEquityRunup As Double
  Public Property AvgEquityRunup As Double
  Public Property StdDevEquityRunup As Double
  Public Property MaxEquityRunupDate As Date
  Public Property MaxEquityPctRunup As Double
  Public Property AvgEquityPctRunup As Double
  Public Property StdDevEquityPctRunup As Double
  Public Property MaxEquityPctRunupDate As Date
  ''' <summary>
  ''' These are TimeSpans; to average several of them, sum their Ticks and build the result with
  ''' TimeSpan.FromTicks.
  ''' </summary>
  Public Property AverageTimeToRecovery As TimeSpan
  Public Property AverageTimeBetweenEquityPeaks As TimeSpan
  Public Property LongestTimeBetweenEquityPeaks As TimeSpan
  Public Property MaxFixedEquityPctDrawdown As Double
  Public Property MaxFixedEquityPctDrawdownDate As Date
  Public Property AvgFixedEquityPctDrawdown As Double
  Public Property StdDevFixedEquityPctDrawdown As Double
  Public Property MaxFixedEquityPctRunup As Double
  Public Property MaxFixedEquityPctRunupDate As Date
  Public Property AvgFixedEquityPctRunup As Double
  Public Property StdDevFixedEquityPctRunup As Double
  Public Property AverageAnnualFixedReturnPct As Double
  Public Property StdDevAnnualFixedReturnPct As Double
  Public Property AverageMonthlyFixedReturnPct As Double
  Public Property StdDevMonthlyFixedReturnPct As Double
  Public Property AverageWeeklyFixedReturnPct As Double
  Public Property StdDevWeeklyFixedReturnPct As Double
  Public Property AverageDailyFixedReturnPct As Double
  Public Property StdDevDailyFixedReturnPct As Double
  ''' <summary>
  ''' The Fixed twelve-month figures have a start date but no end date, unlike the amount and Pct
  ''' figures.
  ''' </summary>
  Public Property BestTwelveMonthFixedReturnPctStart As Date
  Public Property BestTwelveMonthFixedReturnPct As Double
  Public Property WorstTwelveMonthFixedReturnPctStart As Date
  Public Property WorstTwelveMonthFixedReturnPct As Double
 End Class

 ''' <summary>
 ''' Type defaults to 0, which is EnterLong (also LONG_ENTRY, Buy and BuyToOpen), so a fresh
 ''' TradeRecord reads as a long entry until Type is set. IsExit is a separate field that nothing
 ''' here keeps in step with Type.
 ''' </summary>
 Public Structure TradeRecord
  Public InstrumentID As Integer
  Public IsExit As Boolean
  Public EntryEfficiency As Double
  Public ExitEfficiency As Double
  Public Efficiency As Double
  Public Profit As Double
  Public DrawDown As Double
  Public DrawdownPct As Double
  Public PercentProfit As Double
  Public Runup As Double
  Public RunupPct As Double
  Public TradeDate As Date
  Public SignalDate As Date
  Public Symbol As String
  ''' <summary>
  ''' InstrumentCat takes InstrumentRecord.InstrumentCategory's numbers, and AssetClass takes
  ''' enumAssetClass's (Future 1, Equity 2, FX 3).
  ''' </summary>
  Public InstrumentCat As Integer
  Public AssetClass As Integer
  Public TradeTypeDesc As String
  Public Price As Double
  Public Contracts As Double
  Public Commissions As Double
  ''' <summary>
  ''' BarsInTrade counts bars as a Double, while HistoricalPosition.BarsInPosition is an Integer.
  ''' TimeInTrade holds the same span as a TimeSpan.
  ''' </summary>
  Public BarsInTrade As Double
  Public WinLoss As String
  Public DrawdownDate As Date
  Public DrawdownPctDate As Date
  Public RunupDate As Date
  Public RunupPctDate As Date
  Public HighPrice As Double
  Public LowPrice As Double
  Public OpenPrice As Double
  Public TimeInTrade As TimeSpan
  ''' <summary>
  ''' This is a Double here but an Integer in HistoricalPosition.PositionID. Converting back with
  ''' CInt rounds half to even and throws OverflowException outside the Integer range.
  ''' </summary>
  Public PositionID As Double
  Public TradeNumber As Integer
  Public StrategyName As String
  Public SubStrategy As String
  Public MoneyManagement As String
  Public MoneyManagementType As String
  Public Constraint As String
  Public PointVal As Double
  Public BarIndex As Integer
  ''' <summary>
  ''' TradeType gives four names to each value: 0 enters long, 1 exits long, 2 enters short and 3
  ''' exits short. PositionType numbers long 0 and short 1, so the two enums cannot be cast into
  ''' each other.
  ''' </summary>
  Public Type As TradeType
  Public GroupIndex As Integer
  Public StrategyIndex As Integer
  Public RealizedPriceChange As Double
  Public PotentialPriceChange As Double
  Public EntryPrice As Double
  Public RollAmount As Double
 End Structure

 ''' <summary>
 ''' NumTrades, NumWinningTrades and NumLosingTrades are Doubles, while the consecutive winner and
 ''' loser counts are Integers. A new record holds zero in all of them, so a Double ratio such as 0
 ''' / 0 taken from it gives NaN rather than an exception.
 ''' </summary>
 Public Structure TradeResultRecord
  Public NumTrades As Double
  Public AverageTradeDrawdown As Double
  Public AverageTradeDrawdownPct As Double
  Public AverageTradePercent As Double
  Public AverageTradeRunup As Double
  Public AverageTradeRunupPct As Double
  ''' <summary>
  ''' Average time is kept twice, as a TimeSpan and as seconds, for all trades, winners and losers.
  ''' The fields are independent, so set both; for example, 90 seconds is TimeSpan.FromSeconds(90)
  ''' alongside 90.
  ''' </summary>
  Public AverageTradeTime As TimeSpan
  Public AverageTradeSeconds As Double
  Public NumSymbolsTraded As Integer
  Public AverageEntryEfficiency As Double
  Public StdDevEntryEfficiency As Double
  Public AverageExitEfficiency As Double
  Public StdDevExitEfficiency As Double
  Public AverageTotalEfficiency As Double
  Public StdDevTotalEfficiency As Double
  Public AverageTrade As Double
  Public StdDevTrade As Double
  Public StdDevTradeDrawdown As Double
  Public StdDevTradeDrawdownPct As Double
  Public StdDevTradePct As Double
  Public StdDevTradeRunup As Double
  Public StdDevTradeRunupPct As Double
  ''' <summary>
  ''' The tmp fields sit in the record with the results, so they are copied, compared and passed
  ''' along with it like any other field.
  ''' </summary>
  Public tmpNumEntryEfficiency As Double
  Public tmpNumExitEfficiency As Double
  Public tmpNumEfficiency As Double
  Public PercentProfitable As Double
  Public NumWinningTrades As Double
  Public GrossLoss As Double
  Public ProfitFactor As Double
  ''' <summary>
  ''' CommissionPaid sits beside separate fields for futures, currencies and equities; each is set
  ''' on its own.
  ''' </summary>
  Public CommissionPaid As Double
  Public CommissionPaidOnFutures As Double
  Public GrossProfit As Double
  Public CommissionPaidOnCurrencies As Double
  Public CommissionPaidOnEquities As Double
  Public OpenPositionGrossProfit As Double
  Public OpenPositionGrossLoss As Double
  Public OpenPositionProfit As Double
  Public NumLosingTrades As Double
  Public WinLossRatio As Double
  Public tScore As Double
  Public Significance As Boolean
  Public AverageLoseTradeTime As TimeSpan
  Public AverageLoseTradeSeconds As Double
  Public AverageWinTradeTime As TimeSpan
  Public AverageWinTradeSeconds As Double
  Public AverageTradeBars As Double
  Public MaxLoss As Double
  Public NetProfit As Double
  Public MaxTradeDrawdown As Double
  Public MaxConsecutiveWinners As Integer
  Public MaxWin As Double
  Public MaxWinPct As Double
  Public MaxConsecutiveLosers As Integer
  Public Symbol As String
  Public MaxLossPct As Double
  Public MaxTradeRunup As Double
  ''' <summary>
  ''' Each maximum run-up and drawdown, in amount and Pct, has its own date field, which holds
  ''' Date.MinValue until it is set.
  ''' </summary>
  Public MaxTradeRunupDate As Date
  Public MaxTradeRunupPct As Double
  Public MaxTradeRunupPctDate As Date
  Public MaxTradeDrawdownDate As Date
  Public MaxTradeDrawdownPct As Double
  Public MaxTradeDrawdownPctDate As Date
  Public InstrumentID As Integer
  ''' <summary>
  ''' These tmp counterparts of MaxConsecutiveLosers and MaxConsecutiveWinners are Integers like
  ''' them and start at zero in a new record.
  ''' </summary>
  Public tmpMaxConsecutiveLosers As Integer
  Public tmpMaxConsecutiveWinners As Integer
 End Structure

End Namespace
