Imports System.Data
Imports System.Globalization
Imports pmStruct.pmData

Namespace pmDataSetProviders

 ''' <summary>
 ''' One execution of a portfolio (table executions) and its snapshot (execution_* tables): the groups,
 ''' the instruments with their price variables, the parameters with the caller's values applied, and the
 ''' exchange and roll rates it needs.
 ''' </summary>
 Public Class dspExecution
  Inherits dspBase

  Private Const PARAM_COLUMNS As String = "name, description, param_type, value, ranged, min_value, max_value, step"

  ''' <summary>
  ''' Portfolio provider that supplies the default Portfolio ID and, in PrepareExecution, the system
  ''' groups. PrepareExecution replaces it when it is Nothing or names a different portfolio.
  ''' </summary>
  Private mPortfolioDsp As dspPortfolio
  ''' <summary>
  ''' The execution_id of this record; 0 means not yet saved. Every snapshot read and write filters
  ''' on it, so the snapshot methods need a record that has been saved or loaded first.
  ''' </summary>
  Private mId As Integer

  ''' <summary>
  ''' Without a portfolio provider, Portfolio starts at 0 until it is set, and PrepareExecution
  ''' loads the portfolio from that property.
  ''' </summary>
  Public Sub New()
   InitializeCurrentRecord()
  End Sub

  ''' <summary>
  ''' Keeps the provider before the reset, so InitializeCurrentRecord can copy its DetailId into
  ''' Portfolio.
  ''' </summary>
  Public Sub New(ByVal portfolio As dspPortfolio)
   mPortfolioDsp = portfolio
   InitializeCurrentRecord()
  End Sub

#Region "Record"

  ''' <summary>Starts a new, unsaved record.</summary>
  Public Sub InitializeCurrentRecord()
   ' Resetting the ID to 0 makes the next SaveDetails insert a new row rather than overwrite the
   ' previous execution.
   mId = 0
   Portfolio = If(mPortfolioDsp Is Nothing, 0, mPortfolioDsp.DetailId)
   DetailName = String.Empty
   Description = String.Empty
   ExecutionType = String.Empty
   RiskFreeRate = 0
   InitialCapital = 0
   CommissionDesc = String.Empty
   SlippageDesc = String.Empty
   ExcludedInstrumentsDesc = String.Empty
   StartDate = Date.MinValue
   EndDate = Date.MinValue
   DateRangeType = 0
   NumberOfPeriods = 0
   IntradayTrading = False
   ResultsSaved = True
  End Sub

  ''' <summary>Throws when another execution already has this name or description. An empty name is no name.</summary>
  Public Sub CheckNameForDupe(ByVal name As String)
   ' A null or empty name returns without querying.
   If String.IsNullOrEmpty(name) Then Return
   ' The name is compared with both the name and the description of other rows, so it clashes with
   ' another execution's description as well. Leaving out the row with mId lets a saved record
   ' keep its own name.
   If dspDatabase.Scalar("SELECT 1 FROM executions WHERE (name = @p0 OR description = @p0) AND execution_id <> @p1", name, mId) IsNot Nothing Then
    Throw New ArgumentException(String.Format("An execution named '{0}' already exists.", name))
   End If
  End Sub

  ''' <summary>Inserts the record (setting DetailId) or, once saved, updates it. The two flags are the
  ''' callers' signature and change nothing here.</summary>
  Public Sub SaveDetails(ByVal validate As Boolean, ByVal refresh As Boolean)
   ' The positions of this array are the @pN numbers of both statements. The INSERT refers only to
   ' @p0 to @p14, while the trailing mId is needed only as @p15 in the UPDATE's WHERE. Adding a
   ' column means keeping the array and both statements in step.
   Dim laArgs As Object() = {Portfolio, DetailName, Description, ExecutionType, RiskFreeRate, InitialCapital, CommissionDesc, SlippageDesc, ExcludedInstrumentsDesc,
                             StartDate, EndDate, DateRangeType, NumberOfPeriods, IntradayTrading, ResultsSaved, mId}
   If mId = 0 Then
    ' Storing the returned ID makes DetailId valid and makes later saves take the UPDATE branch.
    mId = dspDatabase.Insert("INSERT INTO executions (portfolio_id, name, description, execution_type, risk_free_rate, initial_capital, commission_desc, slippage_desc, " &
                             "excluded_instruments_desc, start_date, end_date, date_range_type, number_of_periods, intraday_trading, results_saved) " &
                             "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14)", laArgs)
   Else
    dspDatabase.Execute("UPDATE executions SET portfolio_id = @p0, name = @p1, description = @p2, execution_type = @p3, risk_free_rate = @p4, initial_capital = @p5, " &
                        "commission_desc = @p6, slippage_desc = @p7, excluded_instruments_desc = @p8, start_date = @p9, end_date = @p10, date_range_type = @p11, " &
                        "number_of_periods = @p12, intraday_trading = @p13, results_saved = @p14 WHERE execution_id = @p15", laArgs)
   End If
  End Sub

  Public Sub UpdateExecDescription()
   ' Changes only the description column of the row that mId names, leaving every other column as
   ' it was last saved.
   dspDatabase.Execute("UPDATE executions SET description = @p0 WHERE execution_id = @p1", Description, mId)
  End Sub

  Public Sub LoadDetails(ByVal id As Integer)
   ' Nothing is assigned until the row is found, so an unknown ID throws and leaves the current
   ' record untouched.
   Dim loTable As DataTable = dspDatabase.Query("SELECT * FROM executions WHERE execution_id = @p0", id)
   If loTable.Rows.Count = 0 Then Throw New ArgumentException("No execution with ID " & id)
   Dim loRow As DataRow = loTable.Rows(0)
   mId = id
   Portfolio = CInt(loRow("portfolio_id"))
   ' The name is read with CStr, unlike the other text columns, which go through Text so that NULL
   ' becomes an empty string.
   DetailName = CStr(loRow("name"))
   Description = Text(loRow("description"))
   ExecutionType = Text(loRow("execution_type"))
   RiskFreeRate = CDbl(loRow("risk_free_rate"))
   InitialCapital = CInt(loRow("initial_capital"))
   CommissionDesc = Text(loRow("commission_desc"))
   SlippageDesc = Text(loRow("slippage_desc"))
   ExcludedInstrumentsDesc = Text(loRow("excluded_instruments_desc"))
   StartDate = dspDatabase.ToDate(loRow("start_date"))
   EndDate = dspDatabase.ToDate(loRow("end_date"))
   DateRangeType = CInt(loRow("date_range_type"))
   NumberOfPeriods = CInt(loRow("number_of_periods"))
   ' The flags are stored as integers; any nonzero value reads as True.
   IntradayTrading = CLng(loRow("intraday_trading")) <> 0
   ResultsSaved = CLng(loRow("results_saved")) <> 0
  End Sub

  ''' <summary>Deletes the execution (theId, or this one for -1) with its snapshot and analyses; its result
  ''' files too unless keepFiles.</summary>
  Public Sub DeleteDetailItem(ByVal keepFiles As Boolean, ByVal theId As Integer)
   ' Any negative theId, not only -1, selects this record's own ID. For example, (True, -1) on
   ' loaded execution 12 deletes execution 12 and keeps its files.
   Dim lnId As Integer = If(theId < 0, mId, theId)
   ' The execution's analyses are removed first, each through DeleteAnalysisRows, and only then
   ' the execution's own rows.
   For Each loRow As DataRow In dspDatabase.Query("SELECT analysis_id FROM analyses WHERE execution_id = @p0", lnId).Rows
    DeleteAnalysisRows(CInt(loRow("analysis_id")))
   Next
   ' The snapshot tables are cleared before the executions row, which comes last in the list.
   For Each lsTable As String In {"execution_groups", "execution_instruments", "execution_references", "execution_parameters", "execution_exchange_rates",
                                  "execution_roll_rates", "execution_wf_periods", "executions"}
    dspDatabase.Execute("DELETE FROM " & lsTable & " WHERE execution_id = @p0", lnId)
   Next
   ' The results folder is found from the ID, so this runs after the rows are gone but still has
   ' lnId.
   If Not keepFiles Then DeleteFolder(ResultsExternalFilesPath(lnId))
  End Sub

  ''' <summary>Nothing is held open: every call uses its own connection.</summary>
  Public Sub Dispose()
  End Sub

