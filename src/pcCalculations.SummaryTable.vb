' Flattens one trade result and one period result into a two-column summary DataTable that pairs
' integer field codes with text values. MakeSummaryTable reads only its three arguments and the
' mFormatter member, and it does not depend on the other helpers here. GetTimeElapsedString turns
' a TimeSpan into a localized string in days, hours or minutes. TableOfSignificance keeps three
' tables of threshold values indexed by degrees of freedom and compares a value against the one
' chosen by an alpha level. trPositionConversion groups the money figures of one position.
Imports pmStruct.Data
Imports pmStruct.pmData
Imports pmResources

Partial Public Class pcCalculations


    ''' <summary>
    ''' Rows are appended in a fixed order, and the order of statements is the order of rows. The
    ''' three ByRef arguments are only read and are never reassigned. Only the compound/average
    ''' return and percent-profitable reads of periodRslt are wrapped in Try blocks. An exception
    ''' from tradeRslt, from the Sharpe, K or RRR reads, or from mFormatter leaves the method, and
    ''' no table is returned.
    ''' </summary>
    Public Function MakeSummaryTable(ByRef tradeRslt As TradeResultRecord, ByRef periodRslt As PeriodResult, ByRef strSharpRatioPeroid As pmStruct.Data.PeriodType) As DataTable
        Dim tblRslt As New DataTable("Summary")
        Dim dblValue As Double = 0
        ' Both columns are set before any row is created. Value is typed String so that counts,
        ' ratios and money amounts share one column. Each metric is converted to text as it is
        ' stored, never kept as a number.
        tblRslt.Columns.Add("FieldID", GetType(Integer))
        tblRslt.Columns.Add("Value", GetType(String))

        Dim ro As DataRow

        '// Sharpe Peridod //////////////////////
        ro = tblRslt.NewRow
        ' Field 1 stands apart from the 1000-series metric codes. It stores the period's AsNumeric
        ' value through ToString rather than through mFormatter, so its text form follows a
        ' different path from every other row.
        ro("FieldID") = 1
        ro("Value") = strSharpRatioPeroid.AsNumeric().ToString
        tblRslt.Rows.Add(ro)

        '// Net profit with openPnL /////////////
        ro = tblRslt.NewRow
        ' Field 1000 is the sum of realized and open profit. For example, NetProfit 1500 and
        ' OpenPositionProfit -200 give 1300.
        ro("FieldID") = 1000
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.NetProfit + tradeRslt.OpenPositionProfit, "")
        tblRslt.Rows.Add(ro)

        '// NetProfit /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1001
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.NetProfit, "")
        tblRslt.Rows.Add(ro)

        '// GrossProfit /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1002
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.GrossProfit, "")
        tblRslt.Rows.Add(ro)

        '// GrossLoss /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1003
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.GrossLoss, "")
        tblRslt.Rows.Add(ro)

        '// OpenPositionProfit /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1004
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.OpenPositionProfit, "")
        tblRslt.Rows.Add(ro)

        '// NumTrades /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1005
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.NumTrades, "")
        tblRslt.Rows.Add(ro)

        '// NumWinningTrades /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1006
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.NumWinningTrades, "")
        tblRslt.Rows.Add(ro)

        '// NumLosingTrades /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1007
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.NumLosingTrades, "")
        tblRslt.Rows.Add(ro)

        '// PercentProfitable /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1008
        ' The ratio is stored as a fraction, not multiplied by 100. With zero trades the guard
        ' keeps the default 0 instead of dividing by zero. VB's / operator yields a Double even
        ' for integer counts, so 7 winners out of 20 trades gives 0.35, not 0.
        Dim dblPercent As Double = 0
        If tradeRslt.NumTrades <> 0 Then
            dblPercent = tradeRslt.NumWinningTrades / tradeRslt.NumTrades
        End If
        ro("Value") = mFormatter.FormatInvariant(dblPercent, "")
        tblRslt.Rows.Add(ro)

        '// AverageTrade /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1009
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.AverageTrade, "")
        tblRslt.Rows.Add(ro)

        '// AverageTradePercent /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1010
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.AverageTradePercent, "")
        tblRslt.Rows.Add(ro)

        '// StdDevTrade /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1011
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.StdDevTrade, "")
        tblRslt.Rows.Add(ro)

        '// StdDevTradePct /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1012
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.StdDevTradePct, "")
        tblRslt.Rows.Add(ro)

        '// MaxWin /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1013
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.MaxWin, "")
        tblRslt.Rows.Add(ro)

        '// MaxLoss /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1014
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.MaxLoss, "")
        tblRslt.Rows.Add(ro)

        '// Profit factor /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1015
        ro("Value") = mFormatter.FormatInvariant(tradeRslt.ProfitFactor, "")
        tblRslt.Rows.Add(ro)

        '// Payoff Ratio /////////////////////////
        ro = tblRslt.NewRow
        ' The payoff is average win over average loss, rearranged as
        ' GrossProfit*NumLosingTrades/(NumWinningTrades*GrossLoss) so that only one division is
        ' needed. With no winners or a zero gross loss the product is 0, and the default 0 is
        ' kept. Math.Abs makes the result non-negative whatever sign GrossLoss carries. For
        ' example, 3000 profit over 6 wins and -1200 loss over 4 losses gives 12000/-7200, and the
        ' stored value is about 1.667.
        Dim dblPayoff As Double = 0
        If tradeRslt.NumWinningTrades * tradeRslt.GrossLoss <> 0 Then
            dblPayoff = Math.Abs(tradeRslt.GrossProfit * tradeRslt.NumLosingTrades / (tradeRslt.NumWinningTrades * tradeRslt.GrossLoss))
        End If
        ro("FieldID") = 1016
        ro("Value") = mFormatter.FormatInvariant(dblPayoff, "")
        tblRslt.Rows.Add(ro)

        '// Sharpe Ratio /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1017
        ' Fields 1017 to 1019 read periodRslt with no Try around them. An exception from any of
        ' these three reads propagates to the caller, unlike fields 1020 to 1028.
        ro("Value") = mFormatter.FormatInvariant(periodRslt.SharpeRatio, "")
        tblRslt.Rows.Add(ro)

        '// K Ratio /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1018
        ro("Value") = mFormatter.FormatInvariant(periodRslt.KRatio, "")
        tblRslt.Rows.Add(ro)

        '// RRR Ratio /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1019
        ro("Value") = mFormatter.FormatInvariant(periodRslt.RRR, "")
        tblRslt.Rows.Add(ro)

        '// Compound Annual Return /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1020
        ' From here on, each period figure is read inside its own Try. A read that throws is
        ' recorded as 0 and the table is still completed. dblValue is shared by all these rows.
        ' Resetting it in the Catch keeps a failed read from reusing the previous row's figure.
        Try
            dblValue = periodRslt.CompoundAnnualReturn
        Catch ex As Exception
            dblValue = 0
        End Try
        ro("Value") = mFormatter.FormatInvariant(dblValue, "")
        tblRslt.Rows.Add(ro)

        '// Compound Montly Return /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1021
        Try
            dblValue = periodRslt.CompoundMonthlyReturn
        Catch ex As Exception
            dblValue = 0
        End Try
        ro("Value") = mFormatter.FormatInvariant(dblValue, "")
        tblRslt.Rows.Add(ro)

        '// Average Annual Return /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1022
        Try
            dblValue = periodRslt.AverageAnnualReturn
        Catch ex As Exception
            dblValue = 0
        End Try
        ro("Value") = mFormatter.FormatInvariant(dblValue, "")
        tblRslt.Rows.Add(ro)

        '// Average Annual Return PCT /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1023
        Try
            dblValue = periodRslt.AverageAnnualReturnPct
        Catch ex As Exception
            dblValue = 0
        End Try
        ro("Value") = mFormatter.FormatInvariant(dblValue, "")
        tblRslt.Rows.Add(ro)

        '// Average Montly Return /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1024
        Try
            dblValue = periodRslt.AverageMonthlyReturn
        Catch ex As Exception
            dblValue = 0
        End Try
        ro("Value") = mFormatter.FormatInvariant(dblValue, "")
        tblRslt.Rows.Add(ro)

        '// Average Montly Return PCT /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1025
        Try
            dblValue = periodRslt.AverageMonthlyReturnPct
        Catch ex As Exception
            dblValue = 0
        End Try
        ro("Value") = mFormatter.FormatInvariant(dblValue, "")
        tblRslt.Rows.Add(ro)

        '// PctDaysProfitable /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1026
        Try
            dblValue = periodRslt.PctDaysProfitable
        Catch ex As Exception
            dblValue = 0
        End Try
        ro("Value") = mFormatter.FormatInvariant(dblValue, "")
        tblRslt.Rows.Add(ro)

        '// Pct months profitable /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1027
        Try
            dblValue = periodRslt.PctMonthsProfitable
        Catch ex As Exception
            dblValue = 0
        End Try
        ro("Value") = mFormatter.FormatInvariant(dblValue, "")
        tblRslt.Rows.Add(ro)

        '// Pct years profitable /////////////////////////
        ro = tblRslt.NewRow
        ro("FieldID") = 1028
        Try
            dblValue = periodRslt.PctYearsProfitable
        Catch ex As Exception
            dblValue = 0
        End Try
        ro("Value") = mFormatter.FormatInvariant(dblValue, "")
        tblRslt.Rows.Add(ro)

        ' No row is conditional, so a completed table always has 30 rows: field 1, then fields
        ' 1000 through 1028.
        Return tblRslt
    End Function


#Region " Private Functions with Formatting "

    ''' <summary>
    ''' The unit is picked from the largest non-zero whole component, but the value passed in is the
    ''' fractional total in that unit. Any exception during formatting is logged, and an empty
    ''' string is returned instead of being raised.
    ''' </summary>
    Private Shared Function GetTimeElapsedString(ByVal ts As TimeSpan) As String
        Dim strResult As String = String.Empty

        Try
            ' For example, 1 day 6 hours has Days = 1 and prints TotalDays 1.25. Then 3 hours 30
            ' minutes has Days = 0 and Hours = 3 and prints TotalHours 3.5. Then 45 seconds falls
            ' through to minutes as 0.75. A negative span has no positive component and always
            ' takes the minutes branch.
            If ts.Days > 0 Then
                strResult = String.Format(Properties.Resources.STR_TIME_INTERVAL_DAYS, ts.TotalDays)
            ElseIf ts.Hours > 0 Then
                strResult = String.Format(Properties.Resources.STR_TIME_INTERVAL_HOURS, ts.TotalHours)
            Else
                strResult = String.Format(Properties.Resources.STR_TIME_INTERVAL_MINUTES, ts.TotalMinutes)
            End If
        Catch ex As Exception
            ' Only the exception message is logged. Callers get an empty string and cannot tell a
            ' failure apart from a successful result.
            pmError.PexErrorLog.Write("Error in GetTimeElapsedString: " & ex.Message)
            strResult = String.Empty
        End Try

        Return strResult

    End Function

