Imports System.Data
Imports System.Globalization
Imports System.IO
Imports pmStruct.pmData

Namespace pmDataSetProviders

 ''' <summary>Names of an analysis' trade stream files (in the execution's results folder).</summary>
 Public Class dspAnalysisCfgHelper

  Public Enum FileFormat
   DTAS
  End Enum

  ''' <summary>E.g. "12.dtas" for analysis 12, "12_wf.dtas" for its walk-forward optimization runs.</summary>
  Public Shared Function GenerateDataStreamName(ByVal analysisId As Integer, ByVal executionId As Integer, ByVal isWalkForward As Boolean, ByVal format As FileFormat) As String
   Return dspBase.ResultsExternalFilesPath(executionId) & analysisId & If(isWalkForward, "_wf", String.Empty) & "." & format.ToString().ToLowerInvariant()
  End Function

  ''' <summary>The data stream's name with ".idx": the Int64 offset of each indexed trade.</summary>
  Public Shared Function GenerateIndexStreamName(ByVal analysisId As Integer, ByVal executionId As Integer, ByVal isWalkForward As Boolean, ByVal format As FileFormat) As String
   Return GenerateDataStreamName(analysisId, executionId, isWalkForward, format) & ".idx"
  End Function

 End Class

 ''' <summary>
 ''' One result of an execution (table analyses) with its named values, report tables (analysis_tables),
 ''' equity series (analysis_series) and trade stream files. AddNew pre-adds the row (saved = 0);
 ''' SaveDetails fills it in and marks it saved; ClearPreAddedAnalyses removes the rows never saved.
 ''' </summary>
 Public Class dspAnalysis
  Inherits dspBase

  Private mWalkForwardStreams As Boolean
  Private mSummary As Object()
  Private mTradeResults As List(Of TradeResultRecord)
  Private ReadOnly mInfo As New Dictionary(Of String, String)
  Private ReadOnly mTables As New Dictionary(Of String, DataTable)

