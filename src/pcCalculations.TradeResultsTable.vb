' Turns a list of per-symbol trade statistics into a DataTable for the trade results report, with
' one row per statistic and one column per symbol. MakeTradeResultsTable first lays out a FieldID
' column, a Portfolio Total column filled from the first record, and one column for each remaining
' record, named by its Symbol. Each row then holds a numeric field ID followed by that statistic's
' value, formatted for every record. Most values are copied straight from the records; a few
' ratios are computed here and show 0 or an empty cell when their denominator is zero. Three
' commission rows appear only when the matching asset class is enabled in tsiCustomization, and
' ReFormat turns a double into display text, with resource strings for NaN and infinities.
Imports pmStruct.pmData
Imports pmDataSetProviders
Imports pmReports
Imports pmInterface
Imports pmStruct
Imports pmImportExport.pmExportTypes
Imports pmResources
Partial Public Class pcCalculations

#Region "Form Tables"
    ''' <summary>
    ''' Record 0 feeds the Portfolio Total column and records 1 onward feed one symbol column each,
    ''' so the list order fixes the column order. Symbols must be unique and must not be "FieldID"
    ''' or "Portfolio Total", because DataColumnCollection.Add throws on a duplicate column name.
    ''' With an empty list, no value loop runs and each row carries only its ID.
    ''' </summary>
    Public Function MakeTradeResultsTable(ByRef rawTradeResults As List(Of TradeResultRecord), totalSymbols As Integer) As DataTable

        Dim tb As New DataTable("TradeResults")
        Dim field As Integer
        Dim checkCount As Integer
        Dim data() As Object
        Dim i As Integer
        Dim j As Integer

        Dim numTrades As Integer
        Dim avgGrossProfit As Double
        Dim percentWinningTrades As Double
        Dim percentLosingTrades As Double
        Dim f0 As Double
        Dim avgDrawdown As Double


        ' Column 0 holds the statistic's numeric ID, and rows are added in ascending ID order with
        ' gaps. The three commission rows are optional, so a given ID's row index can shift, and
        ' readers should find rows by FieldID rather than by position.
        tb.Columns.Add("FieldID", GetType(Integer))
        checkCount = rawTradeResults.Count - 1
        ' ReDim gives indices 0 to Count, so there are Count+1 slots: one for FieldID, one for
        ' Portfolio Total, and Count-1 for symbols, matching the columns added below. With 3
        ' records, data has 4 slots for FieldID, Portfolio Total and two symbol columns.
        ReDim data(rawTradeResults.Count)
        j = rawTradeResults.Count - 1

        tb.Columns.Add("Portfolio Total", GetType(String))
        ' Starts at 1 because record 0 is the portfolio total and already has its own column.
        For i = 1 To j
            tb.Columns.Add(rawTradeResults.Item(i).Symbol, GetType(String))
        Next

        ' The same data array is reused for every row. The row takes its values when Rows.Add
        ' runs, so overwriting data for the next row leaves earlier rows unchanged; each loop
        ' rewrites every slot from 1 up so no value carries over.
        data(0) = 2001 ' NetProfit
        field = 1
        ' Slot field = i + 1 throughout, so record i always lands in column i+1, the column
        ' created for it above.
        For i = 0 To j
            ' Total net profit includes the unrealised open-position profit. For example, a closed
            ' net of 1000 plus 250 open gives 1250, while row 2002 shows only the 1000.
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).NetProfit + rawTradeResults(i).OpenPositionProfit, "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2002 'NetProfitClosedTransactions
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).NetProfit, "")
            field = field + 1
        Next
        tb.Rows.Add(data)


        ' Rows 2003 and 2013 both show GrossProfit, and rows 2004 and 2021 both show GrossLoss;
        ' 2021 calls the formatter without the second argument.
        data(0) = 2003 'Total Closed Positions Profits (i.e. gross Profit)
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).GrossProfit, "")
            field = field + 1

        Next
        tb.Rows.Add(data)

        data(0) = 2004 ' Total Closed Positions losses (i.e. gross losses)
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).GrossLoss, "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2005
        field = 1
        For i = 0 To j   ' 2005 Open-Position Profit
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).OpenPositionProfit, "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2006 '2006 numtrades
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).NumTrades)
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' The number of traded symbols has meaning only for the portfolio, so it is written to the
        ' Portfolio Total column only. Every symbol column gets an empty string, which also clears
        ' the previous row's values in those slots.
        data(0) = 2007 ' Number of traded symbols
        field = 1
        For i = 0 To j
            If field = 1 Then
                data(field) = mFormatter.FormatInvariant(rawTradeResults(i).NumSymbolsTraded)
            Else
                data(field) = ""
            End If
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2008 ' average trade net profit 
        field = 1
        For i = 0 To j

            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageTrade, "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2009 ' std Dev Trade Net Profit
        field = 1
        For i = 0 To j

            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).StdDevTrade, "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2010 ' average Trade Net Profit Percent
        field = 1
        For i = 0 To j

            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageTradePercent, "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2011 ' std Dev Trade Net Profit Percent
        field = 1
        For i = 0 To j

            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).StdDevTradePct, "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' Trade-duration rows (2012, 2020, 2028) output the raw tick count of the duration, not a
        ' formatted time span, so any conversion to days or hours is left to whoever reads the
        ' table.
        data(0) = 2012 'average trade time
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageTradeTime.Ticks)

            field = field + 1

        Next
        tb.Rows.Add(data)

        data(0) = 2013 ' Profit
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).GrossProfit, "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2014 ' 'NumWinningTrades ' Number of Winning Positions
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).NumWinningTrades)
            field = field + 1
        Next
        tb.Rows.Add(data)


        ' The average winner is GrossProfit divided by the number of winning trades, for example
        ' 1500 / 3 = 500. With no winners the value is 0 instead of a division by zero.
        data(0) = 2015 'average Winning Position Net Profit
        field = 1
        For i = 0 To j
            If rawTradeResults(i).NumWinningTrades = 0 Then
                avgGrossProfit = 0
            Else
                avgGrossProfit = rawTradeResults(i).GrossProfit / rawTradeResults(i).NumWinningTrades
            End If
            data(field) = mFormatter.FormatInvariant(avgGrossProfit, "")
            field = field + 1
        Next
        tb.Rows.Add(data)


        ' The win rate is written as a fraction, not a percentage. VB's "/" always returns a
        ' Double, so 3 winners of 4 trades gives 0.75, not 0. A record with no trades gets an
        ' empty cell instead of 0.
        data(0) = 2016 '  percent WinningTrades 
        percentWinningTrades = 0
        field = 1
        For i = 0 To j
            percentWinningTrades = 0
            numTrades = rawTradeResults(i).NumTrades
            If numTrades > 0 Then
                percentWinningTrades = (rawTradeResults(i).NumWinningTrades / numTrades)
                data(field) = mFormatter.FormatInvariant(percentWinningTrades, "")
            Else
                data(field) = ""
            End If
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2017 ' Max Number consecutive Winning Positions
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).MaxConsecutiveWinners)

            field = field + 1
        Next
        tb.Rows.Add(data)



        data(0) = 2018 ' Largest Winning Position
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).MaxWin)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2019 'MaxWinPct
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).MaxWinPct)
            field = field + 1
        Next
        tb.Rows.Add(data)


        data(0) = 2020 'average Winning Trade Time
        field = 1
        For i = 0 To j

            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageWinTradeTime.Ticks)

            field = field + 1

        Next
        tb.Rows.Add(data)

        data(0) = 2021 ' 2021 gross Losses
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).GrossLoss)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2022 'Num Losing Trades
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).NumLosingTrades)

            field = field + 1

        Next
        tb.Rows.Add(data)

        ' The average loser mirrors 2015 and reuses avgGrossProfit as scratch space. For example,
        ' a GrossLoss of -1200 over 2 losers gives -600, and no losers gives 0.
        data(0) = 2023 'average Losing Position Net Loss
        field = 1
        For i = 0 To j
            If rawTradeResults(i).NumLosingTrades = 0 Then
                avgGrossProfit = 0
            Else
                avgGrossProfit = rawTradeResults(i).GrossLoss / rawTradeResults(i).NumLosingTrades
            End If
            data(field) = mFormatter.FormatInvariant(avgGrossProfit, "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' The loss rate mirrors 2016: NumLosingTrades / NumTrades as a fraction, or an empty cell
        ' when there are no trades.
        data(0) = 2024 'percent Losing Trades
        percentLosingTrades = 0
        field = 1
        For i = 0 To j
            percentWinningTrades = 0
            numTrades = rawTradeResults(i).NumTrades
            If numTrades > 0 Then
                percentLosingTrades = (rawTradeResults(i).NumLosingTrades / numTrades)
                data(field) = mFormatter.FormatInvariant(percentLosingTrades, "")
            Else
                data(field) = ""
            End If
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2025 'max Consecutive Losers
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(CDbl(rawTradeResults(i).MaxConsecutiveLosers))
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2026 'MaxLoss
        field = 1
        For i = 0 To j
            Debug.Print("2026 Field = " & field)
            data(field) = mFormatter.FormatInvariant(CDbl(rawTradeResults(i).MaxLoss))
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2027 'MaxLossPct
        field = 1
        For i = 0 To j
            Debug.Print("2027 Field = " & field)
            data(field) = mFormatter.FormatInvariant(CDbl(rawTradeResults(i).MaxLossPct))
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2028 'average Lose Trade Time
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageLoseTradeTime.Ticks)
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' The commission rows 2029 to 2031 are included only for the asset classes that
        ' tsiCustomization reports as supported. When a flag is off, its row is missing entirely
        ' rather than present with zeros.
        If tsiCustomization.Instance.FuturesSupported Then
            data(0) = 2029  ' commission paid on futures
            field = 1
            For i = 0 To j
                data(field) = mFormatter.FormatInvariant(CDbl(rawTradeResults(i).CommissionPaidOnFutures), "")
                field = field + 1
            Next
            tb.Rows.Add(data)

        End If

        If tsiCustomization.Instance.ForexSupported Then
            data(0) = 2030  ' commission paid on currencies
            field = 1
            For i = 0 To j
                data(field) = mFormatter.FormatInvariant(CDbl(rawTradeResults(i).CommissionPaidOnCurrencies), "")
                field = field + 1
            Next
            tb.Rows.Add(data)
        End If

        If tsiCustomization.Instance.EquitiesSupported Then
            data(0) = 2031  ' commission paid on equities
            field = 1
            For i = 0 To j
                data(field) = mFormatter.FormatInvariant(CDbl(rawTradeResults(i).CommissionPaidOnEquities), "")
                field = field + 1
            Next
            tb.Rows.Add(data)
        End If

        ' The total commission row is always written, whichever per-asset rows were included.
        data(0) = 2032 'mostly set elsewhere - total commission paid
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(CDbl(rawTradeResults(i).CommissionPaid), "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2036 'MaxTradeRunup
        field = 1
        For i = 0 To j
            Debug.Print("2036 Field = " & field)
            data(field) = mFormatter.FormatInvariant(CDbl(rawTradeResults(i).MaxTradeRunup))
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' An unset DateTime (MinValue) converts to an OLE Automation value of 0, so it shows as an
        ' empty cell. Any other date is written as its OLE Automation number, not as date text.
        ' The same rule applies to rows 2042, 2047 and 2051.
        data(0) = 2037  ' MaxTradeRunup Date
        field = 1
        For i = 0 To j
            Debug.Print("2037 Field = " & field)
            If rawTradeResults.Item(i).MaxTradeRunupDate.ToOADate = 0.0# Then
                data(field) = ""
            Else
                data(field) = mFormatter.FormatInvariant(rawTradeResults.Item(i).MaxTradeRunupDate.ToOADate)
            End If
            field = field + 1
        Next
        tb.Rows.Add(data)


        data(0) = 2038 ' average TradeRunup
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageTradeRunup)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2039 'std Dev TradeRunup
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).StdDevTradeRunup)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2041 'MaxTradeRunupPct
        field = 1
        For i = 0 To j
            Debug.Print("2041 Field = " & field)
            data(field) = mFormatter.FormatInvariant(CDbl(rawTradeResults(i).MaxTradeRunupPct))
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' This date column belongs to the percentage run-up maximum (2041), not to the absolute
        ' one (2036).
        data(0) = 2042  ' MaxTradeRunupPct Date
        field = 1
        For i = 0 To j
            Debug.Print("2042 Field = " & field)
            If rawTradeResults.Item(i).MaxTradeRunupPctDate.ToOADate = 0.0# Then
                data(field) = ""
            Else
                data(field) = mFormatter.FormatInvariant(rawTradeResults.Item(i).MaxTradeRunupPctDate.ToOADate)
            End If
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2043 'average TradeRunupPct
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageTradeRunupPct)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2044  'std Dev TradeRunupPct
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).StdDevTradeRunupPct)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2046 'MaxTradeDrawdown
        field = 1
        For i = 0 To j
            Debug.Print("2046 Field = " & field)
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).MaxTradeDrawdown)
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' Like 2037, a zero OLE Automation value leaves the drawdown date cell empty.
        data(0) = 2047  ' MaxTradeDrawdown Date
        field = 1
        For i = 0 To j
            Debug.Print("2047 Field = " & field)
            If rawTradeResults.Item(i).MaxTradeDrawdownDate.ToOADate = 0.0# Then
                data(field) = ""
            Else
                data(field) = mFormatter.FormatInvariant(rawTradeResults.Item(i).MaxTradeDrawdownDate.ToOADate)
            End If
            field = field + 1
        Next

        tb.Rows.Add(data)
        data(0) = 2048 'average TradeDrawdown
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageTradeDrawdown)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2049 'std Dev TradeDrawdown
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).StdDevTradeDrawdown)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2050 'MaxTradeDrawdownPct
        field = 1
        For i = 0 To j
            Debug.Print("2050 Field = " & field)
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).MaxTradeDrawdownPct)
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' A zero OLE Automation value leaves the percentage drawdown date empty, matching the
        ' other date rows.
        data(0) = 2051 ' MaxTradeDrawdownPct Date
        field = 1
        For i = 0 To j
            Debug.Print("2051 Field = " & field)
            If rawTradeResults.Item(i).MaxTradeDrawdownPctDate.ToOADate = 0.0# Then
                data(field) = ""
            Else
                data(field) = mFormatter.FormatInvariant(rawTradeResults.Item(i).MaxTradeDrawdownPctDate.ToOADate)
            End If
            field = field + 1
        Next
        tb.Rows.Add(data)


        data(0) = 2052 'average TradeDrawdownPct
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageTradeDrawdownPct)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2053  'std Dev TradeDrawdownPct
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).StdDevTradeDrawdownPct)
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' The efficiency rows come in pairs, average then standard deviation, for total, entry and
        ' exit efficiency. Each value is copied straight from the record without calculation.
        data(0) = 2057 'average Total Efficiency
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageTotalEfficiency)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2058 ' Std Dev Total Efficiency 
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).StdDevTotalEfficiency)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2060 'average Entry Efficiency
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageEntryEfficiency)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2061 'STD Dev Entry Efficiency
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).StdDevEntryEfficiency)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2063 ' average Exit Efficiency
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).AverageExitEfficiency)
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2064 'std Dev Exit Efficiency
        field = 1
        For i = 0 To j
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).StdDevExitEfficiency)
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' The profit factor is |GrossProfit / GrossLoss| rounded to 2 places. Abs makes the sign
        ' of GrossLoss irrelevant: 3000 and -1200 give 2.5, and a zero GrossLoss gives 0 instead
        ' of infinity.
        data(0) = 2065 'Profit Factor (Gross Profit/Gross Loss)
        field = 1
        For i = 0 To j
            f0 = 0.0
            If rawTradeResults(i).GrossLoss <> 0.0 Then
                f0 = System.Math.Abs(rawTradeResults(i).GrossProfit / rawTradeResults(i).GrossLoss)
            End If
            data(field) = mFormatter.FormatInvariant(System.Math.Round(f0, 2), "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' This row compares the average win with the average loss, (GP/NW) / (GL/NL), rearranged
        ' as GP*NL / (GL*NW) so that only one division is needed.
        data(0) = 2066 'AvgWin/AvgLoss
        field = 1
        For i = 0 To j
            f0 = 0.0
            ' The product is zero when there are no winners or no gross loss, and both cases would
            ' make the denominator zero, so the ratio stays 0. With no losers but a nonzero
            ' GrossLoss, the numerator is 0 and the result is 0 as well.
            If rawTradeResults(i).NumWinningTrades * rawTradeResults(i).GrossLoss <> 0.0 Then
                ' Worked example: GP 3000, NW 3, GL -1200, NL 2 gives 6000 / -3600 = -1.6667, and
                ' Abs makes it 1.6667. The value is formatted to 4 places and parsed back with
                ' CDbl, and the next line rounds it to 1.67.
                f0 = CDbl(mFormatter.Format(System.Math.Abs((rawTradeResults(i).GrossProfit * rawTradeResults(i).NumLosingTrades) / (rawTradeResults(i).GrossLoss * rawTradeResults(i).NumWinningTrades)), 4))
            End If
            data(field) = mFormatter.FormatInvariant(System.Math.Round((f0), 2), "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2067 'Net Profit / MaxLoss
        f0 = 0.0
        field = 1
        For i = 0 To j
            ' Abs keeps the ratio positive, as in 2065 and 2068, whatever sign MaxLoss carries.
            ' A zero MaxLoss shows 0.
            If rawTradeResults(i).MaxLoss = 0.0 Then
                f0 = 0.0
            Else
                ' For example, a NetProfit of 1800 with a MaxLoss of -600 gives 3.0.
                f0 = System.Math.Abs(rawTradeResults(i).NetProfit / rawTradeResults(i).MaxLoss)
            End If
            data(field) = mFormatter.FormatInvariant(System.Math.Round(f0, 2), "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' avgDrawdown holds a ratio here, not an average. NetProfit / MaxTradeDrawdown is taken as
        ' an absolute value and rounded to 2 places, so 1800 over -450 gives 4.0, and a zero
        ' drawdown gives 0.
        avgDrawdown = 0.0
        data(0) = 2068 ' NetProfit/MaxTradeDrawdown
        field = 1
        For i = 0 To j
            If rawTradeResults(i).MaxTradeDrawdown = 0.0 Then
                avgDrawdown = 0.0
            Else
                avgDrawdown = System.Math.Abs(rawTradeResults(i).NetProfit / rawTradeResults(i).MaxTradeDrawdown)
            End If
            data(field) = mFormatter.FormatInvariant(System.Math.Round(avgDrawdown, 2), "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' 2070  report Significance tScore
        data(0) = 2070
        field = 1
        ' The tScore is written as computed, including any NaN or Double.MinValue the record
        ' holds; row 2071 checks for those values.
        For i = 0 To j    ' 2070 tScore
            data(field) = mFormatter.FormatInvariant(rawTradeResults(i).tScore, "")
            field = field + 1
        Next
        tb.Rows.Add(data)

        data(0) = 2071 '  Significance '
        field = 1
        For i = 0 To j
            ' The Yes/No flag is shown only when the tScore is usable, meaning it is neither
            ' Double.MinValue nor NaN. Both comparisons are always evaluated because "And" does
            ' not short-circuit, which is harmless here.
            If (rawTradeResults(i).tScore <> Double.MinValue) And (Not Double.IsNaN(rawTradeResults(i).tScore)) Then
                data(field) = IIf(rawTradeResults(i).Significance, pmResources.Properties.Resources.STR_YES, pmResources.Properties.Resources.STR_NO)
            Else
                ' The single space differs from the empty string used for missing values in other
                ' rows, so a check for "" will not match this cell.
                data(field) = " "
            End If
            field = field + 1
        Next
        tb.Rows.Add(data)

        ' The table has no primary key, and its rows are in the insertion order above.
        Return tb

    End Function

    ''' <summary>
    ''' dv returns the numeric value only when v is finite and is reset to 0 for NaN or infinity, so
    ''' a caller can tell real zeros from placeholders only by also checking the returned text.
    ''' strFormat is passed ByRef but never changed.
    ''' </summary>
    Private Function ReFormat(v As Double, ByRef strFormat As String, Optional ByRef dv As Double = 0) As String
        Dim s As String

        ' dv is reset first, so a value left over from an earlier call is never returned for a NaN
        ' or infinite input.
        dv = 0

        ' NaN is tested first because it satisfies neither infinity test, and it shows the
        ' not-available resource string.
        If (Double.IsNaN(v)) Then
            s = pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
        ElseIf Double.IsNegativeInfinity(v) Then
            ' Negative infinity reuses the infinity resource with a leading minus sign instead of
            ' needing a separate resource.
            s = "-" & pmResources.Properties.Resources.STR_INFINITY
        ElseIf Double.IsPositiveInfinity(v) Then
            s = pmResources.Properties.Resources.STR_INFINITY
        Else
            dv = v
            ' Only finite values reach VB's Format, which applies strFormat using the current
            ' culture's separators.
            s = Format(v, strFormat)
        End If

        Return s

    End Function
#End Region

End Class 'pcCalculations