#End Region

    ''' <summary>
    ''' The tables are filled once, in the constructor, and then only read. Each isSignificant call
    ''' is an array lookup and one comparison, with no further computation.
    ''' </summary>
    Public Class TableOfSignificance
        ''' <summary>
        ''' Each array is declared with upper bound 101, giving slots 0 to 101. Slot 0 is never
        ''' assigned and stays Nothing. The elements are typed Object, so lookups must convert with
        ''' CDbl.
        ''' </summary>
        Private prob_1(101) As Object
        Private prob_05(101) As Object
        Private prob_01(101) As Object

        Sub New()

            ' Slots 1 to 100 hold one value per degree of freedom. In each table the values shrink
            ' or stay equal as the index rises, for example 3.078 at 1 down to 1.29 at 100 here.
            prob_1(1) = 3.078
            prob_1(2) = 1.886
            prob_1(3) = 1.638
            prob_1(4) = 1.533
            prob_1(5) = 1.476
            prob_1(6) = 1.44
            prob_1(7) = 1.415
            prob_1(8) = 1.397
            prob_1(9) = 1.383
            prob_1(10) = 1.372
            prob_1(11) = 1.363
            prob_1(12) = 1.356
            prob_1(13) = 1.35
            prob_1(14) = 1.345
            prob_1(15) = 1.341
            prob_1(16) = 1.337
            prob_1(17) = 1.333
            prob_1(18) = 1.33
            prob_1(19) = 1.328
            prob_1(20) = 1.325
            prob_1(21) = 1.323
            prob_1(22) = 1.321
            prob_1(23) = 1.319
            prob_1(24) = 1.318
            prob_1(25) = 1.316
            prob_1(26) = 1.315
            prob_1(27) = 1.314
            prob_1(28) = 1.313
            prob_1(29) = 1.311
            prob_1(30) = 1.31
            prob_1(31) = 1.309
            prob_1(32) = 1.309
            prob_1(33) = 1.308
            prob_1(34) = 1.307
            prob_1(35) = 1.306
            prob_1(36) = 1.306
            prob_1(37) = 1.305
            prob_1(38) = 1.304
            prob_1(39) = 1.304
            prob_1(40) = 1.303
            prob_1(41) = 1.303
            prob_1(42) = 1.302
            prob_1(43) = 1.302
            prob_1(44) = 1.301
            prob_1(45) = 1.301
            prob_1(46) = 1.3
            prob_1(47) = 1.3
            prob_1(48) = 1.299
            prob_1(49) = 1.299
            prob_1(50) = 1.299
            prob_1(51) = 1.298
            prob_1(52) = 1.298
            prob_1(53) = 1.298
            prob_1(54) = 1.297
            prob_1(55) = 1.297
            prob_1(56) = 1.297
            prob_1(57) = 1.297
            prob_1(58) = 1.296
            prob_1(59) = 1.296
            prob_1(60) = 1.296
            prob_1(61) = 1.296
            prob_1(62) = 1.295
            prob_1(63) = 1.295
            prob_1(64) = 1.295
            prob_1(65) = 1.295
            prob_1(66) = 1.295
            prob_1(67) = 1.294
            prob_1(68) = 1.294
            prob_1(69) = 1.294
            prob_1(70) = 1.294
            prob_1(71) = 1.294
            prob_1(72) = 1.293
            prob_1(73) = 1.293
            prob_1(74) = 1.293
            prob_1(75) = 1.293
            prob_1(76) = 1.293
            prob_1(77) = 1.293
            prob_1(78) = 1.292
            prob_1(79) = 1.292
            prob_1(80) = 1.292
            prob_1(81) = 1.292
            prob_1(82) = 1.292
            prob_1(83) = 1.292
            prob_1(84) = 1.292
            prob_1(85) = 1.292
            prob_1(86) = 1.291
            prob_1(87) = 1.291
            prob_1(88) = 1.291
            prob_1(89) = 1.291
            prob_1(90) = 1.291
            prob_1(91) = 1.291
            prob_1(92) = 1.291
            prob_1(93) = 1.291
            prob_1(94) = 1.291
            prob_1(95) = 1.291
            prob_1(96) = 1.29
            prob_1(97) = 1.29
            prob_1(98) = 1.29
            prob_1(99) = 1.29
            prob_1(100) = 1.29
            ' Slot 101 is lower than slot 100 in every table. isSignificant sends every df above
            ' 101 to this slot, so it also serves all larger sample sizes.
            prob_1(101) = 1.282

            prob_05(1) = 6.314
            prob_05(2) = 2.92
            prob_05(3) = 2.353
            prob_05(4) = 2.132
            prob_05(5) = 2.015
            prob_05(6) = 1.943
            prob_05(7) = 1.895
            prob_05(8) = 1.86
            prob_05(9) = 1.833
            prob_05(10) = 1.812
            prob_05(11) = 1.796
            prob_05(12) = 1.782
            prob_05(13) = 1.771
            prob_05(14) = 1.761
            prob_05(15) = 1.753
            prob_05(16) = 1.746
            prob_05(17) = 1.74
            prob_05(18) = 1.734
            prob_05(19) = 1.729
            prob_05(20) = 1.725
            prob_05(21) = 1.721
            prob_05(22) = 1.717
            prob_05(23) = 1.714
            prob_05(24) = 1.711
            prob_05(25) = 1.708
            prob_05(26) = 1.706
            prob_05(27) = 1.703
            prob_05(28) = 1.701
            prob_05(29) = 1.699
            prob_05(30) = 1.697
            prob_05(31) = 1.696
            prob_05(32) = 1.694
            prob_05(33) = 1.692
            prob_05(34) = 1.691
            prob_05(35) = 1.69
            prob_05(36) = 1.688
            prob_05(37) = 1.687
            prob_05(38) = 1.686
            prob_05(39) = 1.685
            prob_05(40) = 1.684
            prob_05(41) = 1.683
            prob_05(42) = 1.682
            prob_05(43) = 1.681
            prob_05(44) = 1.68
            prob_05(45) = 1.679
            prob_05(46) = 1.679
            prob_05(47) = 1.678
            prob_05(48) = 1.677
            prob_05(49) = 1.677
            prob_05(50) = 1.676
            prob_05(51) = 1.675
            prob_05(52) = 1.675
            prob_05(53) = 1.674
            prob_05(54) = 1.674
            prob_05(55) = 1.673
            prob_05(56) = 1.673
            prob_05(57) = 1.672
            prob_05(58) = 1.672
            prob_05(59) = 1.671
            prob_05(60) = 1.671
            prob_05(61) = 1.67
            prob_05(62) = 1.67
            prob_05(63) = 1.669
            prob_05(64) = 1.669
            prob_05(65) = 1.669
            prob_05(66) = 1.668
            prob_05(67) = 1.668
            prob_05(68) = 1.668
            prob_05(69) = 1.667
            prob_05(70) = 1.667
            prob_05(71) = 1.667
            prob_05(72) = 1.666
            prob_05(73) = 1.666
            prob_05(74) = 1.666
            prob_05(75) = 1.665
            prob_05(76) = 1.665
            prob_05(77) = 1.665
            prob_05(78) = 1.665
            prob_05(79) = 1.664
            prob_05(80) = 1.664
            prob_05(81) = 1.664
            prob_05(82) = 1.664
            prob_05(83) = 1.663
            prob_05(84) = 1.663
            prob_05(85) = 1.663
            prob_05(86) = 1.663
            prob_05(87) = 1.663
            prob_05(88) = 1.662
            prob_05(89) = 1.662
            prob_05(90) = 1.662
            prob_05(91) = 1.662
            prob_05(92) = 1.662
            prob_05(93) = 1.661
            prob_05(94) = 1.661
            prob_05(95) = 1.661
            prob_05(96) = 1.661
            prob_05(97) = 1.661
            prob_05(98) = 1.661
            prob_05(99) = 1.66
            prob_05(100) = 1.66
            prob_05(101) = 1.645

            prob_01(1) = 31.821
            prob_01(2) = 6.965
            prob_01(3) = 4.541
            prob_01(4) = 3.747
            prob_01(5) = 3.365
            prob_01(6) = 3.143
            prob_01(7) = 2.998
            prob_01(8) = 2.896
            prob_01(9) = 2.821
            prob_01(10) = 2.764
            prob_01(11) = 2.718
            prob_01(12) = 2.681
            prob_01(13) = 2.65
            prob_01(14) = 2.624
            prob_01(15) = 2.602
            prob_01(16) = 2.583
            prob_01(17) = 2.567
            prob_01(18) = 2.552
            prob_01(19) = 2.539
            prob_01(20) = 2.528
            prob_01(21) = 2.518
            prob_01(22) = 2.508
            prob_01(23) = 2.5
            prob_01(24) = 2.492
            prob_01(25) = 2.485
            prob_01(26) = 2.479
            prob_01(27) = 2.473
            prob_01(28) = 2.467
            prob_01(29) = 2.462
            prob_01(30) = 2.457
            prob_01(31) = 2.453
            prob_01(32) = 2.449
            prob_01(33) = 2.445
            prob_01(34) = 2.441
            prob_01(35) = 2.438
            prob_01(36) = 2.434
            prob_01(37) = 2.431
            prob_01(38) = 2.429
            prob_01(39) = 2.426
            prob_01(40) = 2.423
            prob_01(41) = 2.421
            prob_01(42) = 2.418
            prob_01(43) = 2.416
            prob_01(44) = 2.414
            prob_01(45) = 2.412
            prob_01(46) = 2.41
            prob_01(47) = 2.408
            prob_01(48) = 2.407
            prob_01(49) = 2.405
            prob_01(50) = 2.403
            prob_01(51) = 2.402
            prob_01(52) = 2.4
            prob_01(53) = 2.399
            prob_01(54) = 2.397
            prob_01(55) = 2.396
            prob_01(56) = 2.395
            prob_01(57) = 2.394
            prob_01(58) = 2.392
            prob_01(59) = 2.391
            prob_01(60) = 2.39
            prob_01(61) = 2.389
            prob_01(62) = 2.388
            prob_01(63) = 2.387
            prob_01(64) = 2.386
            prob_01(65) = 2.385
            prob_01(66) = 2.384
            prob_01(67) = 2.383
            prob_01(68) = 2.382
            prob_01(69) = 2.382
            prob_01(70) = 2.381
            prob_01(71) = 2.38
            prob_01(72) = 2.379
            prob_01(73) = 2.379
            prob_01(74) = 2.378
            prob_01(75) = 2.377
            prob_01(76) = 2.376
            prob_01(77) = 2.376
            prob_01(78) = 2.375
            prob_01(79) = 2.374
            prob_01(80) = 2.374
            prob_01(81) = 2.373
            prob_01(82) = 2.373
            prob_01(83) = 2.372
            prob_01(84) = 2.372
            prob_01(85) = 2.371
            prob_01(86) = 2.37
            prob_01(87) = 2.37
            prob_01(88) = 2.369
            prob_01(89) = 2.369
            prob_01(90) = 2.368
            prob_01(91) = 2.368
            prob_01(92) = 2.368
            prob_01(93) = 2.367
            prob_01(94) = 2.367
            prob_01(95) = 2.366
            prob_01(96) = 2.366
            prob_01(97) = 2.365
            prob_01(98) = 2.365
            prob_01(99) = 2.365
            prob_01(100) = 2.364
            prob_01(101) = 2.326

        End Sub

        Function isSignificant(v As Double, df As Integer, alfaLevel As Double) As Boolean

            ' Values above 101 are capped so that lookups stay inside the arrays. No lower bound
            ' is applied. df = 0 reads the empty slot 0, which CDbl turns into 0, and a negative
            ' df indexes outside the array and throws.
            Dim dfTmp As Integer = df

            If dfTmp > 101 Then
                dfTmp = 101
            End If


            ' prob stays 0 when alfaLevel matches none of the cases. The test then reduces to v >
            ' 0.
            Dim prob As Double = 0
            ' Select Case compares Doubles exactly. A level such as 0.050000001, or one computed
            ' in a way that does not produce exactly 0.05, misses every case and leaves prob at 0.
            ' For example, isSignificant(1.8, 20, 0.05) reads 1.725 and returns True, while v =
            ' 1.7 returns False.
            Select Case alfaLevel
                Case 0.1 'livello alfa 10%
                    prob = CDbl(prob_1(dfTmp))
                Case 0.05 'livello alfa 5%
                    prob = CDbl(prob_05(dfTmp))
                Case 0.01 'livello alfa 1%
                    prob = CDbl(prob_01(dfTmp))
            End Select

            'si utilizza il test a una coda, ho valori positivi di eccesso di rendimento
            Return (v > prob)

        End Function

    End Class

    ''' <summary>
    ''' These are value-type fields, so assigning one instance to another copies all five figures
    ''' rather than sharing them.
    ''' </summary>
    Private Structure trPositionConversion
        Public PositionID As Integer
        Public InstrumentId As Integer
        Public CurrentProfit As Double
        Public Commission As Double
        Public Slippage As Double
    End Structure
End Class