#End Region

#Region "Properties"

  Public ReadOnly Property DetailId As Integer
   Get
    ' Changes only through SaveDetails' insert, LoadDetails or InitializeCurrentRecord.
    Return mId
   End Get
  End Property

  Public Property Portfolio As Integer
  Public Property DetailName As String
  Public Property Description As String
  Public Property ExecutionType As String
  Public Property RiskFreeRate As Double
  Public Property InitialCapital As Integer
  Public Property CommissionDesc As String
  Public Property SlippageDesc As String
  Public Property ExcludedInstrumentsDesc As String
  Public Property StartDate As Date
  Public Property EndDate As Date
  Public Property DateRangeType As Integer
  Public Property NumberOfPeriods As Integer
  Public Property IntradayTrading As Object
  Public Property ResultsSaved As Boolean

#End Region

#Region "Snapshot"

  ''' <summary>
  ''' Stores the snapshot of the saved execution: every portfolio group, each collected instrument with its
  ''' price variable (created when missing), the groups' additional data series, the parameters of the
  ''' strategies, ranking and money-management components, constraints and portfolio stops with the four
  ''' arrays applied (conventions of pcBacktestEnv's Get*ParameterList), and the exchange and roll rates.
  ''' Returns the execution ID.
  ''' </summary>
  Public Function PrepareExecution(ByVal strategyParameters As PortfolioParameterRecord(), ByVal mmParameters As PortfolioParameterRecord(),
                                   ByVal rankingParameters As PortfolioParameterRecord(), ByVal portfolioParameters As PortfolioParameterRecord(),
                                   ByVal instruments As dspPortfolio.PortfolioInstrumentCollection, ByVal exchangeRates As List(Of CurrencyExchangeRecord),
                                   ByVal rollRates As List(Of RollRateRequest)) As Integer
   ' Reloads the portfolio whenever the held provider is for another portfolio, so the groups
   ' copied below always belong to this execution's Portfolio.
   If mPortfolioDsp Is Nothing OrElse mPortfolioDsp.DetailId <> Portfolio Then
    mPortfolioDsp = New dspPortfolio
    mPortfolioDsp.LoadDetails(Portfolio)
   End If
   ' With no groups, the snapshot gets no group rows and therefore no strategy, ranking,
   ' money-management or instrument rows. Constraints, stops and rates are still written.
   Dim loGroups As List(Of dspSystemGroup) = If(mPortfolioDsp.SystemGroups, New List(Of dspSystemGroup))
   For i As Integer = 0 To loGroups.Count - 1
    ' group_index keeps the portfolio's group order, which GetExecSystemGroupIDS later returns.
    ' These rows must exist before the parameter copies, since GROUPS reads them.
    dspDatabase.Execute("INSERT INTO execution_groups (execution_id, group_index, group_id) VALUES (@p0, @p1, @p2)", mId, i, loGroups(i).DetailId)
   Next

   ' Parameters as defined.
   Const INSERT_PARAMS As String = "INSERT INTO execution_parameters (execution_id, kind, group_id, owner_id, " & PARAM_COLUMNS & ") "
   ' Limits the copies to the groups just written for this execution.
   Const GROUPS As String = "(SELECT group_id FROM execution_groups WHERE execution_id = @p0)"
   ' Copies every strategy parameter of the groups, with group_id taken from the strategy and
   ' owner_id set to the strategy ID. This is the key that ApplyParameter and GetSysGrpStrategies
   ' use.
   dspDatabase.Execute(INSERT_PARAMS & "SELECT @p0, 'strategy', s.group_id, s.strategy_id, p." & PARAM_COLUMNS.Replace(", ", ", p.") &
                       " FROM strategy_parameters p JOIN strategies s ON s.strategy_id = p.strategy_id WHERE s.group_id IN " & GROUPS & " ORDER BY p.parameter_id", mId)
   For Each lsKind As String In {"ranking", "mm"}
    ' The group setting that names which component's parameters to copy for this kind.
    Dim lsSetting As String = If(lsKind = "ranking", "RankingComponentID", "MoneyManagementComponentID")
    ' Only the parameters of the component chosen in each group's setting are copied, because the
    ' setting text is cast to an integer and compared with component_id. A group whose setting is
    ' missing gets no rows of this kind.
    dspDatabase.Execute(INSERT_PARAMS & "SELECT @p0, @p1, p.group_id, p.component_id, p." & PARAM_COLUMNS.Replace(", ", ", p.") &
                        " FROM group_component_parameters p WHERE p.group_id IN " & GROUPS &
                        " AND p.component_id = (SELECT CAST(value AS INTEGER) FROM strategy_group_settings s WHERE s.group_id = p.group_id AND s.name = @p2) ORDER BY p.parameter_id",
                        mId, lsKind, lsSetting)
   Next
   ' Constraint parameters are stored with group_id 0 and owner_id set to the constraint type.
   ' GetExecPortfolioConstraints reads them back with that pair.
   dspDatabase.Execute(INSERT_PARAMS & "SELECT @p0, 'constraint', 0, c.constraint_type, p." & PARAM_COLUMNS.Replace(", ", ", p.") &
                       " FROM constraint_parameters p JOIN constraints c ON c.constraint_id = p.constraint_id WHERE c.portfolio_id = @p1 ORDER BY p.parameter_id", mId, Portfolio)
   ' Portfolio-stop parameters are stored with group_id 1 and owner_id set to the stop's component
   ' ID, which GetPortfolioStops uses to read them back.
   dspDatabase.Execute(INSERT_PARAMS & "SELECT @p0, 'stop', 1, s.component_id, p." & PARAM_COLUMNS.Replace(", ", ", p.") &
                       " FROM portfolio_stop_parameters p JOIN portfolio_stops s ON s.stop_id = p.stop_id WHERE s.portfolio_id = @p1 ORDER BY p.parameter_id", mId, Portfolio)

   ' The caller's values.
   ApplyParameters("strategy", strategyParameters)
   ApplyParameters("mm", mmParameters)
   ApplyParameters("ranking", rankingParameters)
   If portfolioParameters IsNot Nothing Then
    For Each lcRecord As PortfolioParameterRecord In portfolioParameters
     ' A portfolio record with group ID 0 is treated as a constraint; any other is treated as a
     ' stop. Only group ID 1 matches the copied stop rows, so a record with another ID is inserted
     ' with that ID.
     ApplyParameter(If(lcRecord.SystemGroupId = 0, "constraint", "stop"), lcRecord)
    Next
   End If

   ' Instruments with the price variable at the group's compression, and the additional data series.
   Dim loPrice As New dspPrice(True)
   For Each loGroup As dspSystemGroup In loGroups
    ' Instrument IDs of this group in first-seen order. Repeats in the collection are skipped, so
    ' each instrument gets one execution_instruments row per group.
    Dim loTrading As New List(Of Integer)
    For Each lcItem As dspPortfolio.PortfolioInstrument In instruments
     If lcItem.SystemGroupID = loGroup.DetailId AndAlso Not loTrading.Contains(lcItem.InstrumentID) Then
      loTrading.Add(lcItem.InstrumentID)
      dspDatabase.Execute("INSERT INTO execution_instruments (execution_id, group_id, instrument_id, price_id) VALUES (@p0, @p1, @p2, @p3)",
                          mId, loGroup.DetailId, lcItem.InstrumentID, GroupPriceId(loPrice, loGroup, lcItem.InstrumentID))
     End If
    Next
    ' Each additional data series of the group, in data_index order, gets one reference row for
    ' every trading instrument that can be resolved.
    For Each loSeries As DataRow In dspDatabase.Query("SELECT * FROM reference_series WHERE group_id = @p0 ORDER BY data_index", loGroup.DetailId).Rows
     For Each lnTrading As Integer In loTrading
      ' An explicit mapping for this trading instrument, marked use_default = 0, takes precedence
      ' over the series defaults.
      Dim loReference As Object = dspDatabase.Scalar("SELECT reference_instrument_id FROM reference_series_instruments WHERE reference_series_id = @p0 AND trading_instrument_id = @p1 AND use_default = 0",
                                                     loSeries("reference_series_id"), lnTrading)
      ' Without a mapping, a series flagged use_trading_instrument refers to the trading
      ' instrument itself; otherwise it uses the series' own reference instrument. For example,
      ' with the flag set, trading instrument 7 references 7, and with no flag and a NULL
      ' reference nothing is resolved.
      If loReference Is Nothing Then loReference = If(CLng(loSeries("use_trading_instrument")) <> 0, lnTrading, If(IsDBNull(loSeries("reference_instrument_id")), Nothing, loSeries("reference_instrument_id")))
      ' When nothing resolves, that trading instrument simply has no row for this series.
      If loReference IsNot Nothing Then
       ' The reference price is taken at the group's compression, just like the trading price, and
       ' is created if it is missing.
       dspDatabase.Execute("INSERT INTO execution_references (execution_id, group_id, data_index, override_default_interval, compression, minutes, trading_instrument_id, " &
                           "reference_instrument_id, reference_price_id) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                           mId, loGroup.DetailId, loSeries("data_index"), loSeries("override_default_interval"), loSeries("compression"), loSeries("minutes"), lnTrading,
                           CInt(loReference), GroupPriceId(loPrice, loGroup, CInt(loReference)))
      End If
     Next
    Next
   Next

   If exchangeRates IsNot Nothing Then
    For Each lcRate As CurrencyExchangeRecord In exchangeRates
     With lcRate
      ' No column list is given, so the values bind to the table's columns by position:
      ' execution_id first, then the eighteen record fields in this order. Rows that conflict with
      ' a table constraint are skipped.
      dspDatabase.Execute("INSERT OR IGNORE INTO execution_exchange_rates VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18)",
                          mId, .ExchangeRateID, .IsDailyRate, .BaseSymbol, .ExchangeSymbol, .InversePrice1, .InstrumentID1, .Symbol1, .PriceID1, .InstrumentAskID1, .SymbolAsk1,
                          .PriceAskID1, .InversePrice2, .InstrumentID2, .Symbol2, .PriceID2, .InstrumentAskID2, .SymbolAsk2, .PriceAskID2)
     End With
    Next
   End If
   If rollRates IsNot Nothing Then
    For Each lcRoll As RollRateRequest In rollRates
     ' Only the instrument and symbol of each roll-rate request are stored; GetPortfolioRollRates
     ' returns them in this order.
     dspDatabase.Execute("INSERT OR IGNORE INTO execution_roll_rates (execution_id, instrument_id, symbol) VALUES (@p0, @p1, @p2)", mId, lcRoll.rrID, lcRoll.Symbol)
    Next
   End If
   ' Returns the execution ID that all the snapshot rows were written under.
   Return mId
  End Function

  Private Sub ApplyParameters(ByVal kind As String, ByVal records As PortfolioParameterRecord())
   ' A Nothing array leaves the defined values of that kind unchanged.
   If records Is Nothing Then Return
   For Each lcRecord As PortfolioParameterRecord In records
    ApplyParameter(kind, lcRecord)
   Next
  End Sub

  ''' <summary>The record's value (and range) replaces the defined one of the same name; a parameter the
  ''' definition does not hold is added.</summary>
  Private Sub ApplyParameter(ByVal kind As String, ByVal record As PortfolioParameterRecord)
   With record.Parm
    ' The value is stored as invariant-culture text, so 1.5 is saved as "1.5" under any user
    ' culture. Parameters parses it back with the same culture.
    Dim lsValue As String = Convert.ToString(.Value, CultureInfo.InvariantCulture)
    ' The match uses kind, group, owner and a case-insensitive name, so "length" updates a defined
    ' "Length". Execute's result is the number of rows changed.
    If dspDatabase.Execute("UPDATE execution_parameters SET value = @p0, ranged = @p1, min_value = @p2, max_value = @p3, step = @p4 " &
                           "WHERE execution_id = @p5 AND kind = @p6 AND group_id = @p7 AND owner_id = @p8 AND name = @p9 COLLATE NOCASE",
                           lsValue, .Ranged, .Min, .Max, .ParmStep, mId, kind, record.SystemGroupId, record.StrategyInstanceId, .Name) = 0 Then
     ' No defined row matched, so a new row is inserted with the record's own description and
     ' type.
     dspDatabase.Execute("INSERT INTO execution_parameters (execution_id, kind, group_id, owner_id, " & PARAM_COLUMNS & ") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)",
                         mId, kind, record.SystemGroupId, record.StrategyInstanceId, .Name, .Description, CInt(.Type), lsValue, .Ranged, .Min, .Max, .ParmStep)
    End If
   End With
  End Sub

  ''' <summary>The instrument's price variable at the group's compression (bar interval 0 for daily groups), created when missing.</summary>
  Private Shared Function GroupPriceId(ByVal price As dspPrice, ByVal group As dspSystemGroup, ByVal instrumentId As Integer) As Integer
   ' Only the Minute and Tick compressions carry a bar interval. For example, a 5-minute group
   ' looks up interval 5, while a daily group looks up 0 whatever IntraDayMinutes holds.
   Dim lbIntraday As Boolean = group.CompressionID = enumCompression.Minute OrElse group.CompressionID = enumCompression.Tick
   Dim lnInterval As Integer = If(lbIntraday, group.IntraDayMinutes, 0)
   ' The lookup returns ID 0 when no price variable exists for this combination.
   Dim lnPriceId As Integer = price.PriceIdByCompressionQuick(instrumentId, CType(group.CompressionID, enumCompression), lnInterval, group.VolumeType).ID
   If lnPriceId = 0 Then
    Dim lsSymbol As String = CStr(dspDatabase.Scalar("SELECT symbol FROM instruments WHERE instrument_id = @p0", instrumentId))
    ' The group's Compression text is used as the compression name of the new price variable.
    lnPriceId = price.AddPriceQuick(instrumentId, lsSymbol, CType(group.CompressionID, enumCompression), group.Compression, lnInterval, group.VolumeType)
   End If
   Return lnPriceId
  End Function

  Public Function GetPortfolioExecutionRecord() As PortfolioExecutionRecord
   Dim lcRecord As New PortfolioExecutionRecord
   lcRecord.Name = DetailName
   lcRecord.BaseCurrency = CStr(dspDatabase.Scalar("SELECT currency FROM portfolios WHERE portfolio_id = @p0", Portfolio))
   ' The culture chooses the format name and symbol for the portfolio's base currency.
   Dim loCulture As CultureInfo = CurrencyCulture(lcRecord.BaseCurrency)
   lcRecord.CurrencyFormat = loCulture.Name
   lcRecord.CurrencySymbol = loCulture.NumberFormat.CurrencySymbol
   lcRecord.InitCapital = InitialCapital
   ' When the configuration has no value, Monthly is used.
   lcRecord.SharpePeriod = If(dspConfig.Value("SharpePeriod"), "Monthly")
   lcRecord.RiskFreeRate = RiskFreeRate
   ' The product of the iteration counts of all ranged parameters. For example, two ranged
   ' parameters with 5 and 3 iterations give 15; with none, it stays 1.
   lcRecord.ParameterIterations = 1
   For Each lcParameter As PortfolioOptimizationParameter In GetPortfolioOptimizationParameters()
    lcRecord.ParameterIterations *= lcParameter.Iterations
   Next
   lcRecord.IntradayTrading = IntradayTrading
   lcRecord.ResultsSaved = ResultsSaved
   Return lcRecord
  End Function

  ''' <summary>The user's culture when it uses the currency, else the first culture of the user's language that
  ''' does, else any that does (invariant when none).</summary>
  Private Shared Function CurrencyCulture(ByVal currency As String) As CultureInfo
   ' The user's culture comes from the customization's UI locale ID.
   Dim loUser As CultureInfo = CultureInfo.GetCultureInfo(tsiCustomization.Instance().UILocaleID)
   ' The user's culture is tried first. After it come all specific cultures, with those sharing
   ' the user's language first; OrderBy is stable, so each part keeps GetCultures order.
   Dim loCultures As IEnumerable(Of CultureInfo) = {loUser}.Concat(CultureInfo.GetCultures(CultureTypes.SpecificCultures).
    OrderBy(Function(c) If(c.TwoLetterISOLanguageName = loUser.TwoLetterISOLanguageName, 0, 1)))
   For Each loCulture As CultureInfo In loCultures
    ' The invariant culture (empty name) and neutral cultures are skipped, since they have no
    ' region for RegionInfo. For example, a de-DE user and currency CHF: de-DE uses EUR, so German
    ' Swiss de-CH is found before any other language.
    If loCulture.Name <> String.Empty AndAlso Not loCulture.IsNeutralCulture AndAlso New RegionInfo(loCulture.Name).ISOCurrencySymbol = currency Then Return loCulture
   Next
   Return CultureInfo.InvariantCulture
  End Function

  ''' <summary>One entry per ranged parameter, at its first value: Iterations = (max - min) / step + 1.</summary>
  Public Function GetPortfolioOptimizationParameters() As List(Of PortfolioOptimizationParameter)
   Dim loList As New List(Of PortfolioOptimizationParameter)
   ' rowid order is insertion order: the copied definitions first, then parameters added by
   ' ApplyParameter.
   For Each loRow As DataRow In dspDatabase.Query("SELECT * FROM execution_parameters WHERE execution_id = @p0 AND ranged = 1 ORDER BY rowid", mId).Rows
    Dim lcParameter As New PortfolioOptimizationParameter
    lcParameter.SystemGroupIDX = CInt(loRow("group_id"))
    lcParameter.SystemGroupStrategyIDX = CInt(loRow("owner_id"))
    Select Case CStr(loRow("kind"))
     ' Kinds map to portfolio parameter types; "stop" has no case of its own and falls to
     ' MONITOR_PARAMETER.
     Case "strategy" : lcParameter.PortParameterType = enumPortfolioParameterType.Strategy
     Case "ranking" : lcParameter.PortParameterType = enumPortfolioParameterType.RANKING_PARAMETER
     Case "mm" : lcParameter.PortParameterType = enumPortfolioParameterType.MONEY_MANAGEMENT_PARAMETER
     Case "constraint" : lcParameter.PortParameterType = enumPortfolioParameterType.CONSTRAINT_PARAMETER
     Case Else : lcParameter.PortParameterType = enumPortfolioParameterType.MONITOR_PARAMETER
    End Select
    lcParameter.PName = CStr(loRow("name"))
    lcParameter.ParamType = 1
    lcParameter.MinValue = CDbl(loRow("min_value"))
    lcParameter.MaxValue = CDbl(loRow("max_value"))
    lcParameter.ParmStep = CDbl(loRow("step"))
    lcParameter.Iterations = 1
    ' A zero or negative step, or max not above min, leaves a single iteration.
    If lcParameter.ParmStep > 0 AndAlso lcParameter.MaxValue > lcParameter.MinValue Then
     ' The tiny addition absorbs floating-point error. For example, min 0.1, max 0.3 and step 0.1
     ' give 1.9999999999999998, which becomes 2 and so 3 iterations. Min 10, max 20 and step 2.5
     ' give 5 iterations.
     lcParameter.Iterations = CInt(Math.Floor((lcParameter.MaxValue - lcParameter.MinValue) / lcParameter.ParmStep + 0.000000001)) + 1
    End If
    ' Each entry starts at its minimum, on iteration 1.
    lcParameter.CurrentValue = lcParameter.MinValue
    lcParameter.CurrentIteration = 1
    loList.Add(lcParameter)
   Next
   Return loList
  End Function

  ''' <summary>The snapshot's parameters of one owner, in order.</summary>
  Private Function Parameters(ByVal kind As String, ByVal groupId As Integer, ByVal ownerId As Integer) As List(Of ParameterRecord)
   Dim loList As New List(Of ParameterRecord)
   For Each loRow As DataRow In dspDatabase.Query("SELECT * FROM execution_parameters WHERE execution_id = @p0 AND kind = @p1 AND group_id = @p2 AND owner_id = @p3 ORDER BY rowid",
                                                  mId, kind, groupId, ownerId).Rows
    Dim lcParameter As New ParameterRecord
    lcParameter.Name = CStr(loRow("name"))
    lcParameter.Description = Text(loRow("description"))
    lcParameter.Type = CType(CInt(loRow("param_type")), enumParamType)
    lcParameter.Value = Text(loRow("value"))
    ' The default is the snapshot's value after the caller's values were applied, not the
    ' strategy's defined default.
    lcParameter.DefaultValue = lcParameter.Value
    lcParameter.Ranged = CLng(loRow("ranged")) <> 0
    lcParameter.Min = CDbl(loRow("min_value"))
    lcParameter.Max = CDbl(loRow("max_value"))
    ' CInt rounds to an integer with banker's rounding, so a step of 2.5 becomes 2 and a step of
    ' 0.5 becomes 0.
    lcParameter.ParmStep = CInt(loRow("step"))
    ' Non-numeric values leave CurVal at 0, since TryParse sets its output to 0 on failure.
    Double.TryParse(CStr(lcParameter.Value), NumberStyles.Float, CultureInfo.InvariantCulture, lcParameter.CurVal)
    loList.Add(lcParameter)
   Next
   Return loList
  End Function

  Public ReadOnly Property GetExecPortfolioConstraints As PortfolioConstraint()
   Get
    Dim loList As New List(Of PortfolioConstraint)
    ' The constraint list comes from the portfolio's current constraints table, in constraint_id
    ' order. Only their parameters come from the snapshot, keyed by group 0 and the constraint
    ' type.
    For Each loRow As DataRow In dspDatabase.Query("SELECT constraint_type FROM constraints WHERE portfolio_id = @p0 ORDER BY constraint_id", Portfolio).Rows
     Dim lnType As Integer = CInt(loRow("constraint_type"))
     Dim loParameters As New List(Of ConstraintParameterRecord)
     For Each lcParameter As ParameterRecord In Parameters("constraint", 0, lnType)
      loParameters.Add(New ConstraintParameterRecord With {.Name = lcParameter.Name, .Type = lcParameter.Type, .Value = lcParameter.Value})
     Next
     loList.Add(New PortfolioConstraint(CType(lnType, enumConstraintType), loParameters.ToArray()))
    Next
    Return loList.ToArray()
   End Get
  End Property

  Public ReadOnly Property GetPortfolioStops As PortfolioStopStrategy()
   Get
    Dim loList As New List(Of PortfolioStopStrategy)
    ' The stop list and each stop's component details come from the current tables. The parameters
    ' come from the snapshot under group 1 and the component ID.
    For Each loRow As DataRow In dspDatabase.Query("SELECT c.component_id, c.name, c.description, c.dll_name, c.dll_class FROM portfolio_stops s " &
                                                   "JOIN components c ON c.component_id = s.component_id WHERE s.portfolio_id = @p0 ORDER BY s.stop_id", Portfolio).Rows
     Dim lcStop As New PortfolioStopStrategy
     lcStop.ComponentID = CInt(loRow("component_id"))
     lcStop.ComponentName = CStr(loRow("name"))
     lcStop.ComponentDescr = Text(loRow("description"))
     lcStop.DLLName = Text(loRow("dll_name"))
     lcStop.DLLClass = Text(loRow("dll_class"))
     lcStop.Parms = Parameters("stop", 1, lcStop.ComponentID).ToArray()
     loList.Add(lcStop)
    Next
    Return loList.ToArray()
   End Get
  End Property

  ''' <summary>The execution's trading and reference instruments.</summary>
  Public Function GetPortfolioInstruments() As InstrumentRecord()
   ' UNION removes repeats, so an instrument that is both traded and referenced is read once. The
   ' filter text binds mId as @p0 in both halves.
   Return dspInstrument.ReadInstruments("instrument_id IN (SELECT instrument_id FROM execution_instruments WHERE execution_id = @p0 " &
                                        "UNION SELECT reference_instrument_id FROM execution_references WHERE execution_id = @p0)", mId)
  End Function

  Public ReadOnly Property GetExecSystemGroupIDS As Integer()
   Get
    ' Ordered by group_index, so the groups come back in the order PrepareExecution wrote them.
    Return dspDatabase.Query("SELECT group_id FROM execution_groups WHERE execution_id = @p0 ORDER BY group_index", mId).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("group_id"))).ToArray()
   End Get
  End Property

  ''' <summary>The group's settings; ranking and money-management parameters from the snapshot.</summary>
  Public Function GetExecSysGrp(ByVal groupId As Integer) As ExecSystemGroup
   ' The group's settings are loaded from the current group definition, not from the snapshot.
   Dim loGroup As New dspSystemGroup
   loGroup.LoadDetails(groupId)
   Dim lcGroup As New ExecSystemGroup
   lcGroup.SystemGroupID = groupId
   lcGroup.SGName = loGroup.DetailName
   lcGroup.DataCompression = loGroup.CompressionID
   lcGroup.BarInterval = loGroup.IntraDayMinutes
   lcGroup.VolumeType = loGroup.VolumeType
   ' The group's MaxBars setting, or 50 when it is unset.
   lcGroup.BarsRequired = CInt(Setting(loGroup, "MaxBars", 50))
   ' The asset class of the group's first snapshot instrument, by insertion order; 0 when the
   ' group has no instruments.
   lcGroup.AssetClass = CInt(If(dspDatabase.Scalar("SELECT i.asset_class FROM execution_instruments e JOIN instruments i ON i.instrument_id = e.instrument_id " &
                                                   "WHERE e.execution_id = @p0 AND e.group_id = @p1 ORDER BY e.rowid LIMIT 1", mId, groupId), 0L))
   lcGroup.MoneyManagementComponentID = CInt(Setting(loGroup, "MoneyManagementComponentID", 0))
   lcGroup.RankingComponentID = CInt(Setting(loGroup, "RankingComponentID", 0))
   lcGroup.RankingCompression = CInt(Setting(loGroup, "RankingCompression", 0))
   lcGroup.RankingMinuteBars = CInt(Setting(loGroup, "RankingMinuteBars", 0))
   lcGroup.RankingCalcCompression = CInt(Setting(loGroup, "RankingCalcCompression", 0))
   lcGroup.RankingCalcMinuteBars = CInt(Setting(loGroup, "RankingCalcMinuteBars", 0))
   lcGroup.RankingFilterMethod = CInt(Setting(loGroup, "RankingFilterMethod", 0))
   ' Kept as a Double, unlike the other settings, which are converted with CInt.
   lcGroup.RankingFilterLimit = Setting(loGroup, "RankingFilterLimit", 0)
   lcGroup.RankingBarsRequired = CInt(Setting(loGroup, "RankingBarsRequired", 0))
   Dim loMM As List(Of ParameterRecord) = Parameters("mm", groupId, lcGroup.MoneyManagementComponentID)
   ' An empty list is returned as Nothing, not as an empty collection.
   lcGroup.MoneyManagementParms = If(loMM.Count = 0, Nothing, loMM)
   Dim loRanking As List(Of ParameterRecord) = Parameters("ranking", groupId, lcGroup.RankingComponentID)
   lcGroup.RankingParms = If(loRanking.Count = 0, Nothing, loRanking.ToArray())

   ' Additional data series: PriceID holds 1-based positions in GetSysGrpPrices.
   Dim loPrices As List(Of SystemGroupPriceIDS) = GroupPrices(groupId)
   Dim loSeries As New List(Of SystemGroupReferenceSeries)
   Dim loRows As DataTable = dspDatabase.Query("SELECT * FROM execution_references WHERE execution_id = @p0 AND group_id = @p1 ORDER BY data_index, rowid", mId, groupId)
   ' Distinct keeps first-seen order, and the rows are sorted by data_index, so the series come
   ' out in ascending data_index.
   For Each lnIndex As Integer In loRows.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("data_index"))).Distinct()
    ' The rows of one series, one per trading instrument that resolved a reference.
    Dim loSeriesRows As DataRow() = loRows.Select("data_index = " & lnIndex)
    Dim lcSeries As New SystemGroupReferenceSeries
    lcSeries.DataIndex = lnIndex
    ' The flag is read from the series' first row; every row of a series was copied from the same
    ' reference_series row.
    lcSeries.OverrideDefaultInterval = CLng(loSeriesRows(0)("override_default_interval")) <> 0
    lcSeries.TradingInstrumentID = loSeriesRows.Select(Function(r) CInt(r("trading_instrument_id"))).ToArray()
    lcSeries.CompressionID = loSeriesRows.Select(Function(r) CType(CInt(r("compression")), enumCompressionTypes)).ToArray()
    lcSeries.Minutes = loSeriesRows.Select(Function(r) CInt(r("minutes"))).ToArray()
    ' The position is taken in the same list GetSysGrpPrices returns. For example, with prices
    ' [10, 11, 30], reference price 30 is at index 2 and becomes PriceID 3.
    lcSeries.PriceID = loSeriesRows.Select(Function(r) loPrices.FindIndex(Function(p) p.PriceID = CInt(r("reference_price_id"))) + 1).ToArray()
    loSeries.Add(lcSeries)
   Next
   lcGroup.RefSeries = If(loSeries.Count = 0, Nothing, loSeries.ToArray())
   Return lcGroup
  End Function

  Private Shared Function Setting(ByVal group As dspSystemGroup, ByVal name As String, ByVal defaultValue As Double) As Double
   Dim loValue As Object = group.GetInfoValue(name)
   ' A missing or empty setting returns the default. Any other value must parse as an
   ' invariant-culture number, or Double.Parse throws.
   If loValue Is Nothing OrElse CStr(loValue) = String.Empty Then Return defaultValue
   Return Double.Parse(CStr(loValue), CultureInfo.InvariantCulture)
  End Function

  ''' <summary>The group's prices: its trading instruments', then those of reference instruments not traded; Nothing when it has none.</summary>
  Public Function GetSysGrpPrices(ByVal groupId As Integer) As SystemGroupPriceIDS()
   Dim loPrices As List(Of SystemGroupPriceIDS) = GroupPrices(groupId)
   ' Nothing rather than an empty array when the group has no prices.
   Return If(loPrices.Count = 0, Nothing, loPrices.ToArray())
  End Function

  Private Function GroupPrices(ByVal groupId As Integer) As List(Of SystemGroupPriceIDS)
   Dim loList As New List(Of SystemGroupPriceIDS)
   ' Trading prices (part 0) come before reference prices (part 1), each in insertion order. The
   ' row is then read by column position: instrument first, then price.
   For Each loRow As DataRow In dspDatabase.Query("SELECT instrument_id, price_id FROM (SELECT 0 AS part, rowid AS seq, instrument_id, price_id FROM execution_instruments WHERE execution_id = @p0 AND group_id = @p1 " &
                                                  "UNION ALL SELECT 1, rowid, reference_instrument_id, reference_price_id FROM execution_references WHERE execution_id = @p0 AND group_id = @p1) ORDER BY part, seq", mId, groupId).Rows
    ' Deduplicated by price ID, so the first occurrence keeps its instrument. For example, a
    ' reference series pointing at a traded instrument adds nothing new, and 1-based positions
    ' stay stable for GetExecSysGrp.
    If Not loList.Exists(Function(p) p.PriceID = CInt(loRow(1))) Then
     loList.Add(New SystemGroupPriceIDS With {.InstrumentID = CInt(loRow(0)), .PriceID = CInt(loRow(1))})
    End If
   Next
   Return loList
  End Function

  ''' <summary>The price IDs of the group's trading instruments; sessions gets each one's session template when it has one.</summary>
  Public Function GetStratGrpTradingInsts(ByVal groupId As Integer, ByRef sessions As Dictionary(Of Integer, String)) As Integer()
   ' The caller's dictionary is always replaced, so it never holds entries from an earlier call.
   sessions = New Dictionary(Of Integer, String)
   Dim loIds As New List(Of Integer)
   ' The LEFT JOIN keeps a price ID even when its price variable row is missing; its template is
   ' then NULL and no session is recorded.
   For Each loRow As DataRow In dspDatabase.Query("SELECT e.price_id, v.session_template FROM execution_instruments e LEFT JOIN price_variables v ON v.price_id = e.price_id " &
                                                  "WHERE e.execution_id = @p0 AND e.group_id = @p1 ORDER BY e.rowid", mId, groupId).Rows
    loIds.Add(CInt(loRow("price_id")))
    ' Keyed by price ID; a repeated price ID keeps the last template read.
    If Text(loRow("session_template")) <> String.Empty Then sessions(CInt(loRow("price_id"))) = CStr(loRow("session_template"))
   Next
   Return loIds.ToArray()
  End Function

  Public Function GetSysGrpStrategies(ByVal groupId As Integer) As SystemGroupStrategy()
   Dim loList As New List(Of SystemGroupStrategy)
   ' The strategies come from the current strategies table; only their parameter values come from
   ' the snapshot.
   For Each loRow As DataRow In dspDatabase.Query("SELECT * FROM strategies WHERE group_id = @p0 ORDER BY strategy_id", groupId).Rows
    Dim lcStrategy As New SystemGroupStrategy
    lcStrategy.StrategyInstId = CInt(loRow("strategy_id"))
    lcStrategy.Name = CStr(loRow("name"))
    lcStrategy.StrategyType = CStr(loRow("strategy_type"))
    lcStrategy.StrategyVersion = Text(loRow("version"))
    lcStrategy.StrategyDLLName = Text(loRow("dll_name"))
    lcStrategy.StrategyDLLClass = Text(loRow("dll_class"))
    ' A strategy whose parameters are not in the snapshot gets an empty list.
    lcStrategy.Parameters = Parameters("strategy", groupId, lcStrategy.StrategyInstId).Select(
     Function(p) New SystemGroupStrategyParameter With {.Name = p.Name, .Descr = p.Description, .ParamType = p.Type, .InstanceValue = p.Value, .Ranged = p.Ranged}).ToList()
    loList.Add(lcStrategy)
   Next
   Return loList.ToArray()
  End Function