#Region "Record"

  ''' <summary>Pre-adds the analysis row (not yet saved) and sets DetailId.</summary>
  Public Sub AddNew(ByVal executionId As Integer, ByVal name As String, ByVal initialCapital As Double, ByVal intradayTrading As Boolean, ByVal currencyName As String,
                    ByVal currencySymbol As String, ByVal currencyFormat As String, ByVal description As String, ByVal parameters As String)
   DetailId = dspDatabase.Insert("INSERT INTO analyses (execution_id, name, description, parameters, initial_capital, intraday_trading, currency_name, currency_symbol, currency_format, saved) " &
                            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 0)",
                            executionId, name, description, parameters, initialCapital, intradayTrading, currencyName, currencySymbol, currencyFormat)
   Me.ExecutionId = executionId
   DetailName = name
  End Sub

  ''' <summary>Saves the record (inserting it when it was not pre-added) with its summary, named values and,
  ''' unless saveAnalysisRecordOnly, its tables. True when the row was written.</summary>
  Public Function SaveDetails() As Boolean
   If DetailId = 0 Then DetailId = dspDatabase.Insert("INSERT INTO analyses (execution_id, name) VALUES (@p0, @p1)", ExecutionId, If(DetailName, String.Empty))
   Dim lnRows As Integer = dspDatabase.Execute("UPDATE analyses SET name = COALESCE(@p0, name), description = COALESCE(@p1, description), saved = 1 WHERE analysis_id = @p2",
                                               DetailName, Description, DetailId)
   If mSummary IsNot Nothing Then
    dspDatabase.Execute("UPDATE analyses SET net_profit = @p0, gross_profit = @p1, gross_loss = @p2, number_of_trades = @p3, num_winning_trades = @p4, num_losing_trades = @p5, " &
                        "profit_factor = @p6, average_trade = @p7, max_trade_drawdown = @p8, open_position_profit = @p9, commission_paid = @p10, sharpe_ratio = @p11, " &
                        "annualized_sharpe_ratio = @p12, compound_annual_return = @p13, max_equity_drawdown = @p14, max_equity_pct_drawdown = @p15, k_ratio = @p16 " &
                        "WHERE analysis_id = @p17", mSummary.Concat({CObj(DetailId)}).ToArray())
   End If
   ExecuteMany("INSERT OR REPLACE INTO analysis_info (analysis_id, name, value) VALUES (@p0, @p1, @p2)", mInfo.Select(Function(i) New Object() {DetailId, i.Key, i.Value}))
   If Not saveAnalysisRecordOnly Then
    mTables("EquityCurve") = TableEquity
    mTables("Position") = TablePositions
    mTables("Instrument") = TableInstrument
    mTables("Settings") = TableSettings
    mTables("Runup") = TableRunup
    mTables("Drawdown") = TableDrawdown
    mTables("Activity") = TableActivities
    mTables("Orders") = TableOrders
    For Each loTable As KeyValuePair(Of String, DataTable) In mTables
     StoreTable(loTable.Key, loTable.Value)
    Next
   End If
   Return lnRows = 1
  End Function

  ''' <summary>Deletes the analysis with everything stored for it and its trade streams.</summary>
  Public Sub removeAnalysis(ByVal analysisId As Integer)
   Dim loExecution As Object = dspDatabase.Scalar("SELECT execution_id FROM analyses WHERE analysis_id = @p0", analysisId)
   If loExecution IsNot Nothing Then
    For Each lbWalkForward As Boolean In {False, True}
     Dim lsData As String = dspAnalysisCfgHelper.GenerateDataStreamName(analysisId, CInt(loExecution), lbWalkForward, dspAnalysisCfgHelper.FileFormat.DTAS)
     If File.Exists(lsData) Then File.Delete(lsData)
     If File.Exists(lsData & ".idx") Then File.Delete(lsData & ".idx")
    Next
   End If
   DeleteAnalysisRows(analysisId)
  End Sub

  ''' <summary>Removes the execution's analyses that were pre-added but never saved.</summary>
  Public Sub ClearPreAddedAnalyses(ByVal executionId As Integer)
   For Each loRow As DataRow In dspDatabase.Query("SELECT analysis_id FROM analyses WHERE execution_id = @p0 AND saved = 0", executionId).Rows
    removeAnalysis(CInt(loRow("analysis_id")))
   Next
  End Sub

  ''' <summary>Stores a walk-forward out-of-sample period of the execution with the parameters chosen for it.</summary>
  Public Sub AddExecWFSettings(ByVal executionId As Integer, ByVal period As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal parameters As String)
   dspDatabase.Execute("INSERT OR REPLACE INTO execution_wf_periods (execution_id, period, start_date, end_date, parameters) VALUES (@p0, @p1, @p2, @p3, @p4)",
                       executionId, period, startDate, endDate, parameters)
  End Sub

#End Region

