' Builds a report table of equity statistics from one PeriodResult by declaring seven columns and
' then appending spacer, title and data rows in a fixed order through AddDataRow and AddTitleRow.
' Every value goes through mFormatter, with the DISPLAY_NOT_AVAILABLE resource passed as fallback
' text. theSharpePeriod chooses which period block receives the Sharpe, K-ratio and
' return-retracement rows, and includeFixedPct blanks part of the fixed-capital column. The
' table's row order is its layout, so moving a call moves that row in the output. Option Strict On
' rules out implicit narrowing, which is why day counts are converted with Convert.ToInt32.
Option Strict On

Imports pmStruct.Data
Imports pmStruct.pmData

Partial Public Class pcCalculations

    ''' <summary>
    ''' Returns a new DataTable on each call and does not change thePeriodicResult. The result has
    ''' one spacer row, section titles and labelled rows for annual, monthly, weekly and daily
    ''' returns, twelve-month extremes, drawdown, runup, recovery timing, profitable-period
    ''' percentages and compounded returns. The whole table is built from the data passed in, so the
    ''' same inputs give the same row sequence.
    ''' </summary>
    Public Function MakeEquityResultsTable_Old(ByVal thePeriodicResult As PeriodResult, ByVal includeFixedPct As Boolean, ByVal theSharpePeriod As PeriodType) As DataTable

        MakeEquityResultsTable_Old = Nothing

        ' The column order declared below is the order the AddDataRow calls rely on. Each call
        ' passes the table, five strings and two booleans, in the same sequence as these seven
        ' columns.
        Dim results_table As DataTable = New DataTable()
        results_table.TableName = "EquityResults" 'need a table name for the import-export service to distinguish table type
        results_table.Columns.Add(New DataColumn("Variables", GetType(String)))
        results_table.Columns.Add(New DataColumn("Amount", GetType(String)))
        results_table.Columns.Add(New DataColumn("Amount (%)", GetType(String)))
        results_table.Columns.Add(New DataColumn("Percent of Fixed Capital", GetType(String)))
        ' No type is given here, so the column defaults to String. Every call in this method
        ' passes String.Empty for it.
        results_table.Columns.Add(New DataColumn("TooltipText"))
        ' Each data row's last two flags land in CurrencyField and DirectionalColor. Averages and
        ' maxima set DirectionalColor True. Standard deviations set it False.
        results_table.Columns.Add(New DataColumn("CurrencyField", GetType(Boolean)))
        results_table.Columns.Add(New DataColumn("DirectionalColor", GetType(Boolean)))

        ' The table opens with an all-empty spacer row. Each later section is also preceded by a
        ' spacer of this form.
        AddDataRow(results_table, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, False, False)

        'Add return block
        AddTitleRow(results_table, pmResources.Properties.Resources.STR_REPORT_RETURN_ANALYSIS, 7)

        ' A spacer and section title head each return block. The annual, monthly, weekly and daily
        ' blocks repeat this pattern: an average row, a standard-deviation row, then optional
        ' ratio rows.
        AddDataRow(results_table, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, False, False)
        AddTitleRow(results_table, pmResources.Properties.Resources.STR_REPORT_ANNUAL_RETURNS, 7)

        ' Average rows fill all three value columns with currency amount, percentage and
        ' fixed-capital percentage. Both flags are True. The fixed-capital cell here is filled
        ' regardless of includeFixedPct.
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(thePeriodicResult.AverageAnnualReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AverageAnnualReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AverageAnnualFixedReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, True)
        ' Standard-deviation rows keep CurrencyField True but set DirectionalColor False. This
        ' separates them from the average row above in the last column.
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.FormatCurrency(thePeriodicResult.StdDevAnnualReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevAnnualReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevAnnualFixedReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, False)
        ' The annualized Sharpe ratio is added to the annual block for every theSharpePeriod
        ' value. It goes through mFormatter.Format with 4 rather than the currency or percentage
        ' formatter, fills only the Amount column and sets CurrencyField False.
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_ANNUALIZED_SHARPE_RATIO, mFormatter.Format(thePeriodicResult.AnnualizedSharpeRatio, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)

        ' theSharpePeriod decides where the K-ratio and return-retracement rows appear. For
        ' example, Weekly skips this branch and the Monthly and Daily ones, so the K-ratio and
        ' retracement ratio show once, under the weekly block. A value matching none of the four
        ' periods leaves them out entirely.
        If theSharpePeriod = PeriodType.Annual Then
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_KRATIO, mFormatter.Format(thePeriodicResult.KRatio, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(thePeriodicResult.RRR, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
        End If

        AddDataRow(results_table, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, False, False)
        AddTitleRow(results_table, pmResources.Properties.Resources.STR_REPORT_MONTHLY_RETURNS, 7)

        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(thePeriodicResult.AverageMonthlyReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AverageMonthlyReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AverageMonthlyFixedReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, True)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.FormatCurrency(thePeriodicResult.StdDevMonthlyReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevMonthlyReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevMonthlyFixedReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, False)

        ' In the monthly, weekly and daily blocks the matching branch adds SharpeRatio as well.
        ' The annual block instead relies on the unconditional annualized row added earlier.
        If theSharpePeriod = PeriodType.Monthly Then
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO, mFormatter.Format(thePeriodicResult.SharpeRatio, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_KRATIO, mFormatter.Format(thePeriodicResult.KRatio, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(thePeriodicResult.RRR, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
        End If

        'Weekly
        AddDataRow(results_table, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, False, False)
        ' The weekly block mirrors the monthly one: a spacer, a title, average and deviation rows,
        ' then three ratio rows only when theSharpePeriod is Weekly.
        AddTitleRow(results_table, pmResources.Properties.Resources.STR_REPORT_WEEKLY_RETURNS, 7)

        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(thePeriodicResult.AverageWeeklyReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AverageWeeklyReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AverageWeeklyFixedReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, True)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.FormatCurrency(thePeriodicResult.StdDevWeeklyReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevWeeklyReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevWeeklyFixedReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, False)

        If theSharpePeriod = PeriodType.Weekly Then
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO, mFormatter.Format(thePeriodicResult.SharpeRatio, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_KRATIO, mFormatter.Format(thePeriodicResult.KRatio, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(thePeriodicResult.RRR, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
        End If

        'Daily
        AddDataRow(results_table, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, False, False)
        ' The daily block has the same shape, with its ratio rows gated on PeriodType.Daily.
        AddTitleRow(results_table, pmResources.Properties.Resources.STR_REPORT_DAILY_RETURNS, 7)

        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(thePeriodicResult.AverageDailyReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AverageDailyReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AverageDailyFixedReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, True)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.FormatCurrency(thePeriodicResult.StdDevDailyReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevDailyReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevDailyFixedReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, False)

        ' This is the last period check. After it, every row is added regardless of
        ' theSharpePeriod.
        If theSharpePeriod = PeriodType.Daily Then
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO, mFormatter.Format(thePeriodicResult.SharpeRatio, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_KRATIO, mFormatter.Format(thePeriodicResult.KRatio, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
            AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(thePeriodicResult.RRR, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, String.Empty, False, True)
        End If

        ' These three locals are reused for each paired row below. They hold the Amount, Amount
        ' (%) and Percent of Fixed Capital cells, and each is reassigned before every AddDataRow
        ' that uses it.
        Dim col_strdata As String
        Dim col_pctdata As String
        Dim col_fixdata As String

        ' A start date equal to Date.MinValue is treated as unset and shown as an empty cell
        ' rather than passed to the formatter. Each of the three columns is checked against its
        ' own date.
        col_strdata = If(thePeriodicResult.BestTwelveMonthReturnStart > Date.MinValue, mFormatter.Format(thePeriodicResult.BestTwelveMonthReturnStart, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        col_pctdata = If(thePeriodicResult.BestTwelveMonthReturnPctStart > Date.MinValue, mFormatter.Format(thePeriodicResult.BestTwelveMonthReturnPctStart, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        ' The fixed-capital start date is shown only when includeFixedPct is True and the date is
        ' set. If either condition fails, the cell stays empty.
        col_fixdata = If(includeFixedPct AndAlso thePeriodicResult.BestTwelveMonthFixedReturnPctStart > Date.MinValue, mFormatter.Format(thePeriodicResult.BestTwelveMonthFixedReturnPctStart, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        ' The best twelve-month result takes two rows. This labelled row carries the start dates
        ' and is not flagged as currency or directional.
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_BEST_12MONTH_PERIOD_WITH_START_DATE, col_strdata, col_pctdata, col_fixdata, String.Empty, False, False)

        ' Reassigning the same locals here is safe because the previous row was already added with
        ' their old values.
        col_strdata = mFormatter.FormatCurrency(thePeriodicResult.BestTwelveMonthReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        col_pctdata = mFormatter.FormatPercentage(thePeriodicResult.BestTwelveMonthReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        col_fixdata = If(includeFixedPct, mFormatter.FormatPercentage(thePeriodicResult.BestTwelveMonthFixedReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        ' The second row of the pair has an empty label and the amounts, flagged currency and
        ' directional. This makes it read as a continuation of the dated row above.
        AddDataRow(results_table, String.Empty, col_strdata, col_pctdata, col_fixdata, String.Empty, True, True)

        ' The worst twelve-month pair follows the same two-row scheme and Date.MinValue checks as
        ' the best pair.
        col_strdata = If(thePeriodicResult.WorstTwelveMonthReturnStart > Date.MinValue, mFormatter.Format(thePeriodicResult.WorstTwelveMonthReturnStart, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        col_pctdata = If(thePeriodicResult.WorstTwelveMonthReturnPctStart > Date.MinValue, mFormatter.Format(thePeriodicResult.WorstTwelveMonthReturnPctStart, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        col_fixdata = If(includeFixedPct AndAlso thePeriodicResult.WorstTwelveMonthFixedReturnPctStart > Date.MinValue, mFormatter.Format(thePeriodicResult.WorstTwelveMonthFixedReturnPctStart, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_WORST_12MONTH_PERIOD_WITH_START_DATE, col_strdata, col_pctdata, col_fixdata, String.Empty, False, False)

        col_strdata = mFormatter.FormatCurrency(thePeriodicResult.WorstTwelveMonthReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        col_pctdata = mFormatter.FormatPercentage(thePeriodicResult.WorstTwelveMonthReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
        ' Only the twelve-month rows and the drawdown and runup maximum rows apply includeFixedPct
        ' to the fixed-capital column. Averages and standard deviations elsewhere always fill it.
        col_fixdata = If(includeFixedPct, mFormatter.FormatPercentage(thePeriodicResult.WorstTwelveMonthFixedReturnPct, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        AddDataRow(results_table, String.Empty, col_strdata, col_pctdata, col_fixdata, String.Empty, True, True)

        ' Equity analysys block
        AddDataRow(results_table, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, False, False)
        ' Two title rows are added back to back with no spacer between them. The drawdown
        ' subsection title follows the equity-analysis heading directly.
        AddTitleRow(results_table, pmResources.Properties.Resources.STR_REPORT_EQUITY_ANALYSIS, 7)
        AddTitleRow(results_table, pmResources.Properties.Resources.STR_REPORT_EQUITY_DROPDOWN, 7)
        ' The maximum-drawdown row builds its fixed-capital cell inline. It gives an empty string
        ' when includeFixedPct is False and otherwise formats MaxFixedEquityPctDrawdown.
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_MAXIMUM, mFormatter.FormatCurrency(thePeriodicResult.MaxEquityDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.MaxEquityPctDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), If(includeFixedPct, mFormatter.FormatPercentage(thePeriodicResult.MaxFixedEquityPctDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty), String.Empty, True, True)

        ' The drawdown dates use the same Date.MinValue test as the twelve-month start dates. Each
        ' column's date is checked on its own, so one unset date leaves only its own cell empty.
        col_strdata = If(thePeriodicResult.MaxEquityDrawdownDate > Date.MinValue, mFormatter.Format(thePeriodicResult.MaxEquityDrawdownDate, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        col_pctdata = If(thePeriodicResult.MaxEquityPctDrawdownDate > Date.MinValue, mFormatter.Format(thePeriodicResult.MaxEquityPctDrawdownDate, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        col_fixdata = If(includeFixedPct AndAlso thePeriodicResult.MaxFixedEquityPctDrawdownDate > Date.MinValue, mFormatter.Format(thePeriodicResult.MaxFixedEquityPctDrawdownDate, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_MAXIMUM_DRAWDOWN_DATE, col_strdata, col_pctdata, col_fixdata, String.Empty, False, False)

        ' The average and deviation drawdown rows always fill the fixed-capital column, unlike the
        ' maximum row above.
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(thePeriodicResult.AvgEquityDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AvgEquityPctDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AvgFixedEquityPctDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, True)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.FormatCurrency(thePeriodicResult.StdDevEquityDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevEquityPctDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevFixedEquityPctDrawdown, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, False)

        ' The runup subsection follows the drawdown rows directly under its own title, with no
        ' spacer, and mirrors their layout.
        AddTitleRow(results_table, pmResources.Properties.Resources.STR_REPORT_EQUITY_RUNUP, 7)

        ' The maximum runup respects includeFixedPct in the same way as the maximum drawdown.
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_MAXIMUM, mFormatter.FormatCurrency(thePeriodicResult.MaxEquityRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.MaxEquityPctRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), If(includeFixedPct, mFormatter.FormatPercentage(thePeriodicResult.MaxFixedEquityPctRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty), String.Empty, True, True)


        ' The runup dates follow the same Date.MinValue test, column by column.
        col_strdata = If(thePeriodicResult.MaxEquityRunupDate > Date.MinValue, mFormatter.Format(thePeriodicResult.MaxEquityRunupDate, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        col_pctdata = If(thePeriodicResult.MaxEquityPctRunupDate > Date.MinValue, mFormatter.Format(thePeriodicResult.MaxEquityPctRunupDate, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        col_fixdata = If(includeFixedPct AndAlso thePeriodicResult.MaxFixedEquityPctRunupDate > Date.MinValue, mFormatter.Format(thePeriodicResult.MaxFixedEquityPctRunupDate, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_MAXIMUM_RUNUP_DATE, col_strdata, col_pctdata, col_fixdata, String.Empty, False, False)

        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(thePeriodicResult.AvgEquityRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AvgEquityPctRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.AvgFixedEquityPctRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, True)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.FormatCurrency(thePeriodicResult.StdDevEquityRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevEquityPctRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), mFormatter.FormatPercentage(thePeriodicResult.StdDevFixedEquityPctRunup, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, True, False)

        ' TotalDays is a Double. Convert.ToInt32 rounds it to the nearest whole day, sending
        ' halves to the even neighbour, so 2.5 days gives 2 and 3.5 gives 4. The integer is then
        ' placed into the STR_REPORT_PERIOD_DAYS format string.
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_AVERAGE_TIME_TO_RECOVERY, String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_DAYS, Convert.ToInt32(thePeriodicResult.AverageTimeToRecovery.TotalDays)), String.Empty, String.Empty, String.Empty, False, False)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_AVERAGE_TIME_BETWEEN_EQUITY_PEAKS, String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_DAYS, Convert.ToInt32(thePeriodicResult.AverageTimeBetweenEquityPeaks.TotalDays)), String.Empty, String.Empty, String.Empty, False, False)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_LONGEST_TIME_BETWEEN_EQUITY_PEAKS, String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_DAYS, Convert.ToInt32(thePeriodicResult.LongestTimeBetweenEquityPeaks.TotalDays)), String.Empty, String.Empty, String.Empty, False, False)
        ' The profitable-period rows leave Amount empty and put their value in the Amount (%)
        ' column. Neither flag is set on them.
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_PERCENT_YEARS_PROFITABLE, String.Empty, mFormatter.FormatPercentage(thePeriodicResult.PctYearsProfitable, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, False)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_PERCENT_MONTH_PROFITABLE, String.Empty, mFormatter.FormatPercentage(thePeriodicResult.PctMonthsProfitable, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, False)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_PERCENT_WEEKS_PROFITABLE, String.Empty, mFormatter.FormatPercentage(thePeriodicResult.PctWeeksProfitable, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, False)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_PERCENT_DAYS_PROFITABLE, String.Empty, mFormatter.FormatPercentage(thePeriodicResult.PctDaysProfitable, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, False)
        ' The compounded-return rows also use only the percentage column but set DirectionalColor
        ' True. This matches the other return rows.
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_ANNUAL_RETURN, String.Empty, mFormatter.FormatPercentage(thePeriodicResult.CompoundAnnualReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, True)
        AddDataRow(results_table, pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_MONTHLY_RETURN, String.Empty, mFormatter.FormatPercentage(thePeriodicResult.CompoundMonthlyReturn, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, True)

        ' The finished table is returned to the caller. The method keeps no reference to it.
        Return results_table

    End Function
End Class