#End Region

#Region "Exchange and roll rates"

  Public ReadOnly Property GetPortfolioConversionRates As CurrencyExchangeRecord()
   Get
    Dim loList As New List(Of CurrencyExchangeRecord)
    ' Reads back the rows PrepareExecution wrote, in the same order; the column names here are
    ' those of execution_exchange_rates.
    For Each loRow As DataRow In dspDatabase.Query("SELECT * FROM execution_exchange_rates WHERE execution_id = @p0 ORDER BY rowid", mId).Rows
     Dim lcRate As New CurrencyExchangeRecord
     lcRate.ExchangeRateID = CInt(loRow("exchange_rate_id"))
     lcRate.IsDailyRate = CLng(loRow("is_daily")) <> 0
     lcRate.BaseSymbol = Text(loRow("base_symbol"))
     lcRate.ExchangeSymbol = Text(loRow("exchange_symbol"))
     lcRate.InversePrice1 = CLng(loRow("inverse1")) <> 0
     lcRate.InstrumentID1 = CInt(loRow("instrument_id1"))
     lcRate.Symbol1 = Text(loRow("symbol1"))
     lcRate.PriceID1 = CInt(loRow("price_id1"))
     lcRate.InstrumentAskID1 = CInt(loRow("instrument_ask_id1"))
     lcRate.SymbolAsk1 = Text(loRow("symbol_ask1"))
     lcRate.PriceAskID1 = CInt(loRow("price_ask_id1"))
     lcRate.InversePrice2 = CLng(loRow("inverse2")) <> 0
     lcRate.InstrumentID2 = CInt(loRow("instrument_id2"))
     lcRate.Symbol2 = Text(loRow("symbol2"))
     lcRate.PriceID2 = CInt(loRow("price_id2"))
     lcRate.InstrumentAskID2 = CInt(loRow("instrument_ask_id2"))
     lcRate.SymbolAsk2 = Text(loRow("symbol_ask2"))
     lcRate.PriceAskID2 = CInt(loRow("price_ask_id2"))
     loList.Add(lcRate)
    Next
    Return loList.ToArray()
   End Get
  End Property

  Public ReadOnly Property GetPortfolioRollRates As RollRateRequest()
   Get
    Dim loList As New List(Of RollRateRequest)
    ' Roll-rate requests in the order PrepareExecution stored them.
    For Each loRow As DataRow In dspDatabase.Query("SELECT instrument_id, symbol FROM execution_roll_rates WHERE execution_id = @p0 ORDER BY rowid", mId).Rows
     loList.Add(New RollRateRequest With {.rrID = CInt(loRow("instrument_id")), .Symbol = Text(loRow("symbol"))})
    Next
    Return loList.ToArray()
   End Get
  End Property

  ''' <summary>
  ''' Writes the effective rates (exchange_rate_values) of each conversion for the window, from the last
  ''' bar at or before startDate to endDate: on each bar date of the first leg's bid series, a profit
  ''' converts at the bid (1 / ask for an inverted leg) and a loss at the ask (1 / bid), the legs
  ''' multiplied, each series at its latest close. Throws MissingItemException when a series has no bars.
  ''' </summary>
  Public Sub PrepareExchangeRates(ByVal rates As CurrencyExchangeRecord(), ByVal startDate As Date, ByVal endDate As Date)
   For Each lcRate As CurrencyExchangeRecord In rates
    ' Each leg holds its bid closes, its ask closes and whether the leg is inverted.
    Dim loLegs As New List(Of Tuple(Of SortedList(Of Date, Double), SortedList(Of Date, Double), Boolean))
    loLegs.Add(Tuple.Create(Closes(lcRate, lcRate.PriceID1, startDate, endDate), Closes(lcRate, lcRate.PriceAskID1, startDate, endDate), lcRate.InversePrice1))
    ' A second leg is used only when PriceID2 is set, which makes a cross rate.
    If lcRate.PriceID2 <> 0 Then loLegs.Add(Tuple.Create(Closes(lcRate, lcRate.PriceID2, startDate, endDate), Closes(lcRate, lcRate.PriceAskID2, startDate, endDate), lcRate.InversePrice2))
    Dim loRows As New List(Of Object())
    ' Output dates are the bar dates of the first leg's bid series only.
    For Each ldDate As Date In loLegs(0).Item1.Keys
     Dim ldWinning As Double = 1, ldLosing As Double = 1
     Dim lbComplete As Boolean = True
     For Each loLeg In loLegs
      Dim ldBid As Double = Latest(loLeg.Item1, ldDate), ldAsk As Double = Latest(loLeg.Item2, ldDate)
      ' A date for which any leg has no close yet is skipped rather than written with a partial
      ' rate.
      If Double.IsNaN(ldBid) OrElse Double.IsNaN(ldAsk) Then lbComplete = False : Exit For
      ' For example, an inverted leg with bid 0.90 and ask 0.92 gives a winning rate of 1/0.92 ≈
      ' 1.087 and a losing rate of 1/0.90 ≈ 1.111. A plain leg with bid 1.10 and ask 1.12 gives
      ' 1.10 and 1.12. Two legs multiply their rates.
      ldWinning *= If(loLeg.Item3, 1 / ldAsk, ldBid)
      ldLosing *= If(loLeg.Item3, 1 / ldBid, ldAsk)
     Next
     ' The values are in the order of @p0 to @p4 in the statement below.
     If lbComplete Then loRows.Add(New Object() {lcRate.ExchangeRateID, lcRate.IsDailyRate, ldDate, ldWinning, ldLosing})
    Next
    ' INSERT OR REPLACE lets a re-run over an overlapping window overwrite rows that clash with a
    ' table constraint instead of failing.
    ExecuteMany("INSERT OR REPLACE INTO exchange_rate_values (exchange_rate_id, is_daily, rate_date, winning_rate, losing_rate) VALUES (@p0, @p1, @p2, @p3, @p4)", loRows)
   Next
  End Sub

  ''' <summary>The closes of a price variable from its last bar at or before startDate through endDate.</summary>
  Private Shared Function Closes(ByVal rate As CurrencyExchangeRecord, ByVal priceId As Integer, ByVal startDate As Date, ByVal endDate As Date) As SortedList(Of Date, Double)
   Dim loCloses As New SortedList(Of Date, Double)
   ' The lower bound is the last bar at or before startDate, or startDate itself when there is
   ' none. The upper bound is midnight after endDate, so bars during endDate are included. For
   ' example, a Monday start with no Monday bar begins at Friday's bar.
   For Each loRow As DataRow In dspDatabase.Query("SELECT bar_date, close FROM price_bars WHERE price_id = @p0 AND bar_date < @p2 AND bar_date >= " &
                                                  "COALESCE((SELECT MAX(bar_date) FROM price_bars WHERE price_id = @p0 AND bar_date <= @p1), @p1) ORDER BY bar_date",
                                                  priceId, startDate, endDate.Date.AddDays(1)).Rows
    ' Bars with equal timestamps collapse into one entry, the last one read.
    loCloses(dspDatabase.ToDate(loRow("bar_date"))) = CDbl(loRow("close"))
   Next
   ' Throwing here means Latest only returns NaN for dates before a series' first bar.
   If loCloses.Count = 0 Then
    Throw New dspExceptions.MissingItemException(dspExceptions.MissingItemException.MissingItemType.MissingExchangeRate,
                                                 String.Format("No prices (price ID {0}) to convert {1} to {2} from {3:d} to {4:d}.", priceId, rate.BaseSymbol, rate.ExchangeSymbol, startDate, endDate))
   End If
   Return loCloses
  End Function

  ''' <summary>The close at or before the date; NaN when there is none.</summary>
  Private Shared Function Latest(ByVal closes As SortedList(Of Date, Double), ByVal theDate As Date) As Double
   Dim loKeys As IList(Of Date) = closes.Keys
   ' A binary search for the last key at or before the date, with lnFound holding the best match
   ' so far.
   Dim lnLow As Integer = 0, lnHigh As Integer = loKeys.Count - 1, lnFound As Integer = -1
   While lnLow <= lnHigh
    Dim lnMid As Integer = (lnLow + lnHigh) \ 2
    ' A key at or before the date is recorded and the search moves right; otherwise it moves left.
    ' For example, with keys Jan 2, Jan 3 and Jan 5, a search for Jan 4 ends on Jan 3's close.
    If loKeys(lnMid) <= theDate Then lnFound = lnMid : lnLow = lnMid + 1 Else lnHigh = lnMid - 1
   End While
   Return If(lnFound < 0, Double.NaN, closes.Values(lnFound))
  End Function

#End Region

  Private Shared Function Text(ByVal value As Object) As String
   ' Converts DBNull and Nothing to an empty string; any other value is converted with CStr.
   Return If(IsDBNull(value) OrElse value Is Nothing, String.Empty, CStr(value))
  End Function

 End Class

End Namespace