#Region "Properties"

  Public Property DetailId As Integer
  Public Property ExecutionId As Integer
  Public Property ResultsID As Integer
  Public Property DetailName As String
  Public Property Description As String
  ''' <summary>When set, SaveDetails stores the record and its values without the tables.</summary>
  Public Property saveAnalysisRecordOnly As Boolean
  Public Property TableEquity As DataTable
  Public Property TablePositions As DataTable
  Public Property TableInstrument As DataTable
  Public Property TableSettings As DataTable
  Public Property TableRunup As DataTable
  Public Property TableDrawdown As DataTable
  Public Property TableActivities As DataTable
  Public Property TableOrders As DataTable

#End Region

#Region "Results"

  ''' <summary>A named value, stored as invariant text.</summary>
  Public Sub SetInfoValue(ByVal name As String, ByVal value As Object)
   mInfo(name) = Convert.ToString(value, CultureInfo.InvariantCulture)
  End Sub

  ''' <summary>The summary columns: the portfolio-wide trade results and the period results (may be Nothing).</summary>
  Public Sub SetCurrentRecordResults(ByVal trades As TradeResultRecord, ByVal periods As PeriodResult)
   Dim lbPeriods As Boolean = periods IsNot Nothing
   mSummary = {trades.NetProfit, trades.GrossProfit, trades.GrossLoss, CLng(trades.NumTrades), CLng(trades.NumWinningTrades), CLng(trades.NumLosingTrades), trades.ProfitFactor,
               trades.AverageTrade, trades.MaxTradeDrawdown, trades.OpenPositionProfit, trades.CommissionPaid,
               If(lbPeriods, CObj(periods.SharpeRatio), Nothing), If(lbPeriods, CObj(periods.AnnualizedSharpeRatio), Nothing), If(lbPeriods, CObj(periods.CompoundAnnualReturn), Nothing),
               If(lbPeriods, CObj(periods.MaxEquityDrawdown), Nothing), If(lbPeriods, CObj(periods.MaxEquityPctDrawdown), Nothing), If(lbPeriods, CObj(periods.KRatio), Nothing)}
  End Sub

  ''' <summary>Keeps the result tables and the period returns (tables DailyReturns ... AnnualReturns) for
  ''' SaveDetails, and the commissions as named values. periodic is a pmReports.ReportPeriodic (read late bound).</summary>
  Public Sub GenerateResults(ByVal periodic As Object, ByVal equityResults As DataTable, ByVal tradeSummary As DataTable, ByVal summary As DataTable,
                             ByVal commissionFutures As Double, ByVal commissionCurrencies As Double, ByVal commissionEquities As Double, ByVal commissionTotal As Double)
   If equityResults IsNot Nothing Then mTables("EquityResults") = equityResults
   If tradeSummary IsNot Nothing Then mTables("TradeSummary") = tradeSummary
   If summary IsNot Nothing Then mTables("Summary") = summary
   If periodic IsNot Nothing Then
    mTables("DailyReturns") = PeriodTable(periodic.DailyData)
    mTables("WeeklyReturns") = PeriodTable(periodic.WeeklyData)
    mTables("MonthlyReturns") = PeriodTable(periodic.MonthlyData)
    mTables("AnnualReturns") = PeriodTable(periodic.AnnualData)
   End If
   SetInfoValue("CommissionFutures", commissionFutures)
   SetInfoValue("CommissionCurrencies", commissionCurrencies)
   SetInfoValue("CommissionEquities", commissionEquities)
   SetInfoValue("CommissionTotal", commissionTotal)
  End Sub

  ''' <summary>One row per ReportPeriodic.EquityPeriod.</summary>
  Private Shared Function PeriodTable(ByVal periods As IEnumerable) As DataTable
   Dim loTable As New DataTable
   For Each lsColumn As String In {"StartDate", "Equity", "Change", "PctChange", "PctChangeFixed"}
    loTable.Columns.Add(lsColumn, If(lsColumn = "StartDate", GetType(Date), GetType(Double)))
   Next
   If periods IsNot Nothing Then
    For Each loPeriod As Object In periods
     loTable.Rows.Add(loPeriod.StartDate, loPeriod.Equity, loPeriod.Change, loPeriod.PctChange, loPeriod.PctChangeFixed)
    Next
   End If
   Return loTable
  End Function

  ''' <summary>Keeps the trade results (element 0 the portfolio, then one per symbol) for saveTradesResultsStream.</summary>
  Public Sub SetTradeResults(ByVal results As List(Of TradeResultRecord))
   mTradeResults = results
  End Sub

  ''' <summary>Stores the trade results as table TradeResults: one column per TradeResultRecord field, one row per record.</summary>
  Public Sub saveTradesResultsStream()
   If mTradeResults Is Nothing Then Return
   Dim loFields As Reflection.FieldInfo() = GetType(TradeResultRecord).GetFields().OrderBy(Function(f) f.MetadataToken).ToArray()
   Dim loTable As New DataTable
   For Each loField As Reflection.FieldInfo In loFields
    loTable.Columns.Add(loField.Name, loField.FieldType)
   Next
   For Each lcResult As TradeResultRecord In mTradeResults
    Dim loBoxed As Object = lcResult
    loTable.Rows.Add(loFields.Select(Function(f) f.GetValue(loBoxed)).ToArray())
   Next
   StoreTable("TradeResults", loTable)
  End Sub

  Private Sub StoreTable(ByVal name As String, ByVal table As DataTable)
   If table Is Nothing Then Return
   If String.IsNullOrEmpty(table.TableName) Then table.TableName = name
   Using loWriter As New StringWriter(CultureInfo.InvariantCulture)
    table.WriteXml(loWriter, XmlWriteMode.WriteSchema)
    dspDatabase.Execute("INSERT OR REPLACE INTO analysis_tables (analysis_id, table_name, content) VALUES (@p0, @p1, @p2)", DetailId, name, loWriter.ToString())
   End Using
  End Sub

