' STAND-IN. The real namespace TSEngineWrapper belongs to a trading platform's analysis engine that cannot be had
' here. This file holds the plain types the library hands to the engine (portfolio, groups, securities,
' strategies, properties) and gets back from it (order events, bar events, summaries, errors); EngineSession.vb
' holds the session that runs them.

Namespace TSEngineWrapper

 ''' <summary>
 ''' Value types that the engine session fills and reads. Each group property class passes its
 ''' constructor arguments, in order, to Values. CStrategyGroup.Setting returns Values(i) of the
 ''' last property of that type added, or Nothing when there is none. So for
 ''' PropertyTradeSizeDollarsPerTrade, index 0 is the dollars, 1 the minimum quantity and 2 the
 ''' round-down step. CTradeOrderEvent sets OrderDirection once, from the entry and side flags: an
 ''' entry buys when long, and an exit buys when it closes a short. RuntimeEventData only records
 ''' commands: a later AddCmdSetOrder replaces the earlier list, while ClosePositions and
 ''' StrategyInputs keep growing. A Bar HistoryRange leaves StartDate at its default, and the other
 ''' range types leave BarCount at 0.
 ''' </summary>
 Public Class BacktestAbortedException
  Inherits Exception
  Public Sub New(message As String)
   MyBase.New(message)
  End Sub
 End Class

 ''' <summary>Data holds one ErrorDetails per failed security.</summary>
 Public Class InternalEngineException
  Inherits Exception
  Public Sub New(message As String, inner As Exception)
   MyBase.New(message, inner)
  End Sub
 End Class

 Public Class ErrorDetails
  Public ReadOnly Property SecurityID As UInteger
  Public ReadOnly Property Message As String
  Friend Sub New(id As UInteger, text As String)
   SecurityID = id
   Message = text
  End Sub
 End Class

 ' Numbered as pmStruct's instrument category, conBarUnit and enumCompressionTypes.
 Public Enum CategoryType
  Forex = 6
 End Enum

 Public Enum DataCompressionTypeEnum
  cdDcWeekly = 5
  cdDcMonthly = 6
 End Enum

 Public Enum OrderDirectionEnum
  odBuy
  odSell
 End Enum

 Public Enum OrderFillTypeEnum
  OrderOnClose
  OpenPriceExitOrder
  ClosePriceExitOrder
  OpenStopExitOrder
  CloseStopExitOrder
  LimitExitOrder
  FullExitOrder
  OrderOnOpenReversal
  ReversalEntry
  fillReverse
  ofReversal
  Limit_order
  Stop_order
 End Enum

 Public Enum PendingDataWaitOptionEnum
  PDCO_WaitForUserPosting
 End Enum

 Public Enum PositionPyramidingMode
  OnePosition
  AnyEntrySignal
  DifferentEntrySignal
 End Enum

 Public Enum PriceStreamTypeEnum
  PriceBar
  LookInsideBar
 End Enum

 ' The library flushes its four trace logs (pmStruct.pmData.enumTraceLogType 1 to 4) by these numbers.
 Public Enum tsEngineLogLevel
  LOG_TRADES = 1
  LOG_GROUP_RESULTS = 2
  LOG_EQUITY = 3
  LOG_BANDT = 4
 End Enum

 Public Structure SecurityID
  Public Value As UInteger
  Public Sub New(id As UInteger)
   Value = id
  End Sub
 End Structure

 Public Class DataCompressionType
  Public Enum enumCompressionType
   Tick = 1
   Second = 2
   Minute = 3
   Daily = 4
  End Enum

  Public Property Count As Integer
  Public ReadOnly Property Type As enumCompressionType

  Public Sub New(barCount As Integer, compression As enumCompressionType)
   Count = barCount
   Type = compression
  End Sub

  ''' <summary>The values are numbered as pmStruct's, so the conversion keeps the number.</summary>
  Public Shared Function ConvertFromPM(compression As pmStruct.pmData.enumCompressionTypes) As enumCompressionType
   Return CType(CInt(compression), enumCompressionType)
  End Function
 End Class

 ''' <summary>Dates from StartDate to EndDate, or the last BarCount bars up to EndDate when BarCount is above 0.</summary>
 Public Class HistoryRange
  Public Enum RangeType
   Bar
   Week
   Month
   Year
  End Enum

  Friend ReadOnly StartDate, EndDate As Date
  Friend ReadOnly BarCount As Long

  Public Sub New(startDate As Date, endDate As Date)
   Me.StartDate = startDate
   Me.EndDate = endDate
  End Sub

  Public Sub New(endDate As Date, type As RangeType, count As Long)
   Me.EndDate = endDate
   Select Case type
    Case RangeType.Bar : BarCount = count
    Case RangeType.Week : StartDate = endDate.AddDays(-7 * count)
    Case RangeType.Month : StartDate = endDate.AddMonths(CInt(-count))
    Case RangeType.Year : StartDate = endDate.AddYears(CInt(-count))
   End Select
  End Sub
 End Class

 Public Class TradingSession
  Public ReadOnly Property Start As Date
  Public ReadOnly Property [End] As Date
  Public ReadOnly Property Reset As Boolean
  Friend Sub New(sessionStart As Date, sessionEnd As Date, isReset As Boolean)
   Start = sessionStart
   [End] = sessionEnd
   Reset = isReset
  End Sub
 End Class

 Public Class CSecurity
  Public Property ID As SecurityID
  Public Property Name As String
  Public Property DataCompression As DataCompressionType
  Public Property Range As HistoryRange
  Public Property SessionName As String
  Friend ReadOnly References As New List(Of CSecurity)

  Public Sub AddReferenceSymbol(symbol As CSecurity)
   References.Add(symbol)
  End Sub
 End Class

 Public Class CStrategyInput
  Public Property Name As String
  Public Property Value As String
 End Class

 Public Class CStrategy
  Friend ReadOnly Name As String
  Friend ReadOnly Inputs As New List(Of CStrategyInput)

  Public Sub New(strategyName As String)
   Name = strategyName
  End Sub

  ''' <summary>Adds the input, or sets the value of the input of that name.</summary>
  Public Sub AddInput(input As CStrategyInput)
   Dim known As CStrategyInput = Inputs.Find(Function(i) String.Equals(i.Name, input.Name, StringComparison.OrdinalIgnoreCase))
   If known Is Nothing Then Inputs.Add(input) Else known.Value = input.Value
  End Sub
 End Class

 ''' <summary>A group property keeps the values it was made with, in constructor order.</summary>
 Public MustInherit Class CStrategyGroupProperty
  Friend ReadOnly Values As Object()
  Protected Sub New(ParamArray v As Object())
   Values = v
  End Sub
 End Class

 Public Class Commission
  Public Enum CalculationMode
   CostModelPerOrder
   CostModelPerShare
  End Enum
  Friend ReadOnly Mode As CalculationMode, Amount As Double
  Public Sub New(m As CalculationMode, value As Double)
   Mode = m
   Amount = value
  End Sub
 End Class

 Public Class Slippage
  Public Enum eSlippageCalcMode
   CostModelPerOrder
   CostModelPerShare
  End Enum
  Friend ReadOnly Mode As eSlippageCalcMode, Amount As Double
  Public Sub New(m As eSlippageCalcMode, value As Double)
   Mode = m
   Amount = value
  End Sub
 End Class

 Public Class PropertyCommission : Inherits CStrategyGroupProperty
  Public Sub New(value As Commission)
   MyBase.New(value)
  End Sub
 End Class

 Public Class PropertySlippage : Inherits CStrategyGroupProperty
  Public Sub New(value As Slippage)
   MyBase.New(value)
  End Sub
 End Class

 Public Class PropertyIntrabarOrderGenOptimization : Inherits CStrategyGroupProperty
  Public Sub New(enabled As Boolean)
   MyBase.New(enabled)
  End Sub
 End Class

 Public Class PropertyLookInsideBar : Inherits CStrategyGroupProperty
  Public Sub New(compression As DataCompressionType)
   MyBase.New(compression)
  End Sub
 End Class

 Public Class PropertyMaxBarsReference : Inherits CStrategyGroupProperty
  Public Sub New(bars As Integer)
   MyBase.New(bars)
  End Sub
 End Class

 Public Class PropertyMaxSharesPerPosition : Inherits CStrategyGroupProperty
  Public Sub New(maxShares As Integer)
   MyBase.New(maxShares)
  End Sub
 End Class

 Public Class PropertyOrderAssumptions : Inherits CStrategyGroupProperty
  Public Enum FillMode
   SimulationSettings
   Probabilistic
   VolumeQualified
   TradeQualified
  End Enum
  Public Sub New(mode As FillMode, required As Integer)
   MyBase.New(mode, required)
  End Sub
 End Class

 Public Class PropertyPendingDataWaitOption : Inherits CStrategyGroupProperty
  Public Sub New(opt As PendingDataWaitOptionEnum)
   MyBase.New(opt)
  End Sub
 End Class

 Public Class PropertyPriceInsideBar : Inherits CStrategyGroupProperty
  Public Sub New(enabled As Boolean)
   MyBase.New(enabled)
  End Sub
 End Class

 Public Class PropertyPyramiding : Inherits CStrategyGroupProperty
  Public Sub New(mode As PositionPyramidingMode, maxEntries As Integer)
   MyBase.New(mode, maxEntries)
  End Sub
 End Class

 Public Class PropertySlippageMarketOrders : Inherits CStrategyGroupProperty
  Public Sub New(ticks As Integer)
   MyBase.New(ticks)
  End Sub
 End Class

 Public Class PropertyTradeSizeDollarsPerTrade : Inherits CStrategyGroupProperty
  Public Sub New(dollars As Integer, minQuantity As Integer, roundDownTo As Integer)
   MyBase.New(dollars, minQuantity, roundDownTo)
  End Sub
 End Class

 Public Class PropertyTradeSizeFixed : Inherits CStrategyGroupProperty
  Public Sub New(quantity As Integer)
   MyBase.New(quantity)
  End Sub
 End Class

 Public Class CStrategyGroup
  Public Property GroupID As UInteger
  Friend ReadOnly Properties As New List(Of CStrategyGroupProperty)
  Friend ReadOnly Strategies As New List(Of CStrategy)
  Friend Securities As New List(Of CSecurity)

  Public Sub AddProperty(p As CStrategyGroupProperty)
   Properties.Add(p)
  End Sub
  Public Sub AddStrategy(s As CStrategy)
   Strategies.Add(s)
  End Sub
  Public Sub AddSecurity(s As CSecurity)
   Securities.Add(s)
  End Sub

  ''' <summary>The value at index i of the last property of type T added, or Nothing.</summary>
  Friend Function Setting(Of T As CStrategyGroupProperty)(i As Integer) As Object
   Dim p As T = Properties.OfType(Of T).LastOrDefault()
   Return If(p Is Nothing, Nothing, p.Values(i))
  End Function
 End Class

 Public Class CPortfolioProperties
  Friend ReadOnly Groups As New List(Of CStrategyGroup)
  Public Sub AddStrategyGroup(g As CStrategyGroup)
   Groups.Add(g)
  End Sub
 End Class

 ''' <summary>One order, from the new-order events to its fill. The library may set Cancelled and RequestedQty in OnPreNewOrder.</summary>
 Public Class CTradeOrderEvent
  Public Property GroupID As UInteger
  Public Property SecurityID As UInteger
  Public Property BarStartTime As Date
  Public Property OrderFillTime As Date
  Public Property OrderFillType As OrderFillTypeEnum = OrderFillTypeEnum.OpenPriceExitOrder
  Public Property OrderDirection As OrderDirectionEnum
  Public Property RequestedQty As Double
  Public Property Quantity As Double
  Public Property TargetPrice As Double
  Public Property AveragePrice As Double
  Public Property Cancelled As Boolean
  Public Property IsCancellable As Boolean = True
  Public Property IsPriceEditable As Boolean
  Public Property IsQtyEditable As Boolean = True
  Public Property SignalName As String
  Public Property EntrySignalID As Integer
  Public Property EntrySignalName As String
  Private ReadOnly mEntry, mLong As Boolean

  Friend Sub New(group As UInteger, security As UInteger, entry As Boolean, isLong As Boolean, signalId As Integer, signal As String, entrySignal As String)
   GroupID = group
   SecurityID = security
   mEntry = entry
   mLong = isLong
   OrderDirection = If(entry = isLong, OrderDirectionEnum.odBuy, OrderDirectionEnum.odSell)
   EntrySignalID = signalId
   SignalName = signal
   EntrySignalName = entrySignal
  End Sub

  Public Function IsEntryOrder() As Boolean
   Return mEntry
  End Function

  ''' <summary>For an exit: the side of the position it closes.</summary>
  Public Function IsLongOrder() As Boolean
   Return mLong
  End Function
 End Class

 ''' <summary>A bar event of one group; the library adds commands for the engine to carry out.</summary>
 Public Class RuntimeEventData
  Public ReadOnly Property BarStart As Date
  Public ReadOnly Property GroupID As UInteger
  Friend Abort As Boolean
  Friend ReadOnly ClosePositions As New List(Of SecurityID)
  Friend SecurityOrder As List(Of SecurityID)
  Friend ReadOnly StrategyInputs As New List(Of KeyValuePair(Of String, List(Of CStrategyInput)))

  Friend Sub New(bar As Date, group As UInteger)
   BarStart = bar
   GroupID = group
  End Sub

  Public Sub AddCmdAbortExecution()
   Abort = True
  End Sub
  Public Sub AddCmdClosePositions(securities As List(Of SecurityID))
   ClosePositions.AddRange(securities)
  End Sub
  Public Sub AddCmdSetOrder(securities As List(Of SecurityID))
   SecurityOrder = securities
  End Sub
  Public Sub AddCmdSetStrategyInputs(strategyName As String, inputs As List(Of CStrategyInput))
   StrategyInputs.Add(New KeyValuePair(Of String, List(Of CStrategyInput))(strategyName, inputs))
  End Sub
 End Class

 Public Class SecurityRanking
  Public Property Position As Double
  Public Property Percentile As Single
  Public Property Value As Single
 End Class

 Public Class RealizedTradeSummary
  Public Property GrossLoss As Double
  Public Property GrossProfit As Double
  Public Property NetProfit As Double
  Public Property NumLosTrades As Integer
  Public Property NumWinTrades As Integer
  Public Property TotalTrades As Integer
 End Class

 Public Class UnrealizedTradeSummary
  Public Property Count As Integer
  Public Property Equity As Double
  Public Property NetProfit As Double
 End Class

End Namespace
