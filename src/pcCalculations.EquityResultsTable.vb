' Flattens one period's equity statistics into a DataTable keyed by integer field IDs, one row per
' metric with an amount, a percentage and a fixed-percentage cell. MakeEquityResultsTable appends
' every row through AddDataRow in a fixed ID order and returns a new table on each call. The
' chosen Sharpe period decides which Sharpe, K-ratio and RRR rows appear. The includeFixedPct flag
' decides whether several fixed cells carry data or a NaN or Date.MinValue placeholder.
Partial Public Class pcCalculations

#Region "Sensitivity Analyzer"
#Region "Results Table Aggregation"
    ''' <summary>
    ''' The row count varies. Row 3004 is always added, 3005-3006 only with Annual, and 3010-3012,
    ''' 3016-3018 or 3022-3024 only with Monthly, Weekly or Daily. With Monthly the rows begin 3002,
    ''' 3003, 3004, 3008, so 3008 is the fourth row, while with Annual it is the sixth. Find rows by
    ''' FieldID, not by position.
    ''' </summary>
    Public Function MakeEquityResultsTable(ByVal thePeriodicResult As pmStruct.pmData.PeriodResult, ByVal includeFixedPct As Boolean, ByVal theSharpePeriod As pmStruct.Data.PeriodType) As DataTable

        'Create result table
        Dim resultsTable As DataTable = New DataTable("EquityResults")
        'Create columns
        resultsTable.Columns.Add("FieldID", GetType(Integer))
        ' All three value columns are typed String although AddDataRow is handed Double and Date
        ' values, so consumers that need numbers must parse the text back.
        resultsTable.Columns.Add("Amount", GetType(String))
        resultsTable.Columns.Add("Pct", GetType(String))
        resultsTable.Columns.Add("PctFixedCap", GetType(String))

        'Add data to table
        '   Avg annual return
        AddDataRow(resultsTable, 3002, thePeriodicResult.AverageAnnualReturn, thePeriodicResult.AverageAnnualReturnPct, thePeriodicResult.AverageAnnualFixedReturnPct)
        '   Standard deviation annual return
        AddDataRow(resultsTable, 3003, thePeriodicResult.StdDevAnnualReturn, thePeriodicResult.StdDevAnnualReturnPct, thePeriodicResult.StdDevAnnualFixedReturnPct)
        '   Sharpe Ratio
        AddDataRow(resultsTable, 3004, thePeriodicResult.AnnualizedSharpeRatio, 0.0, 0.0)
        ' The annualized Sharpe row above is written for every period, so with Annual only the
        ' K-ratio and RRR rows are added here and the Sharpe figure appears just once, as 3004.
        If theSharpePeriod = pmStruct.Data.PeriodType.Annual Then
            AddDataRow(resultsTable, 3005, thePeriodicResult.KRatio, 0.0, 0.0)
            AddDataRow(resultsTable, 3006, thePeriodicResult.RRR, 0.0, 0.0)
        End If

        '   Avg monthly return
        AddDataRow(resultsTable, 3008, thePeriodicResult.AverageMonthlyReturn, thePeriodicResult.AverageMonthlyReturnPct, thePeriodicResult.AverageMonthlyFixedReturnPct)
        '   Standard deviation monthly return
        AddDataRow(resultsTable, 3009, thePeriodicResult.StdDevMonthlyReturn, thePeriodicResult.StdDevMonthlyReturnPct, thePeriodicResult.StdDevMonthlyFixedReturnPct)
        '   Sharpe Ratio
        If theSharpePeriod = pmStruct.Data.PeriodType.Monthly Then
            ' The same KRatio and RRR properties feed every period block; only the field ID
            ' changes, so the ID shows which Sharpe period was selected.
            AddDataRow(resultsTable, 3010, thePeriodicResult.SharpeRatio, 0.0, 0.0)
            AddDataRow(resultsTable, 3011, thePeriodicResult.KRatio, 0.0, 0.0)
            AddDataRow(resultsTable, 3012, thePeriodicResult.RRR, 0.0, 0.0)
        End If
        '   Avg Weekly return
        AddDataRow(resultsTable, 3014, thePeriodicResult.AverageWeeklyReturn, thePeriodicResult.AverageWeeklyReturnPct, thePeriodicResult.AverageWeeklyFixedReturnPct)
        '   Standard deviation Weekly return
        AddDataRow(resultsTable, 3015, thePeriodicResult.StdDevWeeklyReturn, thePeriodicResult.StdDevWeeklyReturnPct, thePeriodicResult.StdDevWeeklyFixedReturnPct)
        '   Sharpe Ratio
        If theSharpePeriod = pmStruct.Data.PeriodType.Weekly Then
            AddDataRow(resultsTable, 3016, thePeriodicResult.SharpeRatio, 0.0, 0.0)
            AddDataRow(resultsTable, 3017, thePeriodicResult.KRatio, 0.0, 0.0)
            AddDataRow(resultsTable, 3018, thePeriodicResult.RRR, 0.0, 0.0)
        End If
        '   Avg Daily return
        AddDataRow(resultsTable, 3020, thePeriodicResult.AverageDailyReturn, thePeriodicResult.AverageDailyReturnPct, thePeriodicResult.AverageDailyFixedReturnPct)
        '   Standard deviation Daily return
        AddDataRow(resultsTable, 3021, thePeriodicResult.StdDevDailyReturn, thePeriodicResult.StdDevDailyReturnPct, thePeriodicResult.StdDevDailyFixedReturnPct)
        '   Sharpe Ratio
        If theSharpePeriod = pmStruct.Data.PeriodType.Daily Then
            AddDataRow(resultsTable, 3022, thePeriodicResult.SharpeRatio, 0.0, 0.0)
            AddDataRow(resultsTable, 3023, thePeriodicResult.KRatio, 0.0, 0.0)
            AddDataRow(resultsTable, 3024, thePeriodicResult.RRR, 0.0, 0.0)
        End If

        'Best 12 month return
        If thePeriodicResult.BestTwelveMonthReturnStart > Date.MinValue Then
            ' Only the amount start date gates this branch, and the Pct start is passed through as
            ' it is. The fixed start is kept only when includeFixedPct is set and it is itself
            ' later than Date.MinValue; otherwise that cell gets Date.MinValue.
            AddDataRow(resultsTable, 3025, thePeriodicResult.BestTwelveMonthReturnStart, thePeriodicResult.BestTwelveMonthReturnPctStart, If(includeFixedPct AndAlso thePeriodicResult.BestTwelveMonthFixedReturnPctStart > Date.MinValue, thePeriodicResult.BestTwelveMonthFixedReturnPctStart, Date.MinValue))
            ' NaN fills the fixed cell when includeFixedPct is False, matching the Date.MinValue
            ' placeholder in the start-date row.
            AddDataRow(resultsTable, 3026, thePeriodicResult.BestTwelveMonthReturn, thePeriodicResult.BestTwelveMonthReturnPct, If(includeFixedPct, thePeriodicResult.BestTwelveMonthFixedReturnPct, Double.NaN))
        Else
            ' Without a best window, rows 3025 and 3026 are still written with placeholders in
            ' every value cell, so lookups by those IDs still find a row.
            AddDataRow(resultsTable, 3025, Date.MinValue, Date.MinValue, Date.MinValue)
            AddDataRow(resultsTable, 3026, Double.NaN, Double.NaN, Double.NaN)
        End If

        'Worst 12 month return
        If thePeriodicResult.WorstTwelveMonthReturnStart > Date.MinValue Then
            ' The gating is the same as for the best window: the amount start date decides whether
            ' real data is written, and the fixed start falls back to Date.MinValue when excluded
            ' or unset.
            AddDataRow(resultsTable, 3027, thePeriodicResult.WorstTwelveMonthReturnStart, thePeriodicResult.WorstTwelveMonthReturnPctStart, If(includeFixedPct AndAlso thePeriodicResult.WorstTwelveMonthFixedReturnPctStart > Date.MinValue, thePeriodicResult.WorstTwelveMonthFixedReturnPctStart, Date.MinValue))
            AddDataRow(resultsTable, 3028, thePeriodicResult.WorstTwelveMonthReturn, thePeriodicResult.WorstTwelveMonthReturnPct, If(includeFixedPct, thePeriodicResult.WorstTwelveMonthFixedReturnPct, Double.NaN))
        Else
            ' These placeholder rows keep 3027 and 3028 in the table even when no worst window
            ' exists.
            AddDataRow(resultsTable, 3027, Date.MinValue, Date.MinValue, Date.MinValue)
            AddDataRow(resultsTable, 3028, Double.NaN, Double.NaN, Double.NaN)
        End If

        'Max Equity Drawdown
        AddDataRow(resultsTable, 3031, thePeriodicResult.MaxEquityDrawdown, thePeriodicResult.MaxEquityPctDrawdown, If(includeFixedPct, thePeriodicResult.MaxFixedEquityPctDrawdown, Double.NaN))
        'Max Drawdown Dates
        AddDataRow(resultsTable, 3032, thePeriodicResult.MaxEquityDrawdownDate, thePeriodicResult.MaxEquityPctDrawdownDate, If(includeFixedPct AndAlso thePeriodicResult.MaxFixedEquityPctDrawdownDate > Date.MinValue, thePeriodicResult.MaxFixedEquityPctDrawdownDate, Date.MinValue))
        'Avg Equity Drawdown
        AddDataRow(resultsTable, 3033, thePeriodicResult.AvgEquityDrawdown, thePeriodicResult.AvgEquityPctDrawdown, thePeriodicResult.AvgFixedEquityPctDrawdown)
        'StdDev Equity Drawdown
        AddDataRow(resultsTable, 3034, thePeriodicResult.StdDevEquityDrawdown, thePeriodicResult.StdDevEquityPctDrawdown, thePeriodicResult.StdDevFixedEquityPctDrawdown)

        'Max Equity Runup
        AddDataRow(resultsTable, 3036, thePeriodicResult.MaxEquityRunup, thePeriodicResult.MaxEquityPctRunup, If(includeFixedPct, thePeriodicResult.MaxFixedEquityPctRunup, Double.NaN))
        'Max Runup Dates
        AddDataRow(resultsTable, 3037, thePeriodicResult.MaxEquityRunupDate, thePeriodicResult.MaxEquityPctRunupDate, If(includeFixedPct AndAlso thePeriodicResult.MaxFixedEquityPctRunupDate > Date.MinValue, thePeriodicResult.MaxFixedEquityPctRunupDate, Date.MinValue))
        'Avg Equity Runup
        AddDataRow(resultsTable, 3038, thePeriodicResult.AvgEquityRunup, thePeriodicResult.AvgEquityPctRunup, thePeriodicResult.AvgFixedEquityPctRunup)
        'StdDev Equity Runup
        AddDataRow(resultsTable, 3039, thePeriodicResult.StdDevEquityRunup, thePeriodicResult.StdDevEquityPctRunup, thePeriodicResult.StdDevFixedEquityPctRunup)

        'Average days to recover 
        AddDataRow(resultsTable, 3040, thePeriodicResult.AverageTimeToRecovery.TotalDays, 0.0, 0.0)

        'Average time between peaks
        AddDataRow(resultsTable, 3041, thePeriodicResult.AverageTimeBetweenEquityPeaks.TotalDays, 0.0, 0.0)
        'Longest time between peaks
        AddDataRow(resultsTable, 3042, thePeriodicResult.LongestTimeBetweenEquityPeaks.TotalDays, 0.0, 0.0)

        'Pct years profitable
        AddDataRow(resultsTable, 3043, thePeriodicResult.PctYearsProfitable, 0.0, 0.0)
        'Pct months profitable
        AddDataRow(resultsTable, 3044, thePeriodicResult.PctMonthsProfitable, 0.0, 0.0)
        'Pct weeks profitable
        AddDataRow(resultsTable, 3045, thePeriodicResult.PctWeeksProfitable, 0.0, 0.0)
        'Pct days profitable
        AddDataRow(resultsTable, 3046, thePeriodicResult.PctDaysProfitable, 0.0, 0.0)

        'Annual Compound return
        AddDataRow(resultsTable, 3047, thePeriodicResult.CompoundAnnualReturn, 0.0, 0.0)
        'Monthly Compound return
        AddDataRow(resultsTable, 3048, thePeriodicResult.CompoundMonthlyReturn, 0.0, 0.0)

        ' Among the rows added after the 12-month block, the drawdown and runup average and
        ' standard deviation rows pass the fixed figures whatever includeFixedPct is. The day
        ' counts come from TimeSpan.TotalDays and can be fractional, so 36 hours becomes 1.5.
        Return resultsTable

    End Function


#End Region
#End Region

End Class
