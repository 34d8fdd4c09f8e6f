Namespace pmStruct.pmData

 ' Compression IDs: one numbering for enumCompression, enumCompressionTypes and conBarUnit
 ' (stored in the database as a price variable's / group's / reference series' compression).
 Public Enum enumCompression
  Tick = 1
  Minute = 3
  EOD = 4
 End Enum

 Public Enum enumCompressionTypes
  Tick = 1
  Second = 2
  Minutes = 3
  Minute = 3
  Daily = 4
 End Enum

 Public Enum conBarUnit
  None = 0
  Minute = 3
  Daily = 4
  Weekly = 5
  MonthEnd = 6
 End Enum

 Public Enum enumTradingMode
  Backtest = 0
  meBacktesting = 0
  GeneticOptimization = 1
  meGAOptimization = 1
  WalkForward = 2
  WalkForwardOptimization = 3
  Simulation = 4
  LIVE = 5
  pmLive = 5
  pmRealTime = 6
 End Enum

 Public Enum AnalysisType
  Normal = 0
  Optimization = 1
  Genetic = 2
  WalkForward = 3
 End Enum

 ' The number of a BarBackReportAction (pcPortfolio.ResultsAndStops.vb) read back as an ActionType by pcResults.ActionDescription;
 ' each value is the action whose description text matches that order (e.g. LIMIT_EXIT_LONG = 6 reads "sell at price or higher").
 Public Enum ActionType
  ExitLong = 0
  CoverShortNextOpen = 1
  EnterShortOnLimit = 2
  EnterShortOnStop = 3
  ExitLongNextClose = 4
  ExitShortNextOpen = 5
  ExitLongOnStop = 6
  ExitLongOnLimit = 7
  ExitShortNextClose = 8
  SellShort = 9
  ExitShortOnStop = 10
  ExitShortOnLimit = 11
  EnterLongNextClose = 12
  EnterLongNextOpen = 13
  EnterLongOnStop = 14
  EnterLongOnLimit = 15
 End Enum

 Public Enum BarBackReportAction
  ENTER_LONG = 0
  OPEN_ENTER_LONG = 1
  LIMIT_ENTER_LONG = 2
  STOP_ENTER_LONG = 3
  EXIT_LONG = 4
  OPEN_EXIT_LONG = 5
  LIMIT_EXIT_LONG = 6
  STOP_EXIT_LONG = 7
  ENTER_SHORT = 8
  OPEN_ENTER_SHORT = 9
  LIMIT_ENTER_SHORT = 10
  STOP_ENTER_SHORT = 11
  EXIT_SHORT = 12
  OPEN_EXIT_SHORT = 13
  LIMIT_EXIT_SHORT = 14
  STOP_EXIT_SHORT = 15
 End Enum

 ' How an instrument's price converts to the base currency: DIVISOR/Units converts both legs at their own rates,
 ' MULTIPLIER/Amount only the difference at the current rate (pcEquity, pcPositions).
 Public Enum ConversionTypeCode
  Direct = 0
  DIVISOR = 1
  Units = 1
  MULTIPLIER = 2
  Amount = 2
 End Enum

 ' Asset class of a group or instrument: Future 1, Equity 2, FX 3 (see eAssetClassOrSecType).
 Public Enum enumAssetClass
  Future = 1
  Equity = 2
  FX = 3
 End Enum

 Public Enum enumBACKTESTLOG_GROUP_TYPE
  BACKTESTLOG_GROUP_CONSTRAINT
 End Enum

 ' pcConstraint logs into the constraint trace log (enumTraceLogType.meLogPE).
 Public Enum enumBACKTESTLOG_ITEM_TYPE
  BACKTESTLOG_LOGVALUE_STRING = 2
 End Enum

 ' Method codes 0..4 as pcResults reports them; the Comm* names are pcGroup's names for the same methods.
 Public Enum enumCommissionMethod
  PerContract = 0
  CommPerShare = 0
  PerFuture = 1
  CommPerTrade = 1
  Percent = 2
  CommPercentOfTrade = 2
  PerFutureAndPercent = 3
  CommFixedAndPercent = 3
  MaxPerFutureAndPercent = 4
  CommBestOf = 4
 End Enum

 Public Enum enumComponentType
  CustomObjective = 1
 End Enum

 ' The ct* names (ConstraintMaker, XML) and the Constrain*/MaxPositions* names (pcConstraintsFactory, database)
 ' share values where they name the same constraint: *Pct = *ToEquity, *Total = *ToFixed.
 Public Enum enumConstraintType
  NotSet = 0
  ctNone = 0
  ConstrainMarginPct = 1
  ctMarginToEquity = 1
  ConstrainMarginTotal = 2
  ctMarginToFixed = 2
  ConstrainNetLongPct = 3
  ctLongPosToEquity = 3
  ConstrainNetLongTotal = 4
  ctLongPosToFixed = 4
  ConstrainNetShortPct = 5
  ctShortPosToEquity = 5
  ConstrainNetShortTotal = 6
  ctShortPosToFixed = 6
  ConstrainGrossPosnPct = 7
  ctGrossPosToEquity = 7
  ConstrainGrossPosnTotal = 8
  ctGrossPosToFixed = 8
  MaxPositions = 9
  ctMaxNumOpenPos = 9
  MaxPositionsPerSymbol = 10
  ctMaxNumPosPerSym = 10
  ctOpenPosToEquity = 11
  ctOpenPosToFixed = 12
  ConstrainStopToCloseFactor = 13
  ConstrainNetWorst = 14
  PortfolioStop = 15
  StopTrading = 16
 End Enum

 Public Enum enumDenomType
  NotSet = 0
  denNone = 0
  SystemCurrencyEquity = 1
  denEquity = 1
  TotalVar = 2
  denFixed = 2
 End Enum

 ' Instrument category (InstrumentRecord.InstrumentCategory); Currency is the Forex category.
 Public Enum enumInstrumentCategory
  Currency = 6
 End Enum

 ' One value per kind of parameter; the other names are the callers' names for the same kind
 ' (the first name of each value is the one ToString gives).
 Public Enum enumParamType
  NUMERIC = 1
  INT = 1
  REAL = 1
  IntegerType = 1
  LongParam = 1
  eptDouble = 1
  eptIntegerNonneg = 1
  value = 1
  CHARACTER = 2
  [STRING] = 2
  TrueFalse = 3
  eptBooleanT = 3
  flag = 3
  EXPRESSION = 4
 End Enum

 Public Enum enumPortfolioParameterType
  Strategy = 0
  RANKING_PARAMETER = 1
  MONEY_MANAGEMENT_PARAMETER = 2
  CONSTRAINT_PARAMETER = 3
  PortfolioConstraint = 3
  MONITOR_PARAMETER = 4
  PortfolioStop = 4
 End Enum

 Public Enum enumPriceSource
  RollRate = 1
 End Enum

 Public Enum enumRankFilterMethod
  None = 0
  Percentile = 1
 End Enum

 Public Enum FilterMethodType
  Percentile = 1
 End Enum

 Public Enum enumRatioType
  NotSet = 0
  rtNone = 0
  RatioMargin = 1
  rtMargin = 1
  RatioNetLong = 2
  rtLongPos = 2
  RatioNetShort = 3
  rtShortPos = 3
  RatioGrossPosn = 4
  rtGrossPos = 4
  rtNetOpenPos = 5
  RatioStopToClose = 6
 End Enum

 Public Enum enumStrategyType
  EasyLanguage = 0
  StrategyDllType1 = 0
  DLL_INTERFACE = 1
  BuiltinStrategy = 2
  StandardStrategyType1 = 3
 End Enum

 Public Enum enumTraceLogType
  ' pcResults stores the four logs under the names Annotation, Debug, Info and Error.
  meLogMM = 1
  meLogPE = 2
  meLogRank = 3
  meLogPS = 4
  Annotation = 1
  Debug = 2
  Info = 3
  [Error] = 4
 End Enum

 Public Enum enumWalkForwardObjectiveType
  NET_PROFIT
  NetProfit = NET_PROFIT
  PROFIT_FACTOR
  ProfitFactor = PROFIT_FACTOR
  AVG_TRADE
  AvgTrade = AVG_TRADE
  SHARPE_RATIO
  SharpeRatio = SHARPE_RATIO
  CUSTOM
 End Enum

 ' Passed as a trace log type (pcPortfolio.AddTraceLog): portfolio stop events go to the portfolio stop log.
 Public Enum eventAction
  PortfolioStops = enumTraceLogType.meLogPS
 End Enum

 ' Instrument category numbers (InstrumentRecord.InstrumentCategory), except Currency, which pcPositions
 ' compares with an instrument's asset class (enumAssetClass.FX).
 Public Enum InstrumentType
  Futures = 0
  Stock = 2
  Currency = 3
  Index = 4
  ETF = 5
  Forex = 6
  Cash = 7
 End Enum

 Public Enum MarginTypeCode
  Percent
 End Enum

 Public Enum PositionType
  LongPosition = 0
  ShortPosition = 1
  [SHORT] = 1
 End Enum

 Public Enum RoundingMethod
  None
 End Enum

 ' pcPositions compares CInt(TSEngineWrapper.OrderFillTypeEnum) with these values.
 Public Enum SignalType
  NoSignalType = 0
  Immediate = 1
  ExitOnOpen = 2
  MarketOnClose = 3
  MarketOnStop = 4
  StopOrderPriorCloseLevel = 5
  Reversal = 6
 End Enum

 Public Enum TradeType
  EnterLong = 0
  LONG_ENTRY = 0
  Buy = 0
  BuyToOpen = 0
  ExitLong = 1
  LONG_EXIT = 1
  Sell = 1
  SellToClose = 1
  EnterShort = 2
  SHORT_ENTRY = 2
  SellShort = 2
  SellToOpen = 2
  ExitShort = 3
  SHORT_EXIT = 3
  BuyToCover = 3
  BuyToClose = 3
 End Enum

End Namespace
