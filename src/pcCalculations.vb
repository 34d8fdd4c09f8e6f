' Builds trade-result statistics from a set of trades. It keeps one TradeResultRecord for the
' whole portfolio at index 0 and one per instrument after it, found through a hashtable that maps
' InstrumentID to list index. ConvertTradeResults reads DataTable rows through
' DataRowToTradeRecord and the GetDB helpers, while CalculateTradeResults reads records from a
' trade reader. Both run the same pipeline: pass 1 (sums, counts and extremes), then OneTimeUpdate
' on every record, pass 2 over the same trades, CalcStdDevAvg, and a position pass. The list and
' hashtable built in pass 1 must therefore be handed unchanged to every later stage.
Imports System.Globalization

Imports pmStruct
Imports pmStruct.pmData
Imports pmDataSetProviders
Imports pmReports
Imports pmGeneticAlgorithm
Imports pmError
Imports pmResources.Properties
Imports System.Runtime.InteropServices.Marshal

Partial Public Class pcCalculations
    ''' <summary>
    ''' Built once in the constructor from the given currency culture plus the user and US cultures
    ''' held by the customization instance.
    ''' </summary>
    Private mFormatter As ReportFormatter
    Private mRP As ReportPeriodic = Nothing
    Private sigTable As TableOfSignificance = Nothing

    Private Const PADDING As String = "   "
    Sub New(ByVal CurrencyCulture As CultureInfo)
        mFormatter = New ReportFormatter(CurrencyCulture, tsiCustomization.Instance.UserCulture, tsiCustomization.Instance.USCulture)
    End Sub

    ''' <summary> Compute the trade results. The dtTrades parameter must contain trades.9 rows </summary>
    Public Function ConvertTradeResults(ByRef dtTrades As DataTable, ByRef dtPositions As DataTable) As List(Of TradeResultRecord)
        ' Assigning Nothing gives an empty record whose fields are then set. It becomes the
        ' portfolio entry at index 0, which pass 1 relies on because it adds every trade to iv(0)
        ' as well as to the trade's own instrument record.
        Dim trend As TradeResultRecord = Nothing
        Dim rlist As List(Of TradeResultRecord) = New List(Of TradeResultRecord)
        ' Maps InstrumentID to that record's index in rlist. Entries are added only in pass 1, and
        ' pass 2 and the position pass reuse them to reach the same records.
        Dim htInstrumentIdxSearch As Hashtable = New Hashtable()
        Dim trposConv() As trPositionConversion
        Dim i As Integer

        trend.InstrumentID = -1
        trend.Symbol = "Portfolio"
        'create a Portfolio calc object, position 0
        rlist.Add(trend)

        trposConv = LoadtrPositionConversion(dtPositions)

        Dim dr As DataRow = Nothing

        ' When the debug option is on, TradeAvg.txt is cleared and given this header row. The data
        ' rows under it are written by UpdateAverageCalc for each exit applied to the portfolio
        ' record.
        Dim bWriteLog As Boolean = pmDataSetProviders.dspLogCfg.IsEnabledWriteTTestDebugInfo

        If bWriteLog = True Then

            'processing Portfolio Calc Version 3 
            PexErrorLog.ClearLog(Nothing, "TradeAvg.txt")

            Dim data As List(Of String) = New List(Of String)
            data.Clear()
            data.Add("Profit")
            data.Add("BarsInTrade")
            data.Add("DrawDown")
            data.Add("DrawdownPct")
            data.Add("PercentProfit")
            data.Add("Runup")
            data.Add("RunupPct")
            data.Add("TotalSecondsInTrade")

            PexErrorLog.WriteTabbedData(data, "TradeAvg.txt")
        End If

        'Now do actual dataRow Loading
        Dim TradeIndex As Integer
        For TradeIndex = 0 To dtTrades.Rows.Count - 1
            dr = dtTrades.Rows(TradeIndex)
            ' Rows are taken in table order, so the consecutive win and loss counts and the debug
            ' log follow that order.
            Dim trtrade As TradeRecord = DataRowToTradeRecord(dr)

            'trade by trade calc (all metric by calculator)
            CalcTradeResultsPass1(trtrade, rlist, htInstrumentIdxSearch, bWriteLog)

            ' Every entry row with nonzero commissions is added to each position whose PositionID
            ' equals the row's TradeNumber.
            If trposConv IsNot Nothing AndAlso trtrade.IsExit = False AndAlso trtrade.Commissions <> 0 Then
                ' Every position is scanned for each qualifying row, so several positions sharing
                ' one PositionID would each receive the same commission.
                For i = 0 To trposConv.Length - 1
                    If trtrade.PositionID = trposConv(i).PositionID Then
                        trposConv(i).Commission += trtrade.Commissions
                        trposConv(i).Slippage += 0
                    End If
                Next
            End If
        Next TradeIndex

        ' write out data 
        Dim idx As Integer
        ' OneTimeUpdate runs only after all pass 1 totals are complete and before pass 2, for
        ' every record including the portfolio one.
        For idx = 0 To rlist.Count - 1
            OneTimeUpdate(rlist(idx))
        Next

        'loop through all the trades again to 
        'get the max loser and winner consecutive
        For TradeIndex = 0 To dtTrades.Rows.Count - 1
            dr = dtTrades.Rows(TradeIndex)
            ' Rows are converted again rather than cached, so pass 2 sees the same records as pass
            ' 1 as long as the table is not changed in between.
            Dim trtrade As TradeRecord = DataRowToTradeRecord(dr)
            'lines calc (i.e.MaxConsecutiveWinners, MaxConsecutiveLosers)
            CalcTradeResultsPass2(trtrade, rlist, htInstrumentIdxSearch)
        Next

        'this is done for both the portfolio position 0 and each instrument
        For idx = 0 To rlist.Count - 1
            ' CalcStdDevAvg is called only after both passes over the trades have finished.
            CalcStdDevAvg(rlist(idx))
        Next idx

        'positions across portfolio 
        If trposConv IsNot Nothing Then
            For i = 0 To trposConv.Length - 1
                ' Every converted position is applied here, with the commission summed above from
                ' entry rows. Unlike CalculateTradeResults, there is no open-position check and no
                ' CalcComissionOpenTrade call.
                CalcTradeResultsPosPass(trposConv(i).InstrumentId, trposConv(i).CurrentProfit, trposConv(i).Commission,
                                        trposConv(i).Slippage, rlist, htInstrumentIdxSearch)
            Next
        End If

        ' With no trade rows the list holds only the portfolio record.
        ConvertTradeResults = rlist
    End Function

    ''' <summary>
    ''' Maps one trade row to a TradeRecord by column name. Each read goes through a GetDB helper,
    ''' so a null or unconvertible cell becomes 0, an empty string, a zero TimeSpan or today's date
    ''' instead of raising an error. A missing column still throws, because the column lookup
    ''' happens before each helper's Try.
    ''' </summary>
    Private Function DataRowToTradeRecord(ByVal dr As DataRow) As TradeRecord
        Dim rec As TradeRecord = Nothing

        rec.TradeDate = GetDBDate(dr, "TradeDate")
        rec.SignalDate = GetDBDate(dr, "SignalDate")
        rec.Symbol = GetDBString(dr, "Symbol")
        rec.InstrumentCat = GetDBInteger(dr, "InstrumentCategory")
        rec.AssetClass = GetDBInteger(dr, "AssetClass")
        rec.TradeTypeDesc = GetDBString(dr, "Type")
        ' Rows whose Type is a long or short exit are marked as exits.
        Select Case rec.TradeTypeDesc
            ' Both the English text and the localized display text are accepted. Any other text,
            ' including entry types, marks the row as not an exit.
            Case "Long Exit", Resources.DISPLAY_TRADE_TYPE_LONG_EXIT, "Short Exit", Resources.DISPLAY_TRADE_TYPE_SHORT_EXIT
                rec.IsExit = True
            Case Else
                rec.IsExit = False
        End Select
        rec.Price = GetDBDouble(dr, "Price")
        rec.Contracts = GetDBDouble(dr, "Quantity")
        rec.Commissions = GetDBDouble(dr, "Commissions")
        rec.Profit = GetDBDouble(dr, "Profit")
        rec.PercentProfit = GetDBDouble(dr, "PctProfit")
        rec.BarsInTrade = GetDBInteger(dr, "Bars")

        ' A NaN profit matches none of the three comparisons and leaves WinLoss unset.
        If rec.Profit > 0 Then
            rec.WinLoss = "W"
        ElseIf rec.Profit < 0 Then
            rec.WinLoss = "L"
        ElseIf rec.Profit = 0 Then
            rec.WinLoss = "0"
        End If

        rec.Efficiency = GetDBDouble(dr, "Efficiency")
        rec.EntryEfficiency = GetDBDouble(dr, "EntryEfficiency")
        rec.ExitEfficiency = GetDBDouble(dr, "ExitEfficiency")
        rec.DrawDown = GetDBDouble(dr, "Drawdown")
        rec.DrawdownDate = GetDBDate(dr, "DrawdownDate")
        rec.DrawdownPct = GetDBDouble(dr, "DrawdownPct")
        rec.DrawdownPctDate = GetDBDate(dr, "DrawdownPctDate")
        rec.Runup = GetDBDouble(dr, "Runup")
        rec.RunupDate = GetDBDate(dr, "RunupDate")
        rec.RunupPct = GetDBDouble(dr, "RunupPct")
        rec.RunupPctDate = GetDBDate(dr, "RunupPctDate")
        rec.HighPrice = GetDBDouble(dr, "HighPrice")
        rec.LowPrice = GetDBDouble(dr, "LowPrice")
        rec.OpenPrice = GetDBDouble(dr, "OpenPrice")
        rec.TimeInTrade = GetDBTimeSpan(dr, "TimeInTrade")

        ' PositionID and TradeNumber are both filled from the TradeNumber column; the commission
        ' loop in ConvertTradeResults matches positions by this value.
        rec.PositionID = GetDBInteger(dr, "TradeNumber")
        rec.TradeNumber = GetDBInteger(dr, "TradeNumber")
        rec.StrategyName = GetDBString(dr, "Strategy")
        rec.SubStrategy = GetDBString(dr, "SubStrategy")
        rec.InstrumentID = GetDBInteger(dr, "InstrumentID")
        rec.MoneyManagement = GetDBString(dr, "MoneyManagementInfo")
        rec.MoneyManagementType = GetDBString(dr, "MoneyManagementStrategy")
        rec.Constraint = GetDBString(dr, "ConstraintInfo")

        Return rec
    End Function

    ''' <summary>
    ''' Uses the same English and localized type texts as DataRowToTradeRecord, mapped to the four
    ''' TradeType values. Any other text throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Function ParseTradeType(ByVal theTypeStr As String) As TradeType
        Select Case theTypeStr
            Case "Long Entry", Resources.DISPLAY_TRADE_TYPE_LONG_ENTRY
                ParseTradeType = TradeType.EnterLong
            Case "Long Exit", Resources.DISPLAY_TRADE_TYPE_LONG_EXIT
                ParseTradeType = TradeType.ExitLong
            Case "Short Entry", Resources.DISPLAY_TRADE_TYPE_SHORT_ENTRY
                ParseTradeType = TradeType.EnterShort
            Case "Short Exit", Resources.DISPLAY_TRADE_TYPE_SHORT_EXIT
                ParseTradeType = TradeType.ExitShort
            Case Else 'should never happen
                Throw New ArgumentOutOfRangeException("Parse Error: trade type is of unknown type: " & theTypeStr)
        End Select
    End Function
    ''' <summary>
    ''' The cell is read as a tick count, converted to Double and then rounded to Long by CLng, so
    ''' 36000000000 becomes one hour. Null or unconvertible values give a zero TimeSpan.
    ''' </summary>
    Private Function GetDBTimeSpan(ByVal dr As DataRow, ByVal f As String) As TimeSpan

        ' Null is detected by comparing the cell's runtime type with the type of DBNull.Value, the
        ' same test every GetDB helper uses.
        If dr.Item(f).GetType() Is DBNull.Value.GetType() Then
            Return New TimeSpan(0)
        Else
            Try
                Dim tick As Long
                tick = CLng(CDbl(dr.Item(f)))
                Return New TimeSpan(tick)
            Catch ex As Exception
                Return New TimeSpan(0)
            End Try
        End If
    End Function

    ''' <summary>
    ''' The value passes through Double first, so it carries only Double precision before it becomes
    ''' Decimal. Null or failure gives 0.
    ''' </summary>
    Private Function GetDBDecimal(ByVal dr As DataRow, ByVal f As String) As Decimal

        If dr.Item(f).GetType() Is DBNull.Value.GetType() Then
            Return 0
        Else
            Try
                Return CDec(CDbl(dr.Item(f)))
            Catch ex As Exception
                Return 0
            End Try
        End If
    End Function

    Private Function GetDBDouble(ByVal dr As DataRow, ByVal f As String) As Double

        If dr.Item(f).GetType() Is DBNull.Value.GetType() Then
            Return 0
        Else
            Try
                Return CDbl(dr.Item(f))
            Catch ex As Exception
                Return 0
            End Try
        End If
    End Function

    ''' <summary>
    ''' CInt rounds non-integral values to the nearest integer with ties to even, so 2.5 gives 2.
    ''' Null, failed conversion or overflow give 0.
    ''' </summary>
    Private Function GetDBInteger(ByVal dr As DataRow, ByVal f As String) As Integer

        If dr.Item(f).GetType() Is DBNull.Value.GetType() Then
            Return 0
        Else
            Try
                Return CInt(dr.Item(f))
            Catch ex As Exception
                Return 0
            End Try
        End If
    End Function

    Private Function GetDBString(ByVal dr As DataRow, ByVal f As String) As String

        If dr.Item(f).GetType() Is DBNull.Value.GetType() Then
            Return ""
        Else
            Try
                Return CStr(dr.Item(f))
            Catch ex As Exception
                Return ""
            End Try
        End If
    End Function

    ''' <summary>
    ''' Null or unconvertible dates fall back to the current date, so such rows carry today's date
    ''' in every date field read this way.
    ''' </summary>
    Private Function GetDBDate(ByVal dr As DataRow, ByVal f As String) As Date

        If dr.Item(f).GetType() Is DBNull.Value.GetType() Then
            Return Today
        Else
            Try
                Return CDate(dr(f))
            Catch ex As Exception
                Return Today
            End Try
        End If
    End Function

    ''' <summary>
    ''' Any nonzero value, including a negative one, reads as True; null or failure reads as False.
    ''' </summary>
    Private Function GetDBBit(ByVal dr As DataRow, ByVal f As String) As Boolean

        If dr.Item(f).GetType() Is DBNull.Value.GetType() Then
            Return False
        Else
            Try
                If CInt(dr(f)) = 0 Then
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function

    '''<summary>
    ''' Calculates and returns the Trade Results given the specified trade collection.
    '''</summary>
    Public Function CalculateTradeResults(ByRef trades As pcTrades, ByRef positions As pcPositions) As List(Of pmData.TradeResultRecord)
        ' The portfolio record with InstrumentID -1 must be added first so that it sits at index
        ' 0, where pass 1 adds every trade.
        Dim rec As pmData.TradeResultRecord = Nothing

        'initialize a new list of this object
        CalculateTradeResults = New List(Of pmData.TradeResultRecord)

        'setup hashmap
        Dim idmap As Hashtable = New Hashtable

        ' add the exiting portfolio position
        rec.InstrumentID = -1
        rec.Symbol = "Portfolio"
        CalculateTradeResults.Add(rec)

        Dim bWriteLog As Boolean = pmDataSetProviders.dspLogCfg.IsEnabledWriteTTestDebugInfo

        If bWriteLog = True Then
            'processing Portfolio Calc Version 3 
            PexErrorLog.ClearLog(Nothing, "TradeAvg.txt")

            Dim data As List(Of String) = New List(Of String)
            data.Clear()
            data.Add("Profit")
            data.Add("BarsInTrade")
            data.Add("DrawDown")
            data.Add("DrawdownPct")
            data.Add("PercentProfit")
            data.Add("Runup")
            data.Add("RunupPct")
            data.Add("TotalSecondsInTrade")

            PexErrorLog.WriteTabbedData(data, "TradeAvg.txt")
        End If

        Dim idx As Integer

        ' Each stage has its own Try, so an exception is logged and the remaining stages still run
        ' on whatever was accumulated. The function always returns the list built so far.
        Try
            ' loop through all of the trades and calculate the trades by hand
            Using dbf As pmDataSetProviders.dspTradesReader = trades.GetTradeReader()
                For idx = 0 To trades.Count - 1
                    Dim trtrade As TradeRecord = dbf.LoadTrade(-1)
                    'trade by trade calc (all metric by calculator)
                    CalcTradeResultsPass1(trtrade, CalculateTradeResults, idmap, bWriteLog)
                Next
            End Using
        Catch ex As Exception
            PexErrorLog.Write("In CalculateTradeResults - Pass1 - " & ex.Message)
        End Try

        Try
            ' write out data 
            For idx = 0 To CalculateTradeResults.Count - 1
                OneTimeUpdate(CalculateTradeResults.Item(idx))
            Next
        Catch ex As Exception
            PexErrorLog.Write("In CalculateTradeResults - OneTimeUpdate - " & ex.Message)
        End Try


        Try
            'loop through all the trades again to 
            'get the max loser and winner consecutive
            Using dbf As pmDataSetProviders.dspTradesReader = trades.GetTradeReader()
                For idx = 0 To trades.Count - 1
                    Dim trtrade As TradeRecord = dbf.LoadTrade(-1)
                    'lines calc (i.e.MaxConsecutiveWinners, MaxConsecutiveLosers)
                    CalcTradeResultsPass2(trtrade, CalculateTradeResults, idmap)
                Next
            End Using
        Catch ex As Exception
            PexErrorLog.Write("In CalculateTradeResults - Pass2 - " & ex.Message)
        End Try

        Try
            'this is done for both the portfolio position 0 and each instrument
            For idx = 0 To CalculateTradeResults.Count - 1
                CalcStdDevAvg(CalculateTradeResults.Item(idx))
            Next idx
        Catch ex As Exception
            PexErrorLog.Write("In CalculateTradeResults - StdDevAvg - " & ex.Message)
        End Try

        Try
            ' Only open positions are applied, and each of them also gets its open-trade
            ' commission through CalcComissionOpenTrade.
            For idx = 0 To positions.Count - 1
                Dim pos As pcPositions.Position = positions.Items(idx)

                If pos.IsOpen Then
                    CalcTradeResultsPosPass(pos.InstrumentId, pos.CurrentProfit(False), pos.Commission, pos.Slippage, CalculateTradeResults, idmap)
                    CalcComissionOpenTrade(pos, CalculateTradeResults, idmap)
                End If
            Next idx
        Catch ex As Exception
            PexErrorLog.Write("In CalculateTradeResults - Open Pos - " & ex.Message)
        End Try

    End Function

    ''' <summary>Compute one trade of many TradeResults</summary>
    Private Sub CalcTradeResultsPass1(ByVal t As pmData.TradeRecord,
                                      ByRef iv As List(Of pmData.TradeResultRecord),
                                      ByRef instIdToIndex As Hashtable,
                                      Optional bWriteLog As Boolean = False)

        'see if instrument ID is in hash table
        Dim instId As Integer = t.InstrumentID
        ' A first trade for an instrument appends a new record whose index is the list count
        ' before the add, keeping the hashtable and list in step. Later trades for that instrument
        ' reuse the stored index.
        Dim idx As Integer

        ' did we find it?
        If Not instIdToIndex.ContainsKey(instId) Then
            'add to hash table
            instIdToIndex.Add(instId, iv.Count) 'iv.count is next empty index
            'add instance of metric to list
            Dim rec As pmData.TradeResultRecord = Nothing ' create new index
            rec.InstrumentID = instId ' set up instanceId
            rec.Symbol = t.Symbol
            iv.Add(rec) 'add to the trade result object to the array list
            idx = iv.Count - 1 'get the pos
        Else
            'else idx is the idx already in the hash
            idx = instIdToIndex.Item(instId)
        End If
        'now set the indexed value of iv to add this trade to the totals
        UpdateAverageCalc(iv(idx), t, False)
        ' iv(idx) is a list item passed ByRef, so Visual Basic writes the updated value back into
        ' the list after each of these calls and the changes persist.
        UpdateTotalCalc(iv(idx), t)
        UpdateMaxCalc(iv(idx), t)

        'once Pass1 is done, the Portfolio Trade Avg Metrics are complete
        'so the following updates average & standard deviation calculations
        'for portfolio position = 0

        UpdateAverageCalc(iv(0), t, bWriteLog)
        ' Only the portfolio update receives bWriteLog, so the debug log gets one row per exit
        ' rather than two.
        UpdateTotalCalc(iv(0), t)
        UpdateMaxCalc(iv(0), t)

    End Sub

    ''' <summary>
    ''' Acts on exit rows only; entry rows change nothing here. The Average fields hold running
    ''' totals at this stage. The tmpNum counters count only finite efficiencies, so a NaN or
    ''' infinite efficiency is left out of both the total and its count.
    ''' </summary>
    Private Sub UpdateAverageCalc(ByRef rec As pmData.TradeResultRecord, ByRef t As pmData.TradeRecord, ByVal bWriteLog As Boolean)

        If t.IsExit = True Then
            ' A zero-profit exit is counted with the winning-trade seconds.
            If t.Profit < 0 Then
                rec.AverageLoseTradeSeconds += t.TimeInTrade.TotalSeconds
            Else
                rec.AverageWinTradeSeconds += t.TimeInTrade.TotalSeconds
            End If

            'over all avg trade efficiency
            If Not (Double.IsNaN(t.Efficiency)) AndAlso Not (Double.IsInfinity(t.Efficiency)) Then
                rec.AverageTotalEfficiency += t.Efficiency
                rec.tmpNumEfficiency += 1
            End If
            'over all avg entry efficiency
            If Not (Double.IsNaN(t.EntryEfficiency)) AndAlso Not (Double.IsInfinity(t.EntryEfficiency)) Then
                rec.AverageEntryEfficiency += t.EntryEfficiency
                rec.tmpNumEntryEfficiency += 1
            End If
            'over all avg exit efficiency
            If Not (Double.IsNaN(t.ExitEfficiency)) AndAlso Not (Double.IsInfinity(t.ExitEfficiency)) Then
                rec.AverageExitEfficiency += t.ExitEfficiency
                rec.tmpNumExitEfficiency += 1
            End If

            rec.AverageTrade += t.Profit
            rec.AverageTradeBars += t.BarsInTrade
            rec.AverageTradeDrawdown += t.DrawDown
            rec.AverageTradeDrawdownPct += t.DrawdownPct
            ' Adds Profit / PercentProfit, the amount per percent point; for example, a profit of
            ' 200 at 4 percent adds 50. Rows with zero percent are skipped to avoid dividing by
            ' zero, though UpdateTotalCalc still counts them in NumTrades.
            If t.PercentProfit <> 0 Then
                rec.AverageTradePercent += (t.Profit / t.PercentProfit)
            End If
            rec.AverageTradeRunup += t.Runup
            rec.AverageTradeRunupPct += t.RunupPct
            rec.AverageTradeSeconds += t.TimeInTrade.TotalSeconds

            If bWriteLog = True Then

                Dim numsecs As Double
                'processing Portfolio Calc Version 3 

                Dim data As List(Of String) = New List(Of String)
                data.Clear()
                ' The columns follow the header order written by both entry points. Values use
                ' nine-decimal or whole-number formats under the current culture.
                data.Add(t.Profit.ToString("#0.000000000"))
                data.Add(t.BarsInTrade.ToString("#0"))
                data.Add(t.DrawDown.ToString("#0.000000000"))
                data.Add(t.DrawdownPct.ToString("#0.000000000"))
                data.Add(t.PercentProfit.ToString("#0.000000000"))
                data.Add(t.Runup.ToString("#0.000000000"))
                data.Add(t.RunupPct.ToString("#0.000000000"))
                numsecs = t.TimeInTrade.TotalSeconds
                data.Add(numsecs.ToString("#0"))

                PexErrorLog.WriteTabbedData(data, "TradeAvg.txt")
            End If

        End If
    End Sub

    ''' <summary>This code should match UpdatePercentProfitCalc() for cumulative stuff</summary>
    Private Sub UpdateTotalCalc(ByRef rec As pmData.TradeResultRecord, ByRef t As pmData.TradeRecord)
        ' Commission is added for every row, entry or exit. Asset classes other than futures,
        ' forex pairs and stocks count only toward CommissionPaid.
        rec.CommissionPaid += t.Commissions
        If t.AssetClass = Dorvovel.PositionExplorer.eAssetClassOrSecType.Futures Then
            ' update for futures commission
            rec.CommissionPaidOnFutures += t.Commissions
        ElseIf t.AssetClass = Dorvovel.PositionExplorer.eAssetClassOrSecType.ForexPair Then
            ' update for currencies commission
            rec.CommissionPaidOnCurrencies += t.Commissions
        ElseIf t.AssetClass = Dorvovel.PositionExplorer.eAssetClassOrSecType.Stock Then
            ' update for equities commission 
            rec.CommissionPaidOnEquities += t.Commissions
        End If

        ' A zero-profit exit counts in NumTrades and NetProfit but in neither the winning nor the
        ' losing count. GrossLoss adds negative profits, so it stays at or below zero.
        If t.IsExit = True Then
            If t.Profit < 0 Then
                rec.NumLosingTrades += 1
                rec.GrossLoss += t.Profit
            End If

            If t.Profit > 0 Then
                rec.NumWinningTrades += 1
                rec.GrossProfit += t.Profit
            End If

            rec.NetProfit += t.Profit
            rec.NumTrades += 1
        End If
    End Sub

    Private Sub UpdateMaxCalc(ByRef rec As pmData.TradeResultRecord, ByRef t As pmData.TradeRecord)
        ' Runs over exits in the order given. A loss extends the losing run and resets the winning
        ' run, and anything else, including zero profit, does the reverse. Profits 10, -5, -3, 0,
        ' 7 give MaxConsecutiveLosers 2 and MaxConsecutiveWinners 2.
        If t.IsExit = True Then
            If (t.Profit < 0) Then
                rec.tmpMaxConsecutiveLosers = rec.tmpMaxConsecutiveLosers + 1
                If (rec.tmpMaxConsecutiveLosers > rec.MaxConsecutiveLosers) Then
                    rec.MaxConsecutiveLosers = rec.tmpMaxConsecutiveLosers
                End If
                rec.tmpMaxConsecutiveWinners = 0
            Else
                rec.tmpMaxConsecutiveWinners = rec.tmpMaxConsecutiveWinners + 1
                If (rec.tmpMaxConsecutiveWinners > rec.MaxConsecutiveWinners) Then
                    rec.MaxConsecutiveWinners = rec.tmpMaxConsecutiveWinners
                End If
                rec.tmpMaxConsecutiveLosers = 0
            End If

            ' Each extreme is compared with the record's current value, starting from its initial
            ' one, so MaxLoss and MaxLossPct only move down and MaxWin and MaxWinPct only move up.
            ' Each drawdown and runup date is updated together with its value, so the two always
            ' belong to the same trade.
            If t.Profit < rec.MaxLoss Then rec.MaxLoss = t.Profit
            If t.PercentProfit < rec.MaxLossPct Then rec.MaxLossPct = t.PercentProfit
            If t.DrawDown < rec.MaxTradeDrawdown Then
                rec.MaxTradeDrawdown = t.DrawDown
                rec.MaxTradeDrawdownDate = t.DrawdownDate
            End If
            If t.DrawdownPct < rec.MaxTradeDrawdownPct Then
                rec.MaxTradeDrawdownPct = t.DrawdownPct
                rec.MaxTradeDrawdownPctDate = t.DrawdownPctDate
            End If
            If t.Runup > rec.MaxTradeRunup Then
                rec.MaxTradeRunup = t.Runup
                rec.MaxTradeRunupDate = t.RunupDate
            End If
            If t.RunupPct > rec.MaxTradeRunupPct Then
                rec.MaxTradeRunupPct = t.RunupPct
                rec.MaxTradeRunupPctDate = t.RunupPctDate
            End If
            If t.Profit > rec.MaxWin Then rec.MaxWin = t.Profit
            If t.PercentProfit > rec.MaxWinPct Then rec.MaxWinPct = t.PercentProfit
        End If
    End Sub

End Class
