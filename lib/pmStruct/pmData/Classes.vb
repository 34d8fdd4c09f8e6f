Namespace pmStruct.pmData

 ''' <summary>
 ''' Describes one component by its ID, texts and DLLName/DLLClass pair; PortfolioStopStrategy and
 ''' RankingStrategy hold these same five fields, next to their own settings.
 ''' </summary>
 Public Class ComponentInfo
  Public Property ComponentID As Integer
  Public Property Name As String
  Public Property Description As String
  Public Property DLLName As String
  Public Property DLLClass As String
 End Class

 Public Class ConstraintParameterRecord
  Public Property Name As String
  ''' <summary>
  ''' enumParamType gives several names to each value: NUMERIC, INT, REAL and eptDouble are all 1,
  ''' CHARACTER and STRING are 2, and TrueFalse and flag are 3. Test the number, not the name text.
  ''' </summary>
  Public Property Type As enumParamType
  Public Property Value As Object
 End Class

 ''' <summary>A strategy group's settings as kept with an execution.</summary>
 Public Class ExecSystemGroup
  Public Property SystemGroupID As Integer
  Public Property SGName As String
  Public Property DataCompression As Integer
  Public Property BarInterval As Integer
  Public Property BarsRequired As Integer
  Public Property VolumeType As Integer
  ''' <summary>
  ''' Uses the numbers of enumAssetClass and pmStruct.AssetClass (Future 1, Equity 2, FX 3). As an
  ''' Integer, it accepts other values without a check.
  ''' </summary>
  Public Property AssetClass As Integer
  Public Property RefSeries As SystemGroupReferenceSeries()
  Public Property MoneyManagementComponentID As Integer
  ''' <summary>
  ''' This is a List, while RankingParms is an array. ParameterRecord is a structure, so
  ''' MoneyManagementParms(i).Value = x does not compile: read the element, change it and store it
  ''' back. RankingParms(i).Value = x changes the array element in place.
  ''' </summary>
  Public Property MoneyManagementParms As List(Of ParameterRecord)
  Public Property RankingComponentID As Integer
  ''' <summary>
  ''' Mirrors RankingStrategy.Compression (conBarUnit), as RankingCalcCompression mirrors
  ''' CalcCompression (compression ID). The two numberings agree only on 3 (minute) and 4 (daily).
  ''' </summary>
  Public Property RankingCompression As Integer
  Public Property RankingMinuteBars As Integer
  Public Property RankingCalcCompression As Integer
  Public Property RankingCalcMinuteBars As Integer
  Public Property RankingFilterMethod As Integer
  Public Property RankingFilterLimit As Double
  Public Property RankingParms As ParameterRecord()
  Public Property RankingBarsRequired As Integer
 End Class

 Public Class PortfolioExecutionRecord
  Public Property Name As String
  Public Property BaseCurrency As String
  Public Property CurrencySymbol As String
  Public Property CurrencyFormat As String
  Public Property InitCapital As Double
  Public Property SharpePeriod As String
  Public Property RiskFreeRate As Double
  Public Property ParameterIterations As Integer
  Public Property IntradayTrading As Boolean
  Public Property ResultsSaved As Boolean
 End Class

 Public Structure PortfolioOpenOrder
  ''' <summary>
  ''' Unsigned, unlike the Integer group IDs in ExecSystemGroup and PortfolioParameterRecord.
  ''' Copying between them needs a conversion, and CUInt(-1) throws OverflowException under default
  ''' checking.
  ''' </summary>
  Public StrategyGroupID As UInteger
  Public InstrumentID As Integer
  Public PriceID As Integer
  Public Symbol As String
  Public IsEntry As Boolean
  Public IsReversal As Boolean
  Public IsLong As Boolean
  Public Quantity As Double
  Public TargetPrice As Double
  Public BarDate As Date
  Public AmountCommitted As Double
 End Structure

 Public Structure PortfolioOptimizationParameter
  Public SystemGroupIDX As Integer
  Public SystemGroupStrategyIDX As Integer
  ''' <summary>
  ''' CONSTRAINT_PARAMETER and PortfolioConstraint are both 3, and MONITOR_PARAMETER and
  ''' PortfolioStop are both 4, so either name selects the same case.
  ''' </summary>
  Public PortParameterType As enumPortfolioParameterType
  Public PName As String
  Public ParamType As Integer
  Public CurrentValue As Double
  Public CurrentIteration As Integer
  Public Iterations As Integer
  Public MinValue As Double
  Public MaxValue As Double
  ''' <summary>
  ''' This is a Double here but an Integer in ParameterRecord.ParmStep. CInt rounds half to even
  ''' (0.5 gives 0, 2.5 gives 2), so a fractional step changes when copied across.
  ''' </summary>
  Public ParmStep As Double
 End Structure

 Public Structure PortfolioStopStrategy
  Public ComponentID As Integer
  Public ComponentName As String
  Public ComponentDescr As String
  Public DLLName As String
  Public DLLClass As String
  Public Parms As ParameterRecord()
 End Structure

 Public Structure RankingStrategy
  Public ComponentID As Integer
  Public ComponentName As String
  Public ComponentDescr As String
  Public DLLName As String
  Public DLLClass As String
  ''' <summary>How often to rank (conBarUnit).</summary>
  Public Compression As Integer
  Public MinuteBars As Integer
  ''' <summary>Bars the ranking is calculated on (compression ID).</summary>
  Public CalcCompression As Integer
  Public CalcMinuteBars As Integer
  ''' <summary>
  ''' enumRankFilterMethod and FilterMethodType both number percentile 1. Only the first names 0
  ''' (None), which is also the value in a new RankingStrategy.
  ''' </summary>
  Public FilterMethod As Integer
  Public FilterLimit As Double
  Public Parms As ParameterRecord()
  Public BarsRequired As Integer
 End Structure

 Public Structure RollRateRequest
  Public rrID As Integer
  Public Symbol As String
 End Structure

 Public Class SystemGroupPriceIDS
  Public Property InstrumentID As Integer
  Public Property PriceID As Integer
 End Class

 Public Class SystemGroupStrategy
  Public Property StrategyInstId As Integer
  Public Property Name As String
  Public Property StrategyType As String
  Public Property StrategyVersion As String
  Public Property StrategyDLLName As String
  Public Property StrategyDLLClass As String
  ''' <summary>
  ''' An IEnumerable may be a deferred query that reruns on each enumeration; call ToList before
  ''' iterating it more than once.
  ''' </summary>
  Public Property Parameters As IEnumerable(Of SystemGroupStrategyParameter)
 End Class

 Public Class SystemGroupStrategyParameter
  Public Property Name As String
  Public Property Descr As String
  Public Property ParamType As enumParamType
  Public Property InstanceValue As Object
  Public Property Ranged As Boolean
 End Class

 Public Class WalkForwardOptimizationSymbolBars
  Public Property Symbol As String
  Public Property SystemGroupIDX As Integer
  Public Property NumberOfBars As Long
 End Class

 ''' <summary>
 ''' The measures line up with enumWalkForwardObjectiveType: NET_PROFIT 0, PROFIT_FACTOR 1,
 ''' AVG_TRADE 2, SHARPE_RATIO 3 and CUSTOM 4 (CustomObjective). Each camel-case alias takes the
 ''' value of the name before it, so NetProfit is 0 and ProfitFactor is 1.
 ''' </summary>
 Public Class WalkForwardResultRecord
  Public Property ParameterXML As String
  Public Property NetProfit As Double
  Public Property OpenPositionProfit As Double
  Public Property AverageTrade As Double
  Public Property ProfitFactor As Double
  Public Property SharpeRatio As Double
  Public Property CustomObjective As Double
 End Class

End Namespace
