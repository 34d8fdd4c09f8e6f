' Builds a trade results report as a DataTable of strings: one row per statistic, and one value
' column per TradeResultRecord, followed by a tooltip column and two Boolean flag columns. The
' single method walks the record list once for each row. It writes the row label into slot 0 of a
' shared array, each record's formatted value into the slots after it, and the tooltip text and
' two flags into the last three slots, then adds the array as a row. Section headings and spacer
' rows come from a second, shorter array whose first slot is set to a heading and then put back to
' an empty string. Values are rendered through mFormatter, GetTimeElapsedString and localized
' resource strings, and up to three commission rows depend on the market flags of
' tsiCustomization.Instance().
Imports pmStruct.pmData
Imports pmStruct
Imports pmDataSetProviders

Partial Public Class pcCalculations

    ''' <summary>
    ''' Returns a table named TradeResults whose rows follow a fixed order: strategy summary,
    ''' winning and losing trades, commissions, runups, drawdowns, efficiency, ratios, then
    ''' statistical analysis. Element 0 of rawTradeResults fills the Portfolio Total column, and
    ''' elements 1 onward each get a column named by their Symbol, so the layout expects the total
    ''' record to come first. The method only reads the list and never reassigns it. totalSymbols is
    ''' used in just one place, the symbols-traded row.
    ''' </summary>
    Public Function MakeTradeResultsTable_Old(ByRef rawTradeResults As List(Of TradeResultRecord), totalSymbols As Integer) As DataTable

        Dim portfolioIndex As Integer = -1#
        Dim rowIterator As Integer = 0
        Dim colIterator As Integer

        Dim dataTable As New DataTable
        ' Column order is fixed and must match the slot order of the row arrays. For a list of 3
        ' records (the total plus two symbols), the table has 7 columns: Variables, Portfolio
        ' Total, the two symbol columns, TooltipText, CurrencyField and DirectionalColor, which is
        ' Count + 4 in general.
        dataTable.Columns.Add("Variables", GetType(String))

        Dim numPortfolio As Integer = rawTradeResults.Count - 1

        ' VB array bounds are inclusive, so this array has Count + 2 slots. The label and the
        ' value columns are covered by slots 0 to Count, and the last slot lines up with
        ' TooltipText. The two Boolean flag columns get no value from spacer and heading rows
        ' built from this array.
        Dim emptyRow(rawTradeResults.Count + 1) As String

        ' Set entire array to empty string
        For colIterator = 0 To rawTradeResults.Count
            ' Only slots 0 to Count are cleared, so every spacer row shows empty text under the
            ' label and every value column. The final slot is never assigned in the code shown.
            emptyRow(colIterator) = ""
        Next

        ' Set up array to use for reporting row values
        Dim arrayToBind(rawTradeResults.Count + 3) As String

        ' The shared arrayToBind declared above has Count + 4 slots, one per column. Slot 0 holds
        ' the label, slots 1 to Count hold the record values (slot 1 is the portfolio total), slot
        ' Count + 1 holds the tooltip, and the last two slots feed CurrencyField and
        ' DirectionalColor.
        dataTable.Columns.Add("Portfolio Total", GetType(String))

        ' The loop starts at 1 because element 0 already has the Portfolio Total column. DataTable
        ' column names must be unique, ignoring case, so two records with the same Symbol, or a
        ' Symbol that matches one of the fixed column names, make a later Columns.Add throw.
        For portfolioIndex = 1 To rawTradeResults.Count - 1
            dataTable.Columns.Add(rawTradeResults(portfolioIndex).Symbol)
        Next

        ' These three columns come after every symbol column. That is why each row block writes
        ' the tooltip at rowIterator and the flags at rowIterator + 1 and + 2, once the value loop
        ' has moved rowIterator past the last record.
        dataTable.Columns.Add("TooltipText", GetType(String))
        dataTable.Columns.Add("CurrencyField", GetType(Boolean))
        dataTable.Columns.Add("DirectionalColor", GetType(Boolean))

        ' Headings reuse emptyRow by setting slot 0. It is reset to an empty string right after
        ' the row is added, because later spacer rows add the same array and would otherwise
        ' repeat the heading.
        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_STRATEGY_ANALYSIS ' STRATEGY SUMMARY Section
        dataTable.Rows.Add(emptyRow)

        'Section for Strategy Summary

        emptyRow(0) = ""

        'Total Return
        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_TOTAL_RETURN
        ' rowIterator starts at 1 and moves up by one per record, so after the loop it equals
        ' Count + 1, the TooltipText slot. With 3 records it ends at 4, and the flags land in
        ' slots 5 and 6.
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Total return adds closed-trade profit and open-position profit. For example,
            ' NetProfit 1200 and OpenPositionProfit -200 give 1000 before formatting.
            ' DISPLAY_NOT_AVAILABLE is passed as the fallback text for the formatter.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).NetProfit + rawTradeResults(portfolioIndex).OpenPositionProfit, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_TOTAL_PROFIT_LOSS
        ' CStr(True) produces the text "True", which the Boolean CurrencyField and
        ' DirectionalColor columns convert when the row is added. Rows whose values come from
        ' FormatCurrency set CurrencyField to True, while count, percentage, date and ratio rows
        ' set it to False.
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        ' Rows.Add copies the array's values into a new row, so the same array can be reused for
        ' the next statistic. Each block must assign every slot, label, all values, tooltip and
        ' both flags; a slot left untouched would carry the previous row's value into the new row.
        dataTable.Rows.Add(arrayToBind)

        'Total Realized Return
        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_TOTAL_REALIZED_RETURN
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Realized return uses NetProfit alone, leaving out OpenPositionProfit. With the
            ' numbers above it shows 1200, while the total return row shows 1000.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).NetProfit, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_TOTAL_PROFIT_LOSS_CLOSED_TRADES
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)


        'Gross Profit
        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_GROSS_PROFIT
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Gross profit is shown as stored on the record. The same field appears again as the
            ' first row of the winning trades section.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).GrossProfit, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_GROSS_PROFIT_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        'Gross Loss
        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_GROSS_LOSS
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Gross loss is formatted as stored, so its sign is whatever the record holds. The
            ' same field also heads the losing trades section.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).GrossLoss, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_GROSS_LOSS_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        'Open Trade P/L
        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_OPEN_TRADE_PL
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Open trade profit is the same field that was added into the total return row above.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).OpenPositionProfit, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_OPEN_TRADE_PL_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        'Number of Trades
        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_NUMBER_OF_TRADES
        ' The label is prefixed with PADDING once. Labels at a deeper level get it twice, as with
        ' the standard deviation rows below, and the *_PADDED resources are used without any
        ' prefix.
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Trade counts go through ToString rather than mFormatter, so no not-available
            ' fallback applies and a zero count shows as 0.
            arrayToBind(rowIterator) = rawTradeResults(portfolioIndex).NumTrades.ToString
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_NUMBER_OF_TRADES_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        'Number of Symbols Traded

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_NUMBER_OF_SYMBOLS_TRADED_PADDED
        rowIterator = 1


        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' Only the first value column, the portfolio total, gets text. Its format resource
            ' receives NumSymbolsTraded as the first argument and totalSymbols as the second, and
            ' every symbol column is left blank for this row.
            If rowIterator = 1 Then
                arrayToBind(rowIterator) = String.Format(pmResources.Properties.Resources.STR_REPORT_SYMBOLS_TRADED, rawTradeResults(portfolioIndex).NumSymbolsTraded, totalSymbols)
            Else
                arrayToBind(rowIterator) = ""
            End If

            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_NUMBER_OF_SYMBOLS_TRADED_PADDED_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        'Average Trade
        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Average trade is taken as stored on the record; this method does not derive it from
            ' NetProfit and NumTrades.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).AverageTrade, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        'Standard Deviation

        arrayToBind(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
        rowIterator = 1


        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' Standard deviation of trade profit is a currency value, so CurrencyField is True,
            ' but its DirectionalColor flag is False, unlike the average above it.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).StdDevTrade, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        'Average Trade %
        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_PCT
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Percentage rows go through FormatPercentage with the same not-available fallback
            ' text, and CurrencyField is False for them.
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).AverageTradePercent, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_PCT_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        ' This row reuses the label of the currency standard deviation row a few rows earlier. The
        ' two rows differ only in the value field, StdDevTradePct here, the formatter used and the
        ' tooltip resource.
        arrayToBind(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
        rowIterator = 1


        For portfolioIndex = 0 To rawTradeResults.Count - 1

            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).StdDevTradePct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION_PCT_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        'Average Trade Length

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_LENGTH
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' Average trade time is turned into text by GetTimeElapsedString, a method of this
            ' class. No not-available fallback is passed for it.
            arrayToBind(rowIterator) = Me.GetTimeElapsedString(rawTradeResults(portfolioIndex).AverageTradeTime)
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_LENGTH_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        ' TRADE ANALYSIS - Winning Trades

        dataTable.Rows.Add(emptyRow)

        ' The winning trades section opens with GrossProfit again, after a spacer row that relies
        ' on emptyRow slot 0 being empty.
        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_WINNING_TRADES
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).GrossProfit, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_WINNING_TRADES_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_NUM_WINNING_TRADES
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' The winner count is written with ToString, like the total trade count.
            arrayToBind(rowIterator) = rawTradeResults(portfolioIndex).NumWinningTrades.ToString
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_NUM_WINNING_TRADES_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        Dim avgWinValue As Double

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WIN_PADDED
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' The average win is derived here rather than read from the record: GrossProfit
            ' divided by NumWinningTrades, or 0 when there are no winners. For example,
            ' GrossProfit 3000 over 6 winners gives 500.
            If rawTradeResults(portfolioIndex).NumWinningTrades = 0 Then
                avgWinValue = 0.0
            Else
                avgWinValue = rawTradeResults(portfolioIndex).GrossProfit / rawTradeResults(portfolioIndex).NumWinningTrades
            End If

            arrayToBind(rowIterator) = mFormatter.FormatCurrency(avgWinValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WIN_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)

        dataTable.Rows.Add(arrayToBind)

        ' pctWinningTrades is shared across all columns of the percent-winning row and is reset at
        ' the top of each iteration.
        Dim pctWinningTrades As Double = 0#

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_PCT_WINNING_TRADES_PADDED
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            pctWinningTrades = 0.0

            ' With no trades, the cell is left blank rather than showing a zero percentage, and
            ' FormatPercentage is not called.
            If rawTradeResults(portfolioIndex).NumTrades <> 0 Then

                ' VB's / operator always divides as floating point, so integer counts still give a
                ' fraction. For example, 7 winners of 20 trades gives 0.35, not 0.
                pctWinningTrades = rawTradeResults(portfolioIndex).NumWinningTrades / (rawTradeResults(portfolioIndex).NumTrades)

                arrayToBind(rowIterator) = mFormatter.FormatPercentage(pctWinningTrades, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)

            Else

                arrayToBind(rowIterator) = ""

            End If

            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_PCT_PROFITABLE_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_MAX_CONSECUTIVE_WINS_PADDED
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' The longest run of winning trades is taken from the record as a count and written
            ' with ToString.
            arrayToBind(rowIterator) = rawTradeResults(portfolioIndex).MaxConsecutiveWinners.ToString
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_CONSECUTIVE_WINS_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_LARGEST_WINNING_TRADE
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' MaxWin is shown as stored, so the largest winning trade is not derived from other
            ' fields here.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).MaxWin, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_LARGEST_WINNING_TRADE_DESC

        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)

        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_LARGEST_WINNING_TRADE_PCT_PADDED
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' The largest win in percentage terms has CurrencyField False and DirectionalColor
            ' True, matching the other percentage maxima.
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).MaxWinPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_LARGEST_WINNING_TRADE_PCT_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(True)

        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WINNING_TRADE_LENGTH_PADDED
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Average winning trade time uses the same elapsed-time helper as the overall average
            ' trade length.
            arrayToBind(rowIterator) = Me.GetTimeElapsedString(rawTradeResults(portfolioIndex).AverageWinTradeTime)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WINNING_TRADE_LENGTH_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)

        ' TRADE ANALYSIS - Losing Trades

        dataTable.Rows.Add(emptyRow)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_LOSING_TRADES
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' The losing trades section opens with GrossLoss, the same value as the earlier gross
            ' loss row.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).GrossLoss, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_LOSING_TRADES_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_NUM_LOSING_TRADES
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            arrayToBind(rowIterator) = rawTradeResults(portfolioIndex).NumLosingTrades.ToString
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_NUM_LOSING_TRADES_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)


        Dim avgLossValue As Double

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_LOSS_PADDED
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' The average loss is GrossLoss divided by NumLosingTrades, or 0 when there are no
            ' losers, and it keeps GrossLoss's sign. For example, -1000 over 4 losers gives -250.
            If rawTradeResults(portfolioIndex).NumLosingTrades = 0 Then
                avgLossValue = 0.0
            Else
                avgLossValue = rawTradeResults(portfolioIndex).GrossLoss / rawTradeResults(portfolioIndex).NumLosingTrades
            End If

            arrayToBind(rowIterator) = mFormatter.FormatCurrency(avgLossValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_LOSS_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)

        dataTable.Rows.Add(arrayToBind)

        Dim pctLosingTrades As Double = 0#

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_PCT_LOSING_TRADES_PADDED
        rowIterator = 1


        For portfolioIndex = 0 To rawTradeResults.Count - 1

            pctLosingTrades = 0.0

            ' The percent-losing row follows the same rule as the winning one: blank when
            ' NumTrades is 0, otherwise a floating-point fraction such as 5 of 20 giving 0.25.
            If rawTradeResults(portfolioIndex).NumTrades <> 0 Then

                pctLosingTrades = rawTradeResults(portfolioIndex).NumLosingTrades / rawTradeResults(portfolioIndex).NumTrades
                ' Here the formatter is given an empty fallback instead of DISPLAY_NOT_AVAILABLE,
                ' so a value the formatter cannot render shows as blank in this row.
                arrayToBind(rowIterator) = mFormatter.FormatPercentage(pctLosingTrades, "")
            Else
                arrayToBind(rowIterator) = ""

            End If

            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_PCT_LOSING_TRADES_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_MAX_CONSECUTIVE_LOSSES
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' The longest run of losing trades is written with ToString, like the other counts.
            arrayToBind(rowIterator) = rawTradeResults(portfolioIndex).MaxConsecutiveLosers.ToString
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_CONSECUTIVE_LOSSES_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_LARGEST_LOSING_TRADE
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' MaxLoss is formatted as stored. The profit/loss ratio near the end divides by this
            ' same field.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).MaxLoss, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_LARGEST_LOSING_TRADE_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)

        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_LARGEST_LOSING_TRADE_PCT
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' The largest loss in percentage terms is read straight from MaxLossPct.
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).MaxLossPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_LARGEST_LOSING_TRADE_PCT_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(True)

        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_LOSING_TRADE_LENGTH
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Average losing trade time is converted with GetTimeElapsedString like the other
            ' trade lengths.
            arrayToBind(rowIterator) = Me.GetTimeElapsedString(rawTradeResults(portfolioIndex).AverageLoseTradeTime)
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_LOSING_TRADE_LENGTH_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)

        ' COMMISSIONS PAID BY MARKET

        dataTable.Rows.Add(emptyRow)

        ' Each commission-by-market row is added only when tsiCustomization.Instance() reports
        ' that market as supported. Between zero and three rows appear here, so every row after
        ' this point can sit at a different position from one setup to another.
        If pmDataSetProviders.tsiCustomization.Instance().FuturesSupported Then
            arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_FUTURES
            rowIterator = 1

            For portfolioIndex = 0 To rawTradeResults.Count - 1
                ' CurrencyField is True but DirectionalColor is False for all commission rows,
                ' including the total.
                arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).CommissionPaidOnFutures, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                rowIterator += 1

            Next
            arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_FUTURES_DESC
            arrayToBind(rowIterator + 1) = CStr(True)
            arrayToBind(rowIterator + 2) = CStr(False)

            dataTable.Rows.Add(arrayToBind)
        End If

        If pmDataSetProviders.tsiCustomization.Instance().ForexSupported Then
            arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_CURRENCIES
            rowIterator = 1

            For portfolioIndex = 0 To rawTradeResults.Count - 1
                arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).CommissionPaidOnCurrencies, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                rowIterator += 1

            Next
            arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_CURRENCIES_DESC
            arrayToBind(rowIterator + 1) = CStr(True)
            arrayToBind(rowIterator + 2) = CStr(False)

            dataTable.Rows.Add(arrayToBind)
        End If

        If pmDataSetProviders.tsiCustomization.Instance().EquitiesSupported Then
            arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_EQUITIES
            rowIterator = 1

            For portfolioIndex = 0 To rawTradeResults.Count - 1
                arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).CommissionPaidOnEquities, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                rowIterator += 1

            Next
            arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_EQUITIES_DESC
            arrayToBind(rowIterator + 1) = CStr(True)
            arrayToBind(rowIterator + 2) = CStr(False)

            dataTable.Rows.Add(arrayToBind)
        End If

        ' The total commission row is added unconditionally, even when none of the market-specific
        ' rows above are.
        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_TOTAL
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).CommissionPaid, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_TOTAL_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)


        ' These three spacer rows, and the one before the commission rows, depend on emptyRow slot
        ' 0 having been reset to an empty string after the last heading.
        dataTable.Rows.Add(emptyRow)
        dataTable.Rows.Add(emptyRow)
        dataTable.Rows.Add(emptyRow)
        ' ************************************************************************************************************
        ' *********************************** TRADE ANALYSIS SECTION *************************************************
        ' ************************************************************************************************************
        ' The Trade Analysis Section begins with the fundamental calculations of return.  
        ' The Trade Anaylsis section then deals with the the driving core of GT - efficiency
        ' Last is GT's effeciency related behavior
        ' ************************************************************************************************************
        ' ********************************** TRADE ANALYSIS SECTION **************************************************
        ' ************************************************************************************************************

        'Trade Analysis

        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_TRADE_ANALYSIS
        ' Three heading rows in a row each overwrite slot 0 of emptyRow before adding it. The
        ' reset that follows keeps the spacer rows after them blank.
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_RUNUPS
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_BY_AMOUNT
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = ""

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_MAXIMUM
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Runup by amount uses currency formatting. Its date row follows directly after.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).MaxTradeRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_DATE_PADDED
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' ToOADate returns 0 for an unset, default DateTime, so a record with no runup date
            ' shows the not-available text instead of a formatted date.
            If rawTradeResults(portfolioIndex).MaxTradeRunupDate.ToOADate = 0 Then
                arrayToBind(rowIterator) = pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
            Else
                arrayToBind(rowIterator) = mFormatter.Format(rawTradeResults(portfolioIndex).MaxTradeRunupDate, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            End If
            rowIterator += 1

        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_DATE_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        'Average Trade Runup ($)

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' The average runup is read from the record, as are the maximum and standard deviation
            ' around it.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).AverageTradeRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_RUNUP_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).StdDevTradeRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION_RUNUP_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        ' The "by percent" heading is a sub-heading of the runup section and uses the same
        ' set-then-reset pattern on emptyRow.
        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_BY_PCT
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = ""

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_MAXIMUM
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Percentage runup values go through FormatPercentage with the not-available fallback.
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).MaxTradeRunupPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_PCT_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(True)

        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_DATE_PADDED
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            If rawTradeResults(portfolioIndex).MaxTradeRunupPctDate.ToOADate = 0 Then
                ' This date row writes the literal "n/a" for an unset date, where the other date
                ' rows use the DISPLAY_NOT_AVAILABLE resource.
                arrayToBind(rowIterator) = "n/a"
            Else
                arrayToBind(rowIterator) = mFormatter.Format(rawTradeResults(portfolioIndex).MaxTradeRunupPctDate, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)

            End If

            rowIterator += 1

        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_PCT_DATE_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        'Average Trade Runup % per Trade

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).AverageTradeRunupPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_AVERAGE_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)


        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' The standard deviation of runup percent has both flags False, like every other
            ' standard deviation row in percentage terms.
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).StdDevTradeRunupPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_SD_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        ' DRAWDOWNS

        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_DRAWDOWNS
        ' The drawdown section mirrors the runup section: a heading, then rows for maximum, date,
        ' average and standard deviation, first by amount and then by percent.
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_BY_AMOUNT
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = ""

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_MAXIMUM
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' MaxTradeDrawdown shown here is also the divisor of the profit/drawdown ratio near
            ' the end of the table.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).MaxTradeDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_DATE_PADDED
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' An unset drawdown date (ToOADate of 0) shows the not-available resource.
            If rawTradeResults(portfolioIndex).MaxTradeDrawdownDate.ToOADate = 0 Then
                arrayToBind(rowIterator) = pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
            Else
                arrayToBind(rowIterator) = mFormatter.Format(rawTradeResults(portfolioIndex).MaxTradeDrawdownDate, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            End If

            rowIterator += 1

        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_DATE_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Average drawdown by amount is a currency row, with both flags True.
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).AverageTradeDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_DROWDOWN_AVERAGE_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)


        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            arrayToBind(rowIterator) = mFormatter.FormatCurrency(rawTradeResults(portfolioIndex).StdDevTradeDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_DROWDOWN_STANDARD_DEVIATION_DESC
        arrayToBind(rowIterator + 1) = CStr(True)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)

        ' Drawdown as a percent

        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_BY_PCT
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = ""

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_MAXIMUM
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Percentage drawdown values are read from the record and formatted as percentages.
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).MaxTradeDrawdownPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_PCT_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(True)

        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_DATE_PADDED
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1


            ' The same unset-date check applies to the date of the largest percentage drawdown.
            If rawTradeResults(portfolioIndex).MaxTradeDrawdownPctDate.ToOADate = 0 Then
                arrayToBind(rowIterator) = pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
            Else
                arrayToBind(rowIterator) = mFormatter.Format(rawTradeResults(portfolioIndex).MaxTradeDrawdownPctDate, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            End If

            rowIterator += 1

        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_PCT_DATE_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        ' Average Trade Drawdown %

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Average drawdown percent has DirectionalColor True but CurrencyField False.
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).AverageTradeDrawdownPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_AVERAGE_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).StdDevTradeDrawdownPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_STANDARD_DEVIATION_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        ' ********************************* EFFICIENCY ANALYSIS SECTION ***********************************************
        '-------------------------- EFFICIENCY SECTION --------------------------------------

        dataTable.Rows.Add(emptyRow)
        ' Three spacer rows separate the drawdown rows from the efficiency section headings.
        dataTable.Rows.Add(emptyRow)
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_EFFICIENCY_ANALYSIS
        ' Three headings are stacked here, and slot 0 is cleared only after the last of them.
        dataTable.Rows.Add(emptyRow)


        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_EFFICIENCY
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_TOTAL_PADDED
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = ""

        arrayToBind(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_AVERAGE
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Efficiency values are taken from the record and shown as percentages. Each group,
            ' total, entry and exit, has an average row and a standard deviation row.
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).AverageTotalEfficiency, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_TOTAL_EFFICIENCY_AVERAGE_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(True)

        dataTable.Rows.Add(arrayToBind)


        arrayToBind(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).StdDevTotalEfficiency, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_TOTAL_EFFICIENCY_STANDARD_DEVIATION_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)


        ' -------------------------- Entry Efficiency ----------------------------------------------

        emptyRow(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_ENTRY_PADDED

        ' The entry heading prefixes its resource with PADDING, while the exit heading below uses
        ' its resource alone.
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = ""


        arrayToBind(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_AVERAGE
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Entry efficiency average and standard deviation follow the same flag pattern as the
            ' total efficiency rows: DirectionalColor True for the average and False for the
            ' deviation.
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).AverageEntryEfficiency, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1

        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_TOTAL_EFFICIENCY_AVERAGE_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(True)

        dataTable.Rows.Add(arrayToBind)


        arrayToBind(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).StdDevEntryEfficiency, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_TOTAL_EFFICIENCY_STANDARD_DEVIATION_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)

        ' ---------------------- Exit Efficiency -----------------------------------------------

        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_EXIT_PADDED
        ' The exit heading row is added before slot 0 is cleared again.
        dataTable.Rows.Add(emptyRow)


        emptyRow(0) = ""

        arrayToBind(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_AVERAGE
        rowIterator = 1


        For portfolioIndex = 0 To rawTradeResults.Count - 1
            ' Exit efficiency rows take their tooltips from the closed-trades description
            ' resources.
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).AverageExitEfficiency, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_EXIT_EFFICIENCY_AVERAGE_CLOSED_TRADES_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(True)
        dataTable.Rows.Add(arrayToBind)


        arrayToBind(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1
            arrayToBind(rowIterator) = mFormatter.FormatPercentage(rawTradeResults(portfolioIndex).StdDevExitEfficiency, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_EXIT_EFFICIENCY_SD_CLOSED_TRADES_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        ' This spacer row separates the efficiency rows from the ratio rows.
        dataTable.Rows.Add(emptyRow)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_PROFIT_FACTOR

        Dim profitFactorValue As Double = 0#

        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' The profit factor is |GrossProfit / GrossLoss|, and 0 when GrossLoss is exactly 0,
            ' so there is no division by zero. For example, 3000 over -1500 gives 2.
            If rawTradeResults(portfolioIndex).GrossLoss = 0# Then
                profitFactorValue = 0.0
            Else
                profitFactorValue = Math.Abs(rawTradeResults(portfolioIndex).GrossProfit / rawTradeResults(portfolioIndex).GrossLoss)
            End If

            ' Ratio rows call the mFormatter.Format overload with a number and an empty fallback,
            ' instead of the currency or percentage formatters. The number passed is 2 here and 4
            ' for the win/loss ratio.
            arrayToBind(rowIterator) = mFormatter.Format(profitFactorValue, 2, "")
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_PROFIT_FACTOR_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)


        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WIN_LOSS_RATIO
        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' The guard is true when either the winner count or GrossLoss is zero. In that case a
            ' formatted 0 is written and the division below is skipped.
            If rawTradeResults(portfolioIndex).NumWinningTrades * rawTradeResults(portfolioIndex).GrossLoss = 0 Then
                arrayToBind(rowIterator) = mFormatter.Format(0.0, 2, "")
            Else
                ' The ratio works out to average win over average loss without dividing twice:
                ' |GrossProfit × NumLosingTrades / (GrossLoss × NumWinningTrades)|. For example,
                ' 3000 × 4 / (-1000 × 6) gives 2, the same as 500 divided by -250 with the sign
                ' dropped.
                arrayToBind(rowIterator) = mFormatter.Format(Math.Abs((rawTradeResults(portfolioIndex).GrossProfit * rawTradeResults(portfolioIndex).NumLosingTrades) / (rawTradeResults(portfolioIndex).GrossLoss * rawTradeResults(portfolioIndex).NumWinningTrades)), 4, "")
            End If


            rowIterator += 1
        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WIN_LOSS_RATIO_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_PROFIT_LOSS_RATIO

        Dim profitLossRatioValue As Double = 0#



        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' A MaxLoss of exactly zero shows a ratio of 0 rather than dividing by zero.
            If rawTradeResults(portfolioIndex).MaxLoss = 0# Then
                profitLossRatioValue = 0.0
            Else
                ' Abs keeps the ratio positive whatever sign MaxLoss carries; 2000 over -500
                ' gives 4.
                profitLossRatioValue = Math.Abs(rawTradeResults(portfolioIndex).NetProfit / rawTradeResults(portfolioIndex).MaxLoss)
            End If

            arrayToBind(rowIterator) = mFormatter.Format(profitLossRatioValue, 2, "")
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_PROFIT_LOSS_RATIO_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_PROFIT_DRAWDOWN_RATIO

        Dim profitDrawdownRatioValue As Double = 0#

        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ' The profit/drawdown ratio is |NetProfit / MaxTradeDrawdown|, and 0 when the drawdown
            ' is zero. For example, 6000 over -1500 gives 4.
            If rawTradeResults(portfolioIndex).MaxTradeDrawdown = 0 Then
                profitDrawdownRatioValue = 0.0
            Else
                profitDrawdownRatioValue = Math.Abs(rawTradeResults(portfolioIndex).NetProfit / rawTradeResults(portfolioIndex).MaxTradeDrawdown)
            End If


            arrayToBind(rowIterator) = mFormatter.Format(profitDrawdownRatioValue, 2, "")
            rowIterator += 1

        Next
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_PROFIT_DRAWDOWN_RATIO_DESC
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)
        dataTable.Rows.Add(arrayToBind)

        dataTable.Rows.Add(emptyRow)

        dataTable.Rows.Add(emptyRow)
        dataTable.Rows.Add(emptyRow)


        ' The statistical analysis heading follows three spacer rows. Slot 0 is cleared right
        ' after, so the final spacer row stays blank.
        emptyRow(0) = pmResources.Properties.Resources.STR_REPORT_STATISTICAL_ANALYSIS
        dataTable.Rows.Add(emptyRow)

        emptyRow(0) = ""

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_STATISTICAL_ANALYSIS_T_TEST

        Dim ValueX As Double = 0#

        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1


            ' ValueX holds each record's tScore so it can be checked before formatting.
            ValueX = rawTradeResults(portfolioIndex).tScore

            ' Double.MinValue marks a record with no t-score. Such a column gets a single space
            ' rather than a formatted number.
            If ValueX <> Double.MinValue Then
                arrayToBind(rowIterator) = mFormatter.Format(ValueX, 3, "")
            Else
                arrayToBind(rowIterator) = " "
            End If
            rowIterator += 1

        Next

        ' This row uses the same resource for its tooltip as for its label.
        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_STATISTICAL_ANALYSIS_T_TEST
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)

        arrayToBind(0) = pmResources.Properties.Resources.STR_REPORT_STATISTICAL_ANALYSIS_SIGNIFICANCE

        ValueX = 0#

        rowIterator = 1

        For portfolioIndex = 0 To rawTradeResults.Count - 1

            ValueX = rawTradeResults(portfolioIndex).tScore

            ' Whether Yes or No is shown depends on tScore being present, not on Significance. A
            ' record without a score shows a blank cell even if its Significance is set.
            If ValueX <> Double.MinValue Then
                ' IIf evaluates both resource strings and returns an Object, which is then stored
                ' as text in the string slot.
                arrayToBind(rowIterator) = IIf(rawTradeResults(portfolioIndex).Significance, pmResources.Properties.Resources.STR_YES, pmResources.Properties.Resources.STR_NO)
            Else
                arrayToBind(rowIterator) = " "
            End If

            rowIterator += 1

        Next

        arrayToBind(rowIterator) = pmResources.Properties.Resources.STR_REPORT_STATISTICAL_ANALYSIS_SIGNIFICANCE
        arrayToBind(rowIterator + 1) = CStr(False)
        arrayToBind(rowIterator + 2) = CStr(False)

        dataTable.Rows.Add(arrayToBind)

        ' A single spacer row closes the table.
        dataTable.Rows.Add(emptyRow)

        ' The table is named TradeResults before it is returned, so it carries that name wherever
        ' it is used.
        dataTable.TableName = "TradeResults"

        ' The caller receives a new table with every row already added. Nothing is kept by this
        ' class between calls.
        Return dataTable

    End Function


End Class
