' STAND-IN for the strategy engine (a trading platform's analysis engine that cannot be had here). It does the
' plain minimum that lets the library's own code run:
' - LoadData keeps the groups and reads each security's bars, warm-up included, from the project's database
'   (pmDataSetProviders.PriceBar, price ID = security ID \ 10000); IDataAccess serves them as 56-byte records,
'   and a security's trading sessions from its instrument's session_start / session_end (Monday to Friday).
' - RunAll walks the bar dates in ascending order; per date and group it raises OnBarStart, fills the pending
'   orders at the open (OnPreFillOrder, OnOrderFilled), lets every strategy place its orders (OnPreNewOrder, then
'   OnNewOrder) and raises OnBarEnd, carrying out the commands the handlers add.
' - Every strategy runs one rule: a moving-average crossover on the close, length from the input "Length" (default
'   10). A close crossing above the average buys at the next open; crossing below sells the strategy's open
'   position at the next open. The quantity comes from the group's trade-size property. Long only.

Imports pmStruct.pmData

Namespace TSEngineWrapper

 Public Interface IDataProviderStrategyGroup
  Function tsPreNewOrder(ByRef theData As CTradeOrderEvent) As Boolean
  Function tsPreFillOrder(ByRef theData As CTradeOrderEvent) As Boolean
  Function tsNewOrder(ByRef theData As CTradeOrderEvent) As Boolean
  Function tsOrderFilled(ByRef theData As CTradeOrderEvent) As Boolean
  ReadOnly Property GroupID As Integer
  ReadOnly Property AssetClass As String
  ReadOnly Property Name As String
  Function GetRanking(theSecurityID As UInteger, ByRef theReceiverObject As SecurityRanking) As Boolean
  Function GetRealizedSummary(ByRef Param As RealizedTradeSummary) As Boolean
  Function GetRealizedSummaryLong(ByRef Param As RealizedTradeSummary) As Boolean
  Function GetRealizedSummaryShort(ByRef Param As RealizedTradeSummary) As Boolean
  Function GetUnrealizedSummary(ByRef Param As UnrealizedTradeSummary) As Boolean
  Function GetUnrealizedSummaryLong(ByRef Param As UnrealizedTradeSummary) As Boolean
  Function GetUnrealizedSummaryShort(ByRef Param As UnrealizedTradeSummary) As Boolean
 End Interface

 Public Interface IDataProviderPortfolio
  ReadOnly Property PortfolioID As Integer
  ReadOnly Property InitialCapital As Double
  ReadOnly Property Currency As String
  ReadOnly Property Name As String
  Function getStrategyGroup(theStrategyGroupID As UInteger) As IDataProviderStrategyGroup
  Function GetRealizedSummary(ByRef Param As RealizedTradeSummary) As Boolean
  Function GetRealizedSummaryLong(ByRef Param As RealizedTradeSummary) As Boolean
  Function GetRealizedSummaryShort(ByRef Param As RealizedTradeSummary) As Boolean
  Function GetUnrealizedSummary(ByRef Param As UnrealizedTradeSummary) As Boolean
  Function GetUnrealizedSummaryLong(ByRef Param As UnrealizedTradeSummary) As Boolean
  Function GetUnrealizedSummaryShort(ByRef Param As UnrealizedTradeSummary) As Boolean
 End Interface

 Public Interface IDataAccess
  ''' <summary>Writes the security's bars to output (or to a new stream, returned at position 0).</summary>
  Function GetPriceInfo(id As SecurityID, type As PriceStreamTypeEnum, Optional output As IO.Stream = Nothing) As IO.Stream
  Function GetTradingSessions(id As SecurityID) As IList(Of TradingSession)
 End Interface

 ''' <summary>The events pass their object ByRef; the session reads it back after raising.</summary>
 Public Interface ITSEngineSession
  Event OnPreNewOrder(ByRef theData As CTradeOrderEvent)
  Event OnNewOrder(ByRef theData As CTradeOrderEvent)
  Event OnPreFillOrder(ByRef theData As CTradeOrderEvent)
  Event OnOrderFilled(ByRef theData As CTradeOrderEvent)
  Event OnBarStart(ByRef theData As RuntimeEventData)
  Event OnBarEnd(ByRef theData As RuntimeEventData)
  Sub LoadData(portfolio As CPortfolioProperties)
  Function RetrieveDataAccessIf(refresh As Boolean) As IDataAccess
  Sub RunAll(portfolio As IDataProviderPortfolio)
  Sub [Stop]()
 End Interface

 Public Class AnalysisEngineMgr
  Public Shared ReadOnly Property AESessionIDDefault As Object = "default"
 End Class

 Public Class TSEngineSessionFactory
  Public Shared ReadOnly Property Instance As New TSEngineSessionFactory

  ''' <summary>A new session on every call.</summary>
  Public Function GetSession(sessionId As Object) As ITSEngineSession
   Return New TSEngineSession
  End Function
 End Class

 Friend Class TSEngineSession
  Implements ITSEngineSession, IDataAccess

  Public Event OnPreNewOrder(ByRef theData As CTradeOrderEvent) Implements ITSEngineSession.OnPreNewOrder
  Public Event OnNewOrder(ByRef theData As CTradeOrderEvent) Implements ITSEngineSession.OnNewOrder
  Public Event OnPreFillOrder(ByRef theData As CTradeOrderEvent) Implements ITSEngineSession.OnPreFillOrder
  Public Event OnOrderFilled(ByRef theData As CTradeOrderEvent) Implements ITSEngineSession.OnOrderFilled
  Public Event OnBarStart(ByRef theData As RuntimeEventData) Implements ITSEngineSession.OnBarStart
  Public Event OnBarEnd(ByRef theData As RuntimeEventData) Implements ITSEngineSession.OnBarEnd

  Private mGroups As New List(Of CStrategyGroup)
  Private ReadOnly mBars As New Dictionary(Of UInteger, PriceBarRecord())   ' by security ID, ascending
  Private ReadOnly mFirst As New Dictionary(Of UInteger, Integer)           ' index of the first bar after the warm-up
  Private ReadOnly mPending As New List(Of CTradeOrderEvent)                ' orders waiting for the next open
  Private ReadOnly mOpen As New List(Of CTradeOrderEvent)                   ' filled entries not yet exited
  Private mStopped As Boolean

  Public Sub LoadData(portfolio As CPortfolioProperties) Implements ITSEngineSession.LoadData
   mGroups = portfolio.Groups
   mBars.Clear()
   mFirst.Clear()
   mStopped = False
   For Each g As CStrategyGroup In mGroups
    Dim warmUp As Integer = CInt(If(g.Setting(Of PropertyMaxBarsReference)(0), 0))
    For Each s As CSecurity In g.Securities
     LoadBars(s, warmUp)
    Next
   Next
  End Sub

  ''' <summary>Reads the bars of a security and of its reference symbols.</summary>
  Private Sub LoadBars(s As CSecurity, warmUp As Integer)
   Dim id As UInteger = s.ID.Value
   If Not mBars.ContainsKey(id) Then
    Try
     Dim source As New pmDataSetProviders.PriceBar(CInt(id \ 10000UI))
     Dim afterEnd As Date = s.Range.EndDate.Date.AddDays(1)
     Dim bars As PriceBarRecord()
     If s.Range.BarCount > 0 Then
      bars = source.GetBarsForDateRange(afterEnd, afterEnd, -1, CInt(s.Range.BarCount) + warmUp)
      mFirst(id) = Math.Max(0, bars.Length - CInt(s.Range.BarCount))
     Else
      bars = source.GetBarsForDateRange(s.Range.StartDate, afterEnd, -1, warmUp)
      mFirst(id) = bars.Count(Function(b) b.PriceDate < s.Range.StartDate)
     End If
     mBars(id) = bars
    Catch ex As Exception
     Throw Failure(id, ex)
    End Try
   End If
   For Each r As CSecurity In s.References
    LoadBars(r, warmUp)
   Next
  End Sub

  Private Shared Function Failure(id As UInteger, ex As Exception) As InternalEngineException
   Dim e As New InternalEngineException("Engine failure: " & ex.Message, ex)
   e.Data(id) = New ErrorDetails(id, ex.Message)
   Return e
  End Function

  Public Function RetrieveDataAccessIf(refresh As Boolean) As IDataAccess Implements ITSEngineSession.RetrieveDataAccessIf
   Return Me
  End Function

  ''' <summary>There is no finer data here: a look-inside-bar request gets the security's own bars.</summary>
  Public Function GetPriceInfo(id As SecurityID, type As PriceStreamTypeEnum, Optional output As IO.Stream = Nothing) As IO.Stream Implements IDataAccess.GetPriceInfo
   Dim bars As PriceBarRecord() = Nothing
   If Not mBars.TryGetValue(id.Value, bars) Then Throw New ArgumentException("Security " & id.Value & " was not loaded")
   Dim target As IO.Stream = If(output, New IO.MemoryStream)
   Using w As New IO.BinaryWriter(target, Text.Encoding.UTF8, True)
    For Each b As PriceBarRecord In bars
     w.Write(b.PriceDate.ToBinary())
     w.Write(b.openPrice)
     w.Write(b.highPrice)
     w.Write(b.lowPrice)
     w.Write(b.closePrice)
     w.Write(b.vol)
     w.Write(b.openInterest)
    Next
   End Using
   If output Is Nothing Then target.Position = 0
   Return target
  End Function

  ''' <summary>Monday to Friday sessions from the instrument's session_start to session_end (HHMM); none when it has no end.</summary>
  Public Function GetTradingSessions(id As SecurityID) As IList(Of TradingSession) Implements IDataAccess.GetTradingSessions
   Dim sessions As New List(Of TradingSession)
   Dim rows As Data.DataTable = pmDataSetProviders.dspDatabase.Query("SELECT i.session_start, i.session_end FROM instruments i JOIN price_variables v ON v.instrument_id = i.instrument_id WHERE v.price_id = @p0", CInt(id.Value \ 10000UI))
   If rows.Rows.Count = 0 OrElse CInt(rows.Rows(0)(1)) = 0 Then Return sessions
   Dim startTime As Integer = CInt(rows.Rows(0)(0)), endTime As Integer = CInt(rows.Rows(0)(1))
   For Each day As Date In Enumerable.Range(0, 5).Select(Function(k) #1/1/2024#.AddDays(k))   ' a Monday to Friday
    sessions.Add(New TradingSession(day.AddHours(startTime \ 100).AddMinutes(startTime Mod 100), day.AddHours(endTime \ 100).AddMinutes(endTime Mod 100), True))
   Next
   Return sessions
  End Function

  Public Sub [Stop]() Implements ITSEngineSession.Stop
   mStopped = True
  End Sub

  Public Sub RunAll(portfolio As IDataProviderPortfolio) Implements ITSEngineSession.RunAll
   mPending.Clear()
   mOpen.Clear()
   Dim cursor As New Dictionary(Of UInteger, Integer)
   Dim dates As New SortedSet(Of Date)
   For Each g As CStrategyGroup In mGroups
    For Each s As CSecurity In g.Securities
     cursor(s.ID.Value) = mFirst(s.ID.Value)
     For i As Integer = mFirst(s.ID.Value) To mBars(s.ID.Value).Length - 1
      dates.Add(mBars(s.ID.Value)(i).PriceDate)
     Next
    Next
   Next

   Try
    For Each d As Date In dates
     For Each g As CStrategyGroup In mGroups
      ' The group's securities that have a bar on d, with the bar's index.
      Dim today As New List(Of KeyValuePair(Of UInteger, Integer))
      For Each s As CSecurity In g.Securities
       Dim bars As PriceBarRecord() = mBars(s.ID.Value)
       Dim i As Integer = cursor(s.ID.Value)
       While i < bars.Length AndAlso bars(i).PriceDate < d
        i += 1
       End While
       cursor(s.ID.Value) = i
       If i < bars.Length AndAlso bars(i).PriceDate = d Then today.Add(New KeyValuePair(Of UInteger, Integer)(s.ID.Value, i))
      Next
      If today.Count = 0 Then Continue For

      Dim barEvent As New RuntimeEventData(d, g.GroupID)
      RaiseEvent OnBarStart(barEvent)
      Carry(barEvent, g, d)
      For Each t In today
       Fill(t.Key, mBars(t.Key)(t.Value).openPrice, d)
      Next
      For Each st As CStrategy In g.Strategies
       For Each t In today
        RunRule(g, st, t.Key, t.Value, d)
       Next
      Next
      barEvent = New RuntimeEventData(d, g.GroupID)
      RaiseEvent OnBarEnd(barEvent)
      Carry(barEvent, g, d)
     Next
    Next
   Catch ex As Exception When Not TypeOf ex Is BacktestAbortedException AndAlso Not TypeOf ex Is InternalEngineException
    Throw Failure(0, ex)
   End Try
  End Sub

  ''' <summary>Carries out the commands the handlers added to a bar event.</summary>
  Private Sub Carry(e As RuntimeEventData, g As CStrategyGroup, d As Date)
   If e.Abort OrElse mStopped Then Throw New BacktestAbortedException("The backtest was aborted")
   For Each id As SecurityID In e.ClosePositions
    For Each held In mOpen.Where(Function(o) o.SecurityID = id.Value).GroupBy(Function(o) o.EntrySignalID).ToList()
     Dim entry As CTradeOrderEvent = held.First()
     PlaceExit(entry, held.Sum(Function(o) o.Quantity), If(entry.IsLongOrder, "GLOBAL_SELL", "GLOBAL_BUY"), d)
    Next
   Next
   If e.SecurityOrder IsNot Nothing Then
    Dim ranked As List(Of UInteger) = e.SecurityOrder.Select(Function(s) s.Value).ToList()
    g.Securities = g.Securities.OrderBy(Function(s) If(ranked.Contains(s.ID.Value), ranked.IndexOf(s.ID.Value), Integer.MaxValue)).ToList()
   End If
   For Each cmd In e.StrategyInputs
    For Each st As CStrategy In g.Strategies.Where(Function(s) s.Name = cmd.Key)
     cmd.Value.ForEach(AddressOf st.AddInput)
    Next
   Next
  End Sub

  ''' <summary>Fills the security's pending orders at the open of bar d.</summary>
  Private Sub Fill(id As UInteger, open As Double, d As Date)
   For Each order As CTradeOrderEvent In mPending.Where(Function(o) o.SecurityID = id).ToList()
    mPending.Remove(order)
    order.BarStartTime = d
    order.OrderFillTime = d
    order.AveragePrice = open
    RaiseEvent OnPreFillOrder(order)
    RaiseEvent OnOrderFilled(order)
    If order.IsEntryOrder Then
     mOpen.Add(order)
    Else
     Dim signal As Integer = order.EntrySignalID
     mOpen.RemoveAll(Function(o) o.SecurityID = id AndAlso o.EntrySignalID = signal)
    End If
   Next
  End Sub

  ''' <summary>The crossover rule of strategy st on bar i of the security.</summary>
  Private Sub RunRule(g As CStrategyGroup, st As CStrategy, id As UInteger, i As Integer, d As Date)
   Dim lengthInput As CStrategyInput = st.Inputs.Find(Function(x) String.Equals(x.Name, "Length", StringComparison.OrdinalIgnoreCase))
   Dim length As Integer = If(lengthInput Is Nothing, 10, CInt(Val(lengthInput.Value)))
   If length < 1 OrElse i < length Then Return
   Dim bars As PriceBarRecord() = mBars(id)
   Dim average = Function(last As Integer) Enumerable.Range(last - length + 1, length).Average(Function(k) bars(k).closePrice)
   Dim close As Double = bars(i).closePrice, prevClose As Double = bars(i - 1).closePrice
   Dim signal As Integer = g.Strategies.IndexOf(st) + 1

   If close > average(i) AndAlso prevClose <= average(i - 1) Then
    If EntryAllowed(g, id, signal) Then
     Dim qty As Double = TradeSize(g, close)
     If qty > 0 Then Place(New CTradeOrderEvent(g.GroupID, id, True, True, signal, st.Name, st.Name), qty, d)
    End If
   ElseIf close < average(i) AndAlso prevClose >= average(i - 1) Then
    Dim held As List(Of CTradeOrderEvent) = mOpen.Where(Function(o) o.SecurityID = id AndAlso o.EntrySignalID = signal).ToList()
    If held.Count > 0 Then PlaceExit(held(0), held.Sum(Function(o) o.Quantity), st.Name, d)
   End If
  End Sub

  ''' <summary>Pyramiding property: one position (the default), or up to its maximum of entries, of any signal or of different signals.</summary>
  Private Function EntryAllowed(g As CStrategyGroup, id As UInteger, signal As Integer) As Boolean
   Dim mode = CType(If(g.Setting(Of PropertyPyramiding)(0), PositionPyramidingMode.OnePosition), PositionPyramidingMode)
   Dim maxEntries As Integer = CInt(If(g.Setting(Of PropertyPyramiding)(1), 1))
   Dim entries As List(Of CTradeOrderEvent) = mOpen.Concat(mPending).Where(Function(o) o.SecurityID = id AndAlso o.IsEntryOrder).ToList()
   Select Case mode
    Case PositionPyramidingMode.AnyEntrySignal : Return entries.Count < maxEntries
    Case PositionPyramidingMode.DifferentEntrySignal : Return entries.Count < maxEntries AndAlso Not entries.Any(Function(o) o.EntrySignalID = signal)
    Case Else : Return entries.Count = 0
   End Select
  End Function

  ''' <summary>Fixed quantity, or dollars per trade at the close rounded down to a multiple of RoundDownTo and at least MinQuantity.</summary>
  Private Shared Function TradeSize(g As CStrategyGroup, price As Double) As Double
   Dim fixedQty As Object = g.Setting(Of PropertyTradeSizeFixed)(0)
   If fixedQty IsNot Nothing Then Return CDbl(fixedQty)
   Dim dollars As Object = g.Setting(Of PropertyTradeSizeDollarsPerTrade)(0)
   If dollars Is Nothing OrElse price <= 0 Then Return 0
   Dim qty As Double = Math.Floor(CDbl(dollars) / price)
   Dim roundTo As Integer = CInt(g.Setting(Of PropertyTradeSizeDollarsPerTrade)(2))
   If roundTo > 1 Then qty = Math.Floor(qty / roundTo) * roundTo
   Return Math.Max(qty, CInt(g.Setting(Of PropertyTradeSizeDollarsPerTrade)(1)))
  End Function

  ''' <summary>An exit of the entries of one signal; none while an exit of theirs is pending.</summary>
  Private Sub PlaceExit(entry As CTradeOrderEvent, qty As Double, signalName As String, d As Date)
   If mPending.Any(Function(o) Not o.IsEntryOrder AndAlso o.SecurityID = entry.SecurityID AndAlso o.EntrySignalID = entry.EntrySignalID) Then Return
   Place(New CTradeOrderEvent(entry.GroupID, entry.SecurityID, False, entry.IsLongOrder, entry.EntrySignalID, signalName, entry.EntrySignalName), qty, d)
  End Sub

  ''' <summary>Raises the new-order events; an order not cancelled waits for the next open.</summary>
  Private Sub Place(order As CTradeOrderEvent, qty As Double, d As Date)
   order.RequestedQty = qty
   order.Quantity = qty
   order.BarStartTime = d
   RaiseEvent OnPreNewOrder(order)
   If order.Cancelled Then Return
   order.Quantity = order.RequestedQty
   RaiseEvent OnNewOrder(order)
   mPending.Add(order)
  End Sub

 End Class

End Namespace
