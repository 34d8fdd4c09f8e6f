Imports pmStruct.pmData
Imports pmStruct.Data
Imports pmResources
Imports pmDataSetProviders
Imports pmReports

Partial Public Class pcCalculations


    ''' <summary>
    ''' Builds the summary grid for a backtest. Each row holds a localized label, a display string,
    ''' the raw number in ValueDec, a tooltip, and two flags: CurrencyField and DirectionalColor.
    ''' Rows come out in a fixed order, with empty spacer rows between the groups. mFormatter must
    ''' be assigned before this is called, because nothing here sets it. None of the ByRef
    ''' parameters is assigned, so the caller's variables are left unchanged.
    ''' </summary>
    Public Function MakeSummaryTable_Old(ByRef tradeRslt As TradeResultRecord, _
                                    ByRef periodRslt As PeriodResult, _
                                    ByRef strSharpRatioPeroid As PeriodType _
                                    ) As DataTable
        ' Column names here are the keys every row below writes to. Renaming one means changing
        ' every Item call as well.
        Dim dt As DataTable = New DataTable("Summary")
        ' doubleValue is one scratch variable shared by many rows. It carries the last value
        ' forward, so every row that reads it assigns it first: a read straight from tradeRslt, an
        ' explicit 0.0, or the Try/Catch pair.
        Dim doubleValue As Double = 0.0

        dt.Columns.Add("Summary", GetType(String))
        ' Value holds text that is already formatted. Sorting or arithmetic on it would work on
        ' strings, which is why the number is also kept separately in ValueDec.
        dt.Columns.Add("Value", GetType(String))
        ' ValueDec is the one numeric column. Its values do not always match what Value shows:
        ' ratio rows keep full precision while Value rounds, and the three period-ratio rows store
        ' 0.
        dt.Columns.Add("ValueDec", GetType(Double))
        dt.Columns.Add("TooltipText", GetType(String))
        dt.Columns.Add("CurrencyField", GetType(Boolean))
        dt.Columns.Add("DirectionalColor", GetType(Boolean))

        ' NewRow gives a row with this table's columns that stays detached until Rows.Add. Any
        ' column left unassigned keeps the column default, which is DBNull because no DefaultValue
        ' is set above.
        Dim newRow As DataRow = dt.NewRow
        ' Total return counts open positions as well: NetProfit plus OpenPositionProfit. The
        ' realized row that follows shows NetProfit alone.
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_TOTAL_RETURN
        ' The same sum is written twice, once formatted and once raw, so the two expressions must
        ' change together. For example, NetProfit 1200 with OpenPositionProfit -200 gives 1000 in
        ' ValueDec and 1000 formatted as currency in Value.
        newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.NetProfit + tradeRslt.OpenPositionProfit, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = (tradeRslt.NetProfit + tradeRslt.OpenPositionProfit)
        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_TOTAL_RETURN_DESC
        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)
        ' Each NewRow call makes a fresh row, so reusing newRow after Rows.Add leaves the row
        ' already added untouched.
        newRow = dt.NewRow
        ' The realized row leaves out OpenPositionProfit, which gets its own row at the end of
        ' this group. In ValueDec, this row plus the open trade P/L row equals the total return
        ' row.
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_TOTAL_REALIZED_RETURN
        newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.NetProfit, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = tradeRslt.NetProfit
        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_TOTAL_REALIZED_RETURN_DESC

        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)
        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_GROSS_PROFIT

        ' GrossProfit goes through doubleValue, but the result is the same as reading
        ' tradeRslt.GrossProfit directly.
        doubleValue = tradeRslt.GrossProfit
        newRow.Item("Value") = mFormatter.FormatCurrency(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_GROSS_PROFIT_DESC


        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)
        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_GROSS_LOSS

        ' GrossLoss is stored with whatever sign tradeRslt gives it. Unlike the average win/loss
        ' ratio further down, no Abs is applied here.
        doubleValue = tradeRslt.GrossLoss
        newRow.Item("Value") = mFormatter.FormatCurrency(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_GROSS_LOSS_DESC

        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        ' This is the same OpenPositionProfit that was added into the first row. With the numbers
        ' above, realized 1200 plus open -200 gives the total of 1000.
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_OPEN_TRADE_PL
        newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.OpenPositionProfit, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = tradeRslt.OpenPositionProfit

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_OPEN_TRADE_PL_DESC

        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        ' Spacer rows are filled by column index, so they depend on the order the columns are
        ' added above: Summary, Value, ValueDec, TooltipText. CurrencyField and DirectionalColor
        ' are left unset, so they hold DBNull in these rows, and anything reading the flags has to
        ' allow for that.
        Dim spaceRow As DataRow
        ' A new row is made for each spacer because a DataRow can be added to a table only once;
        ' adding the same instance again makes Rows.Add throw. ValueDec is set to 0.0 rather than
        ' left DBNull, so numeric readers of that column see zero in spacer rows.
        spaceRow = dt.NewRow
        spaceRow(0) = ""
        spaceRow(1) = ""
        spaceRow(2) = 0.0
        spaceRow(3) = ""

        dt.Rows.Add(spaceRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_NUMBER_OF_TRADES
        ' Counts use the one-argument Format overload, with no fallback text, unlike the currency
        ' and percentage calls around them.
        newRow.Item("Value") = mFormatter.Format(tradeRslt.NumTrades)
        ' ValueDec is typed Double, so the integer counts are stored as Double.
        newRow.Item("ValueDec") = CDbl(tradeRslt.NumTrades)

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_NUMBER_OF_TRADES_DESC

        ' Both flags are False for all count rows. Counts are neither money nor signed results.
        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)
        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_NUM_WINNING_TRADES
        ' Winning and losing counts are taken as stored. Nothing here checks that they add up to
        ' NumTrades.
        newRow.Item("Value") = mFormatter.Format(tradeRslt.NumWinningTrades)
        newRow.Item("ValueDec") = CDbl(tradeRslt.NumWinningTrades)

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_NUM_WINNING_TRADES_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)
        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_NUM_LOSING_TRADES
        newRow.Item("Value") = mFormatter.Format(tradeRslt.NumLosingTrades)
        newRow.Item("ValueDec") = CDbl(tradeRslt.NumLosingTrades)

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_NUM_LOSING_TRADES_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_PCT_PROFITABLE
        ' amt starts at 0.0, and that 0.0 is the value that stays when the NumTrades guard below
        ' skips the division.
        Dim amt As Double = 0.0
        ' With no trades the percentage stays 0 rather than dividing by zero.
        If tradeRslt.NumTrades <> 0 Then
            ' VB's / always divides in Double, so 6 winners of 8 trades gives 0.75. The integer
            ' operator \ would give 0 here.
            amt = tradeRslt.NumWinningTrades / tradeRslt.NumTrades
        End If
        ' The same unscaled fraction, 0.75 in the example above, goes to both FormatPercentage and
        ' ValueDec. Nothing on this row multiplies it by 100.
        newRow.Item("Value") = mFormatter.FormatPercentage(amt, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = amt

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_PCT_PROFITABLE_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)

        ' This spacer closes the trade-count group, so the per-trade statistics start after it.
        spaceRow = dt.NewRow
        spaceRow(0) = ""
        spaceRow(1) = ""
        spaceRow(2) = 0.0
        spaceRow(3) = ""

        dt.Rows.Add(spaceRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE
        ' AverageTrade is used as tradeRslt holds it. Nothing here recomputes it from NetProfit
        ' and NumTrades.
        newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.AverageTrade, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = tradeRslt.AverageTrade

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_DESC

        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_PCT
        ' The percentage rows use CurrencyField False. Whether DirectionalColor is on differs by
        ' row: it is True here and False for the standard deviation percentage row.
        newRow.Item("Value") = mFormatter.FormatPercentage(tradeRslt.AverageTradePercent, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = tradeRslt.AverageTradePercent

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_PCT_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
        ' Standard deviation is shown as currency, but DirectionalColor is False, the same as its
        ' percentage counterpart.
        newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.StdDevTrade, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = tradeRslt.StdDevTrade

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION_DESC

        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION_PCT
        newRow.Item("Value") = mFormatter.FormatPercentage(tradeRslt.StdDevTradePct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = tradeRslt.StdDevTradePct

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION_PCT_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_LARGEST_WINNING_TRADE
        ' MaxWin and MaxLoss go through FormatCurrency and into ValueDec unchanged, with both
        ' flags True like the other profit and loss amounts.
        newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.MaxWin, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = tradeRslt.MaxWin

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_LARGEST_WINNING_TRADE_DESC

        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_LARGEST_LOSING_TRADE
        newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.MaxLoss, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = tradeRslt.MaxLoss
        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_LARGEST_LOSING_TRADE_DESC


        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        ' This spacer closes the per-trade group, so the ratio rows start after it.
        spaceRow = dt.NewRow
        spaceRow(0) = ""
        spaceRow(1) = ""
        spaceRow(2) = 0.0
        spaceRow(3) = ""

        dt.Rows.Add(spaceRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_PROFIT_FACTOR
        ' Ratios are formatted as plain numbers, with 2 decimals here and 4 for the period ratios
        ' below, not as currency or percent.
        newRow.Item("Value") = mFormatter.Format(tradeRslt.ProfitFactor, 2, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        ' ValueDec keeps the unrounded ProfitFactor, while Value shows only 2 decimals. Sorting on
        ' ValueDec can therefore order two rows that display the same text.
        newRow.Item("ValueDec") = tradeRslt.ProfitFactor
        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_PROFIT_FACTOR_DESC
        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        Dim avgWL As Double = 0.0
        ' Average win divided by average loss, folded into one division: (GrossProfit /
        ' NumWinningTrades) / (GrossLoss / NumLosingTrades). For example, GrossProfit 1000 over 4
        ' winners is 250 and GrossLoss -600 over 3 losers is -200, so |1000*3 / (4*-600)| =
        ' 3000/2400 = 1.25. Abs removes the sign that a negative gross loss brings in. With no
        ' winning trades or no gross loss the ratio stays 0 instead of dividing by zero.
        If Not tradeRslt.NumWinningTrades * tradeRslt.GrossLoss = 0 Then
            ' The guard does not test NumLosingTrades. With a nonzero gross loss but zero losing
            ' trades the numerator is 0, so the ratio comes out 0. For example, GrossProfit 1000,
            ' NumLosingTrades 0, 4 winners and GrossLoss -600 gives |0 / -2400| = 0.
            avgWL = System.Math.Abs((tradeRslt.GrossProfit * tradeRslt.NumLosingTrades) / (tradeRslt.NumWinningTrades * tradeRslt.GrossLoss))
        End If
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WIN_LOSS_RATIO
        ' Like the profit factor, the ratio is formatted with 2 decimals, and both flags are
        ' False.
        newRow.Item("Value") = mFormatter.Format(avgWL, 2, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = avgWL

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WIN_LOSS_RATIO_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO
        ' doubleValue is set to 0 before each of the three period ratios, so ValueDec holds 0 for
        ' these rows while Value shows the ratio.
        doubleValue = 0.0
        ' The three period ratios are read without Try/Catch, unlike the period returns further
        ' down. An exception from SharpeRatio, KRatio or RRR therefore leaves this method, and no
        ' table is returned.
        newRow.Item("Value") = mFormatter.Format(periodRslt.SharpeRatio, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        ' The resource string takes one format argument, the localized name of the period type.
        ' The Sharpe, K-ratio and return/retracement tooltips all get the same period.
        newRow.Item("TooltipText") = String.Format(pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO_PERIODS_DESC, strSharpRatioPeroid.ToLocalizedString)

        ' These three ratio rows have DirectionalColor True, while the profit factor and average
        ' win/loss rows above have it False.
        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_KRATIO
        ' Same pattern as the Sharpe row: ValueDec gets 0 while Value shows KRatio to 4 decimals.
        doubleValue = 0.0
        newRow.Item("Value") = mFormatter.Format(periodRslt.KRatio, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = String.Format(pmResources.Properties.Resources.STR_REPORT_K_RATIO_PERIODS_DESC, strSharpRatioPeroid.ToLocalizedString)

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO
        ' Same pattern again for RRR: the ratio goes only into the formatted text.
        doubleValue = 0.0
        newRow.Item("Value") = mFormatter.Format(periodRslt.RRR, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = String.Format(pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO_PERIODS_DESC, strSharpRatioPeroid.ToLocalizedString)

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        ' This spacer closes the ratio group, so the compounded returns start after it.
        spaceRow = dt.NewRow
        spaceRow(0) = ""
        spaceRow(1) = ""
        spaceRow(2) = 0.0
        spaceRow(3) = ""

        dt.Rows.Add(spaceRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_ANNUAL_RETURN
        ' Any exception from reading the period statistic is caught and shown as 0, so one failing
        ' figure does not stop the rest of the table from being built. Each Catch resets
        ' doubleValue, so no earlier row's value can leak into this one.
        Try
            doubleValue = periodRslt.CompoundAnnualReturn
        Catch ex As Exception
            doubleValue = 0.0
        End Try

        ' A Catch leaves doubleValue at 0, so the row shows a zero percentage. A figure that
        ' failed to read looks the same in the table as a true zero return.
        newRow.Item("Value") = mFormatter.FormatPercentage(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_ANNUAL_RETURN_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_MONTHLY_RETURN
        Try
            ' The monthly figure follows the same Try/Catch pattern as the annual one. A failure
            ' in one does not affect the other, because each read is guarded on its own.
            doubleValue = periodRslt.CompoundMonthlyReturn
        Catch ex As Exception
            doubleValue = 0.0
        End Try

        newRow.Item("Value") = mFormatter.FormatPercentage(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_MONTHLY_RETURN_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        ' This spacer closes the compounded-return group, so the four average-return rows start
        ' after it.
        spaceRow = dt.NewRow
        spaceRow(0) = ""
        spaceRow(1) = ""
        spaceRow(2) = 0.0
        spaceRow(3) = ""

        dt.Rows.Add(spaceRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_ANNUAL_RETURN
        Try
            doubleValue = periodRslt.AverageAnnualReturn
        Catch ex As Exception
            doubleValue = 0.0
        End Try

        ' Average annual and monthly returns are formatted as currency. Their Pct counterparts go
        ' through FormatPercentage.
        newRow.Item("Value") = mFormatter.FormatCurrency(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_ANNUAL_RETURN_DESC

        ' CurrencyField True matches the FormatCurrency call above. If one of these rows is
        ' switched to another format, this flag has to change with it.
        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_ANNUAL_RETURN_PCT
        Try
            ' The Pct variant pairs with the currency row before it. Its Catch also resets
            ' doubleValue, so a failure here cannot reuse the AverageAnnualReturn just read.
            doubleValue = periodRslt.AverageAnnualReturnPct
        Catch ex As Exception
            doubleValue = 0.0
        End Try

        newRow.Item("Value") = mFormatter.FormatPercentage(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_ANNUAL_RETURN_PCT_DESC

        ' This is a percentage row, so CurrencyField is False, while DirectionalColor stays True
        ' as in the currency row.
        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_MONTHLY_RETURN
        Try
            doubleValue = periodRslt.AverageMonthlyReturn
        Catch ex As Exception
            doubleValue = 0.0
        End Try

        newRow.Item("Value") = mFormatter.FormatCurrency(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_MONTHLY_RETURN_DESC

        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_MONTHLY_RETURN_PCT
        Try
            ' Same pattern as the annual Pct row: FormatPercentage with CurrencyField False.
            doubleValue = periodRslt.AverageMonthlyReturnPct
        Catch ex As Exception
            doubleValue = 0.0
        End Try

        newRow.Item("Value") = mFormatter.FormatPercentage(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_AVERAGE_MONTHLY_RETURN_PCT_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = True
        dt.Rows.Add(newRow)

        ' This spacer closes the average-return group, so the three percent-profitable rows start
        ' after it.
        spaceRow = dt.NewRow
        spaceRow(0) = ""
        spaceRow(1) = ""
        spaceRow(2) = 0.0
        spaceRow(3) = ""

        dt.Rows.Add(spaceRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_PERCENT_DAYS_PROFITABLE

        Try
            ' Each of the three profitable-period figures gets its own Try/Catch and falls back to
            ' 0.
            doubleValue = periodRslt.PctDaysProfitable
        Catch ex As Exception
            doubleValue = 0.0
        End Try

        newRow.Item("Value") = mFormatter.FormatPercentage(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_PERCENT_DAYS_PROFITABLE_DESC

        ' The percent-profitable rows have both flags False, matching the percent profitable
        ' trades row earlier.
        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_PERCENT_MONTH_PROFITABLE
        Try
            doubleValue = periodRslt.PctMonthsProfitable
        Catch ex As Exception
            doubleValue = 0.0
        End Try

        newRow.Item("Value") = mFormatter.FormatPercentage(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_PERCENT_MONTH_PROFITABLE_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)

        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_PERCENT_YEARS_PROFITABLE
        Try
            doubleValue = periodRslt.PctYearsProfitable
        Catch ex As Exception
            doubleValue = 0.0
        End Try

        newRow.Item("Value") = mFormatter.FormatPercentage(doubleValue, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        newRow.Item("ValueDec") = doubleValue

        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_PERCENT_YEARS_PROFITABLE_DESC

        newRow.Item("CurrencyField") = False
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)

        ' This is the seventh and last spacer, and the commission group ends the table with no
        ' spacer after it. Counting every row, the table has 37 rows when none of the three
        ' asset-class flags is set and 40 when all are.
        spaceRow = dt.NewRow
        spaceRow(0) = ""
        spaceRow(1) = ""
        spaceRow(2) = 0.0
        spaceRow(3) = ""

        dt.Rows.Add(spaceRow)

        ' Each commission row appears only when that asset class is enabled in tsiCustomization,
        ' so the number of rows and the position of the total row vary with configuration.
        If tsiCustomization.Instance.ForexSupported Then
            ' Each commission row takes its own field of tradeRslt and has CurrencyField True and
            ' DirectionalColor False, the same as the total row.
            newRow = dt.NewRow
            newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_CURRENCIES
            newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.CommissionPaidOnCurrencies, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            newRow.Item("ValueDec") = tradeRslt.CommissionPaidOnCurrencies

            newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_CURRENCIES_DESC

            newRow.Item("CurrencyField") = True
            newRow.Item("DirectionalColor") = False
            dt.Rows.Add(newRow)
        End If

        ' The flags are tested one by one with no Else, so any combination of zero to three
        ' commission rows can appear before the total.
        If tsiCustomization.Instance.FuturesSupported Then
            newRow = dt.NewRow
            newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_FUTURES
            newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.CommissionPaidOnFutures, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            newRow.Item("ValueDec") = tradeRslt.CommissionPaidOnFutures

            newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_FUTURES_DESC

            newRow.Item("CurrencyField") = True
            newRow.Item("DirectionalColor") = False
            dt.Rows.Add(newRow)
        End If

        ' Equities come last of the optional rows, so when they are present they sit directly
        ' above the total.
        If tsiCustomization.Instance.EquitiesSupported Then
            newRow = dt.NewRow
            newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_EQUITIES
            newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.CommissionPaidOnEquities, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
            newRow.Item("ValueDec") = tradeRslt.CommissionPaidOnEquities

            newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_EQUITIES_DESC

            newRow.Item("CurrencyField") = True
            newRow.Item("DirectionalColor") = False
            dt.Rows.Add(newRow)
        End If

        ' The total row is always added, whichever asset classes are enabled. It shows
        ' CommissionPaid as it stands, not a sum of the rows above.
        newRow = dt.NewRow
        newRow.Item("Summary") = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_TOTAL
        newRow.Item("Value") = mFormatter.FormatCurrency(tradeRslt.CommissionPaid, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        ' ValueDec holds CommissionPaid as it stands. When fewer asset classes are shown, it need
        ' not equal the sum of the rows visible above it.
        newRow.Item("ValueDec") = tradeRslt.CommissionPaid
        newRow.Item("TooltipText") = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_TOTAL_DESC

        newRow.Item("CurrencyField") = True
        newRow.Item("DirectionalColor") = False
        dt.Rows.Add(newRow)

        ' Assigning to the function name sets the return value, the same as Return dt. Nothing
        ' calls AcceptChanges, so every row keeps RowState Added.
        MakeSummaryTable_Old = dt
    End Function

End Class