#End Region

#Region "Trace logs"

  ''' <summary>Appends trace records (TraceLogRecord) to a temp file: context, context 2, date, text.</summary>
  Public Shared Sub saveTempLog(ByVal records As ArrayList, ByVal fileName As String, ByVal executionId As Integer)
   Using loWriter As New BinaryWriter(New FileStream(fileName, FileMode.Append, FileAccess.Write))
    For Each lcRecord As TraceLogRecord In records
     loWriter.Write(lcRecord.ContextID)
     loWriter.Write(lcRecord.Context2ID)
     loWriter.Write(lcRecord.BarDate.ToBinary())
     loWriter.Write(If(lcRecord.LogString, String.Empty))
    Next
   End Using
  End Sub

  ''' <summary>Keeps the trace log of one type as table TraceLog_{type} for SaveDetails: the records flushed to
  ''' the execution's temp file (which is then deleted) followed by those still in the list.</summary>
  Public Sub SetTraceLog(ByVal logType As enumTraceLogType, ByVal records As ArrayList)
   Dim loTable As New DataTable
   loTable.Columns.Add("ContextID", GetType(Integer))
   loTable.Columns.Add("Context2ID", GetType(Integer))
   loTable.Columns.Add("BarDate", GetType(Date))
   loTable.Columns.Add("LogString", GetType(String))
   Dim lsFile As String = Path.Combine(dspDirectoryMapper.Instance().TempDir, ExecutionId & "_" & CInt(logType) & "_0.tmp")
   If File.Exists(lsFile) Then
    Using loReader As New BinaryReader(File.OpenRead(lsFile))
     While loReader.BaseStream.Position < loReader.BaseStream.Length
      loTable.Rows.Add(loReader.ReadInt32(), loReader.ReadInt32(), Date.FromBinary(loReader.ReadInt64()), loReader.ReadString())
     End While
    End Using
    File.Delete(lsFile)
   End If
   If records IsNot Nothing Then
    For Each lcRecord As TraceLogRecord In records
     loTable.Rows.Add(lcRecord.ContextID, lcRecord.Context2ID, lcRecord.BarDate, lcRecord.LogString)
    Next
   End If
   mTables("TraceLog_" & logType.ToString()) = loTable
  End Sub

#End Region

#Region "Equity series"

  Public Sub SaveGroupEquityCurve(ByVal groupId As Integer, ByVal values As Double())
   SaveSeries("group_equity", groupId, values)
  End Sub

  Public Sub SaveInstrumentEquityCurve(ByVal instrumentId As Integer, ByVal values As Double())
   SaveSeries("instrument_equity", instrumentId, values)
  End Sub

  Public Sub SaveInstrumentPriceChanges(ByVal instrumentId As Integer, ByVal values As Double())
   SaveSeries("instrument_price_changes", instrumentId, values)
  End Sub

  Public Function LoadGroupEquityCurve(ByVal groupId As Integer) As Double()
   Return LoadSeries("group_equity", groupId)
  End Function

  Public Function LoadInstrumentEquityCurve(ByVal instrumentId As Integer) As Double()
   Return LoadSeries("instrument_equity", instrumentId)
  End Function

  Public Function LoadInstrumentPriceChanges(ByVal instrumentId As Integer) As Double()
   Return LoadSeries("instrument_price_changes", instrumentId)
  End Function

  ''' <summary>Replaces the stored series.</summary>
  Private Sub SaveSeries(ByVal kind As String, ByVal itemId As Integer, ByVal values As Double())
   Dim laBytes(values.Length * 8 - 1) As Byte
   Buffer.BlockCopy(values, 0, laBytes, 0, laBytes.Length)
   dspDatabase.Execute("INSERT OR REPLACE INTO analysis_series (analysis_id, kind, item_id, data) VALUES (@p0, @p1, @p2, @p3)", DetailId, kind, itemId, laBytes)
  End Sub

  ''' <summary>The stored series; Nothing when none was saved.</summary>
  Private Function LoadSeries(ByVal kind As String, ByVal itemId As Integer) As Double()
   Dim laBytes As Byte() = CType(dspDatabase.Scalar("SELECT data FROM analysis_series WHERE analysis_id = @p0 AND kind = @p1 AND item_id = @p2", DetailId, kind, itemId), Byte())
   If laBytes Is Nothing Then Return Nothing
   Dim laValues(laBytes.Length \ 8 - 1) As Double
   Buffer.BlockCopy(laBytes, 0, laValues, 0, laBytes.Length)
   Return laValues
  End Function

  ''' <summary>
  ''' Paired t-test of two per-bar return series over the same bars, e.g. a symbol's equity changes against
  ''' its price changes: t = mean(d) / (sd(d) / sqrt(n)) for d = dependent - independent. barsUsed gets the
  ''' degrees of freedom (n - 1). NaN when there are fewer than two bars or no spread. The symbol and dates
  ''' name the series' span; the arrays already cover it.
  ''' </summary>
  Public Function ECurveTTest(ByVal symbol As String, ByVal dependent As Double(), ByVal independent As Double(), ByVal startDate As Date, ByVal endDate As Date,
                              ByRef barsUsed As Integer) As Double
   barsUsed = 0
   If dependent Is Nothing OrElse independent Is Nothing Then Return Double.NaN
   Dim n As Integer = Math.Min(dependent.Length, independent.Length)
   If n < 2 Then Return Double.NaN
   Dim ldSum As Double = 0, ldSquares As Double = 0
   For i As Integer = 0 To n - 1
    ldSum += dependent(i) - independent(i)
   Next
   Dim ldMean As Double = ldSum / n
   For i As Integer = 0 To n - 1
    ldSquares += (dependent(i) - independent(i) - ldMean) ^ 2
   Next
   Dim ldDev As Double = Math.Sqrt(ldSquares / (n - 1))
   barsUsed = n - 1
   If ldDev = 0 Then Return Double.NaN
   Return ldMean / (ldDev / Math.Sqrt(n))
  End Function

#End Region

#Region "Trade streams"

  ''' <summary>Reads this analysis' trades back in the order written (the stream of the last CreateTradesWriter(Boolean)).</summary>
  Public Function CreateTradesReader() As dspTradesReader
   Return New dspTradesReader(dspAnalysisCfgHelper.GenerateDataStreamName(DetailId, ExecutionId, mWalkForwardStreams, dspAnalysisCfgHelper.FileFormat.DTAS),
                              dspAnalysisCfgHelper.GenerateIndexStreamName(DetailId, ExecutionId, mWalkForwardStreams, dspAnalysisCfgHelper.FileFormat.DTAS))
  End Function

  ''' <summary>Appends to this analysis' trade stream (the walk-forward one when isWalkForward) and its index.</summary>
  Public Function CreateTradesWriter(ByVal isWalkForward As Boolean) As dspTradesWriter
   mWalkForwardStreams = isWalkForward
   Return New dspTradesWriter(dspAnalysisCfgHelper.GenerateDataStreamName(DetailId, ExecutionId, isWalkForward, dspAnalysisCfgHelper.FileFormat.DTAS),
                              dspAnalysisCfgHelper.GenerateIndexStreamName(DetailId, ExecutionId, isWalkForward, dspAnalysisCfgHelper.FileFormat.DTAS))
  End Function

  ''' <summary>Appends trades to a file of the caller's (a chart's trade file), without index.</summary>
  Public Function CreateTradesWriter(ByVal fileName As String) As dspTradesWriter
   Return New dspTradesWriter(fileName, Nothing)
  End Function

#End Region

 End Class

End Namespace
