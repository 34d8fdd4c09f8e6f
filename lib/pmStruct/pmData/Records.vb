Namespace pmStruct.pmData

 ''' <summary>
 ''' Has two legs, 1 and 2. Each leg has an instrument, symbol and price ID, a matching Ask
 ''' instrument, symbol and price ID, and its own InversePrice flag.
 ''' </summary>
 Public Structure CurrencyExchangeRecord
  Public ExchangeRateID As Integer
  Public IsDailyRate As Boolean
  Public BaseSymbol As String
  Public ExchangeSymbol As String
  Public InversePrice1 As Boolean
  Public InstrumentID1 As Integer
  Public Symbol1 As String
  Public PriceID1 As Integer
  Public InstrumentAskID1 As Integer
  Public SymbolAsk1 As String
  Public PriceAskID1 As Integer
  Public InversePrice2 As Boolean
  Public InstrumentID2 As Integer
  Public Symbol2 As String
  Public PriceID2 As Integer
  Public InstrumentAskID2 As Integer
  Public SymbolAsk2 As String
  Public PriceAskID2 As Integer
 End Structure

 Public Structure EquityCalcRecord
  Public BarDate As Date
  Public Equity As Double
  Public Change As Double
  Public PctChange As Double
 End Structure

 Public Structure RunupDrawdownCalcRecord
  Public StartDate As Date
  Public EndDate As Date
  Public RecoveryDate As Date
  Public High As Double
  Public Low As Double
 End Structure

 ''' <summary>
 ''' Here PositionType names both the field and its enum. LongPosition (0) is the default, and
 ''' ShortPosition and SHORT are both 1.
 ''' </summary>
 Public Structure HistoricalPosition
  Public PositionID As Integer
  Public PositionType As PositionType
  Public Contracts As Double
  Public Price As Double
  Public Commission As Double
  Public StrategyName As String
  Public SubStrategy As String
  Public IsOpen As Boolean
  Public EntryGrpPriceBar As Integer
  Public EntryDate As Date
  Public ExitGrpPriceBar As Integer
  Public ExitDate As Date
  Public Profit As Double
  Public ExitPrice As Double
  Public BarsInPosition As Integer
 End Structure

 Public Structure InstrumentBasedReferenceInstrumentRecord
  Public UseDefault As Boolean
  Public ReferenceSymbol As String
  Public TradingSymbol As String
 End Structure

 Public Structure InstrumentRecord
  Public ID As Integer
  Public Symbol As String
  Public SymbolRoot As String
  ''' <summary>
  ''' Uses InstrumentType's category numbers, Futures 0 to Cash 7, where Forex 6 equals
  ''' enumInstrumentCategory.Currency. AssetClass uses enumAssetClass's 1 to 3.
  ''' </summary>
  Public InstrumentCategory As Integer
  Public PriceSourceID As Integer
  Public PointValue As Double
  Public MinMove As Double
  Public BaseCurrency As String
  Public Margin As Double
  ''' <summary>
  ''' MarginTypeCode has only Percent, which is 0, so every record reads as Percent unless another
  ''' number is cast in.
  ''' </summary>
  Public MarginType As MarginTypeCode
  Public ConversionRateID As Integer
  Public AssetClass As Integer
  Public DisplayType As Integer
  ''' <summary>
  ''' ConversionTypeCode's Direct (0) is the default for a new record; values 1 and 2 each carry two
  ''' names.
  ''' </summary>
  Public InvestmentType As ConversionTypeCode
  Public SessionStartTime As Integer
  Public SessionEndTime As Integer
  Public RegularSession As String
  Public Description As String
  Public Exchange As String
 End Structure

 Public Structure PriceBarRecord
  Public PriceDate As Date
  Public openPrice As Double
  Public highPrice As Double
  Public lowPrice As Double
  Public closePrice As Double
  Public vol As Double
  Public openInterest As Double
 End Structure

 Public Structure PriceRankRecord
  Public ID As Integer
  Public RankPosition As Double
  Public RankPercentile As Double
  Public RankValue As Double
  Public AllowTrading As Boolean
  Public ValidRank As Boolean
  Public NewRanking As Boolean
 End Structure

 Public Structure PriceRecord
  Public ID As Integer
 End Structure

 Public Structure ReferenceSeriesRecord
  Public DataIndex As Integer
  Public OverrideDefaultInterval As Boolean
  ''' <summary>
  ''' enumCompressionTypes starts at 1 (Tick), so a new record has Compression 0, which matches none
  ''' of its names, until it is set. Minutes and Minute are both 3.
  ''' </summary>
  Public Compression As enumCompressionTypes
  Public Minutes As Integer
  Public UseTradingInstrument As Boolean
  ''' <summary>
  ''' Nothing in a new record; check it before reading Length.
  ''' </summary>
  Public InstBasedReference As InstrumentBasedReferenceInstrumentRecord()
  Public ReferenceSymbol As String
 End Structure

 Public Structure RollRateRecord
  Public RateDate As Date
  Public LongRate As Double
  Public ShortRate As Double
 End Structure

 ''' <summary>
 ''' Holds arrays where ReferenceSeriesRecord holds single values. All four arrays are Nothing in a
 ''' new value, and nothing here ties their lengths together.
 ''' </summary>
 Public Structure SystemGroupReferenceSeries
  Public DataIndex As Integer
  Public OverrideDefaultInterval As Boolean
  Public TradingInstrumentID As Integer()
  Public CompressionID As enumCompressionTypes()
  Public Minutes As Integer()
  Public PriceID As Integer()
 End Structure

 Public Structure TraceLogRecord
  Public ContextID As Integer
  Public Context2ID As Integer
  Public BarDate As Date
  Public LogString As String
 End Structure

 Public Structure UserFunctionRecord
  Public Name As String
  Public FunctionCode As String
  Public ReturnType As String
 End Structure

 ''' <summary>
 ''' A structure, so assigning it (for example into PortfolioParameterRecord.Parm) copies every
 ''' field. Value and DefaultValue are Object, so the copy shares the reference they hold, while
 ''' changes to CurVal, Min or Max stay with the copy.
 ''' </summary>
 Public Structure ParameterRecord
  Public Name As String
  Public Description As String
  Public Type As enumParamType
  Public Value As Object
  Public DefaultValue As Object
  Public Ranged As Boolean
  Public CurVal As Double
  Public Min As Double
  Public Max As Double
  ''' <summary>
  ''' This is an Integer, while PortfolioOptimizationParameter.ParmStep is a Double, so a fractional
  ''' step is rounded when moved between them.
  ''' </summary>
  Public ParmStep As Integer
 End Structure

 Public Structure PortfolioParameterRecord
  Public SystemGroupId As Integer
  Public SystemGroupName As String
  Public StrategyInstanceId As Integer
  Public StrategyName As String
  Public Parm As ParameterRecord
 End Structure

 ' Named only as types by the callers.
 Public Class SystemGroupAllocationRecord
 End Class

 Public Class SystemGroupPriceRequest
 End Class

 Public Class InstrumentCommissionSlippageDefaultRecord1
 End Class

 Public Class InstrumentDefaultQuantityRecord
 End Class

 Public Class StrategyRecord
 End Class

End Namespace
