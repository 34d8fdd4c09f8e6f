Imports System.Data
Imports pmStruct.pmData

Namespace pmDataSetProviders

 ''' <summary>A portfolio with its strategy groups (tables portfolios, strategy_groups).</summary>
 Public Class dspPortfolio

  Private mId As Integer
  Private mName As String
  Private mCurrency As String
  Private mIntraday As Boolean
  ''' <summary>
  ''' Stays Nothing until LoadDetails runs, which is why FindStrategyGroup checks it first.
  ''' </summary>
  Private mGroups As List(Of dspSystemGroup)

  ''' <summary>One instrument of one group, as pcBacktestEnv collects them for the execution.</summary>
  Public Class PortfolioInstrument
   Public SystemGroupID As Integer
   Public SystemGroupName As String
   Public InstrumentID As Integer
   Public Symbol As String
   Public BaseCurrency As String
   Public PriceID As Integer
   Public Compression As String
   Public BarInterval As Integer
   Public VolumeType As Integer
   ''' <summary>
   ''' These three fields are typed Object and keep exactly what was passed to Add, with no
   ''' conversion.
   ''' </summary>
   Public StartDate As Object
   Public EndDate As Object
   Public SessionTemplate As Object
   Public Category As Integer
  End Class

  ''' <summary>
  ''' The Add overload takes the fields one by one. Overloads hides only this signature, so the base
  ''' Add(PortfolioInstrument) is still available.
  ''' </summary>
  Public Class PortfolioInstrumentCollection
   Inherits List(Of PortfolioInstrument)

   Public Overloads Sub Add(ByVal groupId As Integer, ByVal groupName As Object, ByVal instrumentId As Integer, ByVal symbol As String,
                            ByVal baseCurrency As String, ByVal priceId As Integer, ByVal compression As String, ByVal barInterval As Integer,
                            ByVal volumeType As Integer, ByVal startDate As Object, ByVal endDate As Object, ByVal sessionTemplate As Object,
                            ByVal category As Integer)
    ' groupName goes through CStr, so a DBNull group name throws InvalidCastException while
    ' Nothing stays Nothing.
    MyBase.Add(New PortfolioInstrument With {.SystemGroupID = groupId, .SystemGroupName = CStr(groupName), .InstrumentID = instrumentId,
      .Symbol = symbol, .BaseCurrency = baseCurrency, .PriceID = priceId, .Compression = compression, .BarInterval = barInterval,
      .VolumeType = volumeType, .StartDate = startDate, .EndDate = endDate, .SessionTemplate = sessionTemplate, .Category = category})
   End Sub
  End Class

  ''' <summary>Loads the portfolio and its groups (in group_id order).</summary>
  Public Sub LoadDetails(ByVal id As Integer)
   Dim loTable As DataTable = dspDatabase.Query("SELECT name, currency, intraday_trading FROM portfolios WHERE portfolio_id = @p0", id)
   ' Throws before any field is assigned, so a failed lookup leaves the earlier state unchanged.
   If loTable.Rows.Count = 0 Then Throw New ArgumentException("No portfolio with ID " & id)
   mId = id
   mName = CStr(loTable.Rows(0)("name"))
   mCurrency = CStr(loTable.Rows(0)("currency"))
   ' Nonzero means true. CLng accepts whichever integer type the provider returns.
   mIntraday = CLng(loTable.Rows(0)("intraday_trading")) <> 0
   ' A fresh list replaces the previous groups. Each group runs its own queries, and a missing
   ' group throws while this list is only partly filled.
   mGroups = New List(Of dspSystemGroup)
   For Each loRow As DataRow In dspDatabase.Query("SELECT group_id FROM strategy_groups WHERE portfolio_id = @p0 ORDER BY group_id", id).Rows
    Dim loGroup As New dspSystemGroup
    loGroup.LoadDetails(CInt(loRow("group_id")))
    mGroups.Add(loGroup)
   Next
  End Sub

  Public ReadOnly Property DetailId As Integer
   Get
    Return mId
   End Get
  End Property

  Public ReadOnly Property DetailName As String
   Get
    Return mName
   End Get
  End Property

  Public ReadOnly Property Currency As String
   Get
    Return mCurrency
   End Get
  End Property

  Public ReadOnly Property IntradayTrading As Boolean
   Get
    Return mIntraday
   End Get
  End Property

  Public ReadOnly Property SystemGroups As List(Of dspSystemGroup)
   Get
    Return mGroups
   End Get
  End Property

  ''' <summary>The group with this ID, or Nothing.</summary>
  Public Function FindStrategyGroup(ByVal groupId As Integer) As dspSystemGroup
   If mGroups Is Nothing Then Return Nothing
   ' Returns the first group with a matching ID; List.Find yields Nothing when there is none.
   Return mGroups.Find(Function(g) g.DetailId = groupId)
  End Function

 End Class

 ''' <summary>A strategy group: its row, instrument lists and additional data series.</summary>
 Public Class dspSystemGroup

  Private mId As Integer
  Private mName As String
  Private mCompression As String
  Private mCompressionId As Integer
  Private mMinutes As Integer
  Private mVolumeType As Integer
  Private mLists As dspInstrumentList()
  Private mReferenceSeries As ReferenceSeriesRecord()

  Public Sub LoadDetails(ByVal groupId As Integer)
   Dim loTable As DataTable = dspDatabase.Query("SELECT name, compression, compression_id, intraday_minutes, volume_type FROM strategy_groups WHERE group_id = @p0", groupId)
   ' A missing group throws before any field is set.
   If loTable.Rows.Count = 0 Then Throw New ArgumentException("No strategy group with ID " & groupId)
   Dim loRow As DataRow = loTable.Rows(0)
   mId = groupId
   mName = CStr(loRow("name"))
   ' Only compression may be NULL, in which case it becomes empty. A NULL in the other columns
   ' makes CInt throw.
   mCompression = If(IsDBNull(loRow("compression")), String.Empty, CStr(loRow("compression")))
   mCompressionId = CInt(loRow("compression_id"))
   mMinutes = CInt(loRow("intraday_minutes"))
   mVolumeType = CInt(loRow("volume_type"))

   Dim loLists As New List(Of dspInstrumentList)
   ' Lists come through the group_instrument_lists link in list_id order, and each constructor
   ' immediately queries its own instruments.
   For Each loList As DataRow In dspDatabase.Query("SELECT l.list_id, l.name FROM group_instrument_lists g JOIN instrument_lists l ON l.list_id = g.list_id WHERE g.group_id = @p0 ORDER BY l.list_id", groupId).Rows
    loLists.Add(New dspInstrumentList(CInt(loList("list_id")), CStr(loList("name"))))
   Next
   mLists = loLists.ToArray()

   Dim loSeries As New List(Of ReferenceSeriesRecord)
   ' The LEFT JOIN keeps series that have no reference instrument; their symbol is NULL and
   ' becomes an empty string below. Series are ordered by data_index.
   For Each loRef As DataRow In dspDatabase.Query("SELECT r.reference_series_id, r.data_index, r.override_default_interval, r.compression, r.minutes, r.use_trading_instrument, i.symbol " &
                                                  "FROM reference_series r LEFT JOIN instruments i ON i.instrument_id = r.reference_instrument_id WHERE r.group_id = @p0 ORDER BY r.data_index", groupId).Rows
    Dim lcRecord As New ReferenceSeriesRecord
    lcRecord.DataIndex = CInt(loRef("data_index"))
    lcRecord.OverrideDefaultInterval = CLng(loRef("override_default_interval")) <> 0
    ' The stored integer is cast to the enum without checking its range.
    lcRecord.Compression = CType(CInt(loRef("compression")), enumCompressionTypes)
    lcRecord.Minutes = CInt(loRef("minutes"))
    lcRecord.UseTradingInstrument = CLng(loRef("use_trading_instrument")) <> 0
    lcRecord.ReferenceSymbol = If(IsDBNull(loRef("symbol")), String.Empty, CStr(loRef("symbol")))
    Dim loInst As New List(Of InstrumentBasedReferenceInstrumentRecord)
    ' The inner joins drop any link whose trading or reference instrument no longer exists.
    For Each loIb As DataRow In dspDatabase.Query("SELECT t.symbol AS trading, r.symbol AS reference, s.use_default FROM reference_series_instruments s " &
                                                  "JOIN instruments t ON t.instrument_id = s.trading_instrument_id JOIN instruments r ON r.instrument_id = s.reference_instrument_id " &
                                                  "WHERE s.reference_series_id = @p0 ORDER BY s.trading_instrument_id", loRef("reference_series_id")).Rows
     Dim lcIb As New InstrumentBasedReferenceInstrumentRecord
     lcIb.TradingSymbol = CStr(loIb("trading"))
     lcIb.ReferenceSymbol = CStr(loIb("reference"))
     lcIb.UseDefault = CLng(loIb("use_default")) <> 0
     loInst.Add(lcIb)
    Next
    ' When there are no per-instrument overrides this is Nothing, not an empty array, so readers
    ' must test for Nothing.
    lcRecord.InstBasedReference = If(loInst.Count = 0, Nothing, loInst.ToArray())
    loSeries.Add(lcRecord)
   Next
   ' A group with no series gets an empty array, not Nothing.
   mReferenceSeries = loSeries.ToArray()
  End Sub

  ''' <summary>The group's setting of this name (a String), or Nothing when absent.</summary>
  Public Function GetInfoValue(ByVal name As String) As Object
   ' The value is returned as the provider gives it, without conversion.
   Return dspDatabase.Scalar("SELECT value FROM strategy_group_settings WHERE group_id = @p0 AND name = @p1", mId, name)
  End Function

  ''' <summary>The session template of a price variable; empty when it has none.</summary>
  Public Function GetSessionsTemplateName(ByVal priceId As Integer) As String
   Dim loValue As Object = dspDatabase.Scalar("SELECT session_template FROM price_variables WHERE price_id = @p0", priceId)
   ' A price ID with no row gives an empty string.
   Return If(loValue Is Nothing, String.Empty, CStr(loValue))
  End Function

  Public ReadOnly Property DetailId As Integer
   Get
    Return mId
   End Get
  End Property

  Public ReadOnly Property DetailName As String
   Get
    Return mName
   End Get
  End Property

  Public ReadOnly Property Compression As String
   Get
    Return mCompression
   End Get
  End Property

  Public ReadOnly Property CompressionID As Integer
   Get
    Return mCompressionId
   End Get
  End Property

  Public ReadOnly Property IntraDayMinutes As Integer
   Get
    Return mMinutes
   End Get
  End Property

  Public ReadOnly Property VolumeType As Integer
   Get
    Return mVolumeType
   End Get
  End Property

  Public ReadOnly Property InstrumentLists As dspInstrumentList()
   Get
    Return mLists
   End Get
  End Property

  Public ReadOnly Property ReferenceSeries As ReferenceSeriesRecord()
   Get
    Return mReferenceSeries
   End Get
  End Property

 End Class

 ''' <summary>A named list of instruments (instrument_lists, instrument_list_items).</summary>
 Public Class dspInstrumentList

  Private mName As String
  Private mInstruments As InstrumentRecord()

  ''' <summary>
  ''' Friend, so only this assembly, through dspSystemGroup.LoadDetails, builds lists. The
  ''' instruments are read when the list is built, not on access.
  ''' </summary>
  Friend Sub New(ByVal listId As Integer, ByVal name As String)
   mName = name
   ' The list ID reaches the subquery as @p0 through the ParamArray of ReadInstruments.
   mInstruments = dspInstrument.ReadInstruments("instrument_id IN (SELECT instrument_id FROM instrument_list_items WHERE list_id = @p0)", listId)
  End Sub

  Public ReadOnly Property DetailName As String
   Get
    Return mName
   End Get
  End Property

  Public ReadOnly Property Instruments As InstrumentRecord()
   Get
    Return mInstruments
   End Get
  End Property

 End Class

 ''' <summary>Instruments (table instruments).</summary>
 Public Class dspInstrument

  ''' <summary>The instrument of this symbol, price source and category; 0 when none.</summary>
  Public Function GetInstrumentID(ByVal symbol As String, ByVal priceSource As Integer, ByVal category As enumInstrumentCategory) As Integer
   ' The enum is passed as its integer. No matching row gives 0.
   Dim loValue As Object = dspDatabase.Scalar("SELECT instrument_id FROM instruments WHERE symbol = @p0 AND price_source_id = @p1 AND category = @p2", symbol, priceSource, CInt(category))
   Return If(loValue Is Nothing, 0, CInt(loValue))
  End Function

  ''' <summary>There is no symbol manager here: the instruments table is the only source of symbols.
  ''' True when every symbol is defined there (under any price source or category).</summary>
  Public Function GetSymbolsFromSymbolManager(ByVal symbols As String()) As Boolean
   ' Stops at the first symbol that is not in the instruments table. An empty array returns True.
   For Each lsSymbol As String In symbols
    If dspDatabase.Scalar("SELECT 1 FROM instruments WHERE symbol = @p0", lsSymbol) Is Nothing Then Return False
   Next
   Return True
  End Function

  ''' <summary>The instruments matching a WHERE clause (its values as @p0, @p1...), in instrument_id order.</summary>
  Friend Shared Function ReadInstruments(ByVal where As String, ByVal ParamArray args As Object()) As InstrumentRecord()
   Dim loList As New List(Of InstrumentRecord)
   ' Only args are sent as parameters; the where text is joined into the SQL as is. Callers
   ' therefore pass fixed clause text and put every value in args.
   For Each loRow As DataRow In dspDatabase.Query("SELECT * FROM instruments WHERE " & where & " ORDER BY instrument_id", args).Rows
    Dim lcRecord As New InstrumentRecord
    lcRecord.ID = CInt(loRow("instrument_id"))
    lcRecord.Symbol = CStr(loRow("symbol"))
    ' Text turns NULL into an empty string for the optional text columns. The other columns are
    ' converted directly, and a NULL in them throws.
    lcRecord.SymbolRoot = Text(loRow("symbol_root"))
    lcRecord.Description = Text(loRow("description"))
    lcRecord.Exchange = Text(loRow("exchange"))
    lcRecord.InstrumentCategory = CInt(loRow("category"))
    lcRecord.PriceSourceID = CInt(loRow("price_source_id"))
    lcRecord.PointValue = CDbl(loRow("point_value"))
    lcRecord.MinMove = CDbl(loRow("min_move"))
    lcRecord.BaseCurrency = CStr(loRow("base_currency"))
    lcRecord.Margin = CDbl(loRow("margin"))
    ' Integer codes are cast to their enums without checking the range.
    lcRecord.MarginType = CType(CInt(loRow("margin_type")), MarginTypeCode)
    lcRecord.ConversionRateID = CInt(loRow("conversion_rate_id"))
    lcRecord.AssetClass = CInt(loRow("asset_class"))
    lcRecord.DisplayType = CInt(loRow("display_type"))
    lcRecord.InvestmentType = CType(CInt(loRow("investment_type")), ConversionTypeCode)
    lcRecord.SessionStartTime = CInt(loRow("session_start"))
    lcRecord.SessionEndTime = CInt(loRow("session_end"))
    lcRecord.RegularSession = Text(loRow("regular_session"))
    loList.Add(lcRecord)
   Next
   Return loList.ToArray()
  End Function

  ''' <summary>
  ''' Maps a database NULL to an empty string and converts any other value with CStr.
  ''' </summary>
  Private Shared Function Text(ByVal value As Object) As String
   Return If(IsDBNull(value), String.Empty, CStr(value))
  End Function

 End Class

 ''' <summary>User components (table components).</summary>
 Public Class dspStrategy

  ''' <summary>The component's info; ComponentID 0 when there is no such component.</summary>
  Public Function ComponentByID(ByVal componentId As Integer) As ComponentInfo
   ' When no row matches, every field keeps its default value.
   Dim lcInfo As New ComponentInfo
   Dim loTable As DataTable = dspDatabase.Query("SELECT name, description, dll_name, dll_class FROM components WHERE component_id = @p0", componentId)
   ' Only description, dll_name and dll_class may be NULL; they become empty strings.
   If loTable.Rows.Count > 0 Then
    Dim loRow As DataRow = loTable.Rows(0)
    lcInfo.ComponentID = componentId
    lcInfo.Name = CStr(loRow("name"))
    lcInfo.Description = If(IsDBNull(loRow("description")), String.Empty, CStr(loRow("description")))
    lcInfo.DLLName = If(IsDBNull(loRow("dll_name")), String.Empty, CStr(loRow("dll_name")))
    lcInfo.DLLClass = If(IsDBNull(loRow("dll_class")), String.Empty, CStr(loRow("dll_class")))
   End If
   Return lcInfo
  End Function

  ''' <summary>The components of one type: table 0 with ComponentID, ComponentName, Description, DLLName, DLLClass.</summary>
  Public Function ComponentsByType(ByVal componentType As enumComponentType) As DataSet
   Dim loSet As New DataSet
   ' The aliases give the table the column names that readers of this DataSet expect. A type with
   ' no components yields an empty table 0.
   loSet.Tables.Add(dspDatabase.Query("SELECT component_id AS ComponentID, name AS ComponentName, description AS Description, dll_name AS DLLName, dll_class AS DLLClass " &
                                      "FROM components WHERE type = @p0 ORDER BY component_id", CInt(componentType)))
   Return loSet
  End Function

 End Class

End Namespace
