Imports pmStruct.Data
Imports pmStruct.pmData

Namespace pmReports

 ''' <summary>
 ''' Periodic returns and equity statistics built from the equity curve (one record per equity bar,
 ''' ascending) and its runup and drawdown episodes. Each period ends at its last bar; its change is
 ''' measured from the previous period's last equity (the first from the initial capital). Weeks
 ''' start on Monday. Percentages are fractions; drawdowns are negative. A figure that cannot be
 ''' computed (too few periods, a zero base) is NaN.
 ''' </summary>
 Public Class ReportPeriodic

  Public Class EquityPeriod
   Public Property StartDate As Date       ' first bar of the period
   Public Property EndDate As Date         ' last bar of the period
   Public Property Equity As Double        ' equity at EndDate
   Public Property Change As Double        ' Equity less the previous period's equity
   Public Property PctChange As Double     ' Change / previous period's equity
   Public Property PctChangeFixed As Double ' Change / initial capital
  End Class

  Private mEquity As EquityCalcRecord()
  Private mRunups As RunupDrawdownCalcRecord()
  Private mDrawdowns As RunupDrawdownCalcRecord()
  Private mInitCap As Double
  Private mRiskFree As Double
  Private mSharpePeriod As PeriodType

  Public ReadOnly Property DailyData As List(Of EquityPeriod)
  Public ReadOnly Property WeeklyData As List(Of EquityPeriod)
  Public ReadOnly Property MonthlyData As List(Of EquityPeriod)
  Public ReadOnly Property AnnualData As List(Of EquityPeriod)

  ''' <param name="annualRiskFreeRate">in percent (5 = 5 % a year)</param>
  ''' <param name="formatter">not needed for the figures</param>
  Public Sub New(equity As EquityCalcRecord(), runups As RunupDrawdownCalcRecord(), drawdowns As RunupDrawdownCalcRecord(),
   initCap As Double, annualRiskFreeRate As Double, sharpePeriod As PeriodType, formatter As ReportFormatter)
   mEquity = equity
   mRunups = runups
   mDrawdowns = drawdowns
   mInitCap = initCap
   mRiskFree = annualRiskFreeRate / 100
   mSharpePeriod = sharpePeriod
   DailyData = BuildPeriods(Function(d) d.Date)
   WeeklyData = BuildPeriods(Function(d) d.Date.AddDays(-((CInt(d.DayOfWeek) + 6) Mod 7)))
   MonthlyData = BuildPeriods(Function(d) New Date(d.Year, d.Month, 1))
   AnnualData = BuildPeriods(Function(d) New Date(d.Year, 1, 1))
  End Sub

  Private Function BuildPeriods(periodOf As Func(Of Date, Date)) As List(Of EquityPeriod)
   Dim list As New List(Of EquityPeriod)
   Dim prev As Double = mInitCap
   Dim cur As EquityPeriod = Nothing
   For i As Integer = 0 To mEquity.Length - 1
    If cur Is Nothing OrElse periodOf(mEquity(i).BarDate) <> periodOf(cur.StartDate) Then
     If cur IsNot Nothing Then prev = cur.Equity
     cur = New EquityPeriod With {.StartDate = mEquity(i).BarDate}
     list.Add(cur)
    End If
    cur.EndDate = mEquity(i).BarDate
    cur.Equity = mEquity(i).Equity
    cur.Change = cur.Equity - prev
    cur.PctChange = If(prev = 0, 0, cur.Change / prev)
    cur.PctChangeFixed = If(mInitCap = 0, 0, cur.Change / mInitCap)
   Next
   Return list
  End Function

  Public Function CalculatePeriodReturnData() As PeriodResult
   Dim r As New PeriodResult
   FillPeriods(DailyData, r.AverageDailyReturn, r.StdDevDailyReturn, r.AverageDailyReturnPct, r.StdDevDailyReturnPct, r.AverageDailyFixedReturnPct, r.StdDevDailyFixedReturnPct, r.PctDaysProfitable)
   FillPeriods(WeeklyData, r.AverageWeeklyReturn, r.StdDevWeeklyReturn, r.AverageWeeklyReturnPct, r.StdDevWeeklyReturnPct, r.AverageWeeklyFixedReturnPct, r.StdDevWeeklyFixedReturnPct, r.PctWeeksProfitable)
   FillPeriods(MonthlyData, r.AverageMonthlyReturn, r.StdDevMonthlyReturn, r.AverageMonthlyReturnPct, r.StdDevMonthlyReturnPct, r.AverageMonthlyFixedReturnPct, r.StdDevMonthlyFixedReturnPct, r.PctMonthsProfitable)
   FillPeriods(AnnualData, r.AverageAnnualReturn, r.StdDevAnnualReturn, r.AverageAnnualReturnPct, r.StdDevAnnualReturnPct, r.AverageAnnualFixedReturnPct, r.StdDevAnnualFixedReturnPct, r.PctYearsProfitable)
   r.NumDays = DailyData.Count
   r.NumWeeks = WeeklyData.Count
   r.NumMonths = MonthlyData.Count
   r.NumYears = AnnualData.Count
   FillTwelveMonths(r)

   ' Compounded growth of the initial capital over the span of the curve.
   Dim years As Double = (mEquity(mEquity.Length - 1).BarDate - mEquity(0).BarDate).TotalDays / 365.25
   Dim growth As Double = mEquity(mEquity.Length - 1).Equity / mInitCap
   r.CompoundAnnualReturn = If(years > 0, Math.Pow(growth, 1 / years) - 1, Double.NaN)
   r.CompoundMonthlyReturn = If(years > 0, Math.Pow(growth, 1 / (years * 12)) - 1, Double.NaN)

   ' Sharpe, K ratio and RRR are measured on the Sharpe period's returns.
   Dim sel As List(Of EquityPeriod) = DailyData
   Dim perYear As Double = 252
   If mSharpePeriod = PeriodType.Weekly Then sel = WeeklyData : perYear = 52
   If mSharpePeriod = PeriodType.Monthly Then sel = MonthlyData : perYear = 12
   If mSharpePeriod = PeriodType.Annual Then sel = AnnualData : perYear = 1
   Dim pct As Double() = sel.Select(Function(p) p.PctChange).ToArray()
   r.SharpeRatio = (Mean(pct) - mRiskFree / perYear) / StdDev(pct)
   r.AnnualizedSharpeRatio = r.SharpeRatio * Math.Sqrt(perYear)
   Dim curve As Double() = {mInitCap}.Concat(sel.Select(Function(p) p.Equity)).ToArray()
   r.KRatio = KRatio(curve)
   r.RRR = r.CompoundAnnualReturn / AverageMaxRetracement(curve)

   ' Episodes that never moved (EndDate unset) are left out.
   Dim dd As RunupDrawdownCalcRecord() = mDrawdowns.Where(Function(e) e.EndDate <> Date.MinValue).ToArray()
   Dim ru As RunupDrawdownCalcRecord() = mRunups.Where(Function(e) e.EndDate <> Date.MinValue).ToArray()
   FillEpisodes(dd, Function(e) e.Low - e.High, Function(e) e.High, False, r.MaxEquityDrawdown, r.MaxEquityDrawdownDate, r.AvgEquityDrawdown, r.StdDevEquityDrawdown,
    r.MaxEquityPctDrawdown, r.MaxEquityPctDrawdownDate, r.AvgEquityPctDrawdown, r.StdDevEquityPctDrawdown,
    r.MaxFixedEquityPctDrawdown, r.MaxFixedEquityPctDrawdownDate, r.AvgFixedEquityPctDrawdown, r.StdDevFixedEquityPctDrawdown)
   FillEpisodes(ru, Function(e) e.High - e.Low, Function(e) e.Low, True, r.MaxEquityRunup, r.MaxEquityRunupDate, r.AvgEquityRunup, r.StdDevEquityRunup,
    r.MaxEquityPctRunup, r.MaxEquityPctRunupDate, r.AvgEquityPctRunup, r.StdDevEquityPctRunup,
    r.MaxFixedEquityPctRunup, r.MaxFixedEquityPctRunupDate, r.AvgFixedEquityPctRunup, r.StdDevFixedEquityPctRunup)

   ' Recovered drawdowns: trough to recovery, and old peak to new peak.
   Dim rec As RunupDrawdownCalcRecord() = dd.Where(Function(e) e.RecoveryDate <> Date.MinValue).ToArray()
   If rec.Length > 0 Then
    r.AverageTimeToRecovery = TimeSpan.FromTicks(CLng(rec.Average(Function(e) (e.RecoveryDate - e.EndDate).Ticks)))
    r.AverageTimeBetweenEquityPeaks = TimeSpan.FromTicks(CLng(rec.Average(Function(e) (e.RecoveryDate - e.StartDate).Ticks)))
    r.LongestTimeBetweenEquityPeaks = rec.Max(Function(e) e.RecoveryDate - e.StartDate)
   End If
   Return r
  End Function

  Private Sub FillPeriods(list As List(Of EquityPeriod), ByRef avg As Double, ByRef sd As Double, ByRef avgPct As Double, ByRef sdPct As Double,
   ByRef avgFixed As Double, ByRef sdFixed As Double, ByRef pctProfitable As Double)
   Dim v As Double() = list.Select(Function(p) p.Change).ToArray()
   Dim vp As Double() = list.Select(Function(p) p.PctChange).ToArray()
   Dim vf As Double() = list.Select(Function(p) p.PctChangeFixed).ToArray()
   avg = Mean(v) : sd = StdDev(v)
   avgPct = Mean(vp) : sdPct = StdDev(vp)
   avgFixed = Mean(vf) : sdFixed = StdDev(vf)
   pctProfitable = If(v.Length = 0, Double.NaN, v.Count(Function(x) x > 0) / v.Length)
  End Sub

  ''' <summary>Best and worst runs of twelve consecutive months (from the equity before the first to the last).</summary>
  Private Sub FillTwelveMonths(r As PeriodResult)
   r.BestTwelveMonthReturn = Double.NaN : r.BestTwelveMonthReturnPct = Double.NaN : r.BestTwelveMonthFixedReturnPct = Double.NaN
   r.WorstTwelveMonthReturn = Double.NaN : r.WorstTwelveMonthReturnPct = Double.NaN : r.WorstTwelveMonthFixedReturnPct = Double.NaN
   Dim m As List(Of EquityPeriod) = MonthlyData
   For i As Integer = 0 To m.Count - 12
    Dim startEq As Double = If(i = 0, mInitCap, m(i - 1).Equity)
    Dim amount As Double = m(i + 11).Equity - startEq
    Dim pct As Double = If(startEq = 0, Double.NaN, amount / startEq)
    Dim fromDate As Date = m(i).StartDate, toDate As Date = m(i + 11).EndDate
    If Double.IsNaN(r.BestTwelveMonthReturn) OrElse amount > r.BestTwelveMonthReturn Then
     r.BestTwelveMonthReturn = amount : r.BestTwelveMonthReturnStart = fromDate : r.BestTwelveMonthReturnEnd = toDate
     r.BestTwelveMonthFixedReturnPct = amount / mInitCap : r.BestTwelveMonthFixedReturnPctStart = fromDate
    End If
    If Double.IsNaN(r.WorstTwelveMonthReturn) OrElse amount < r.WorstTwelveMonthReturn Then
     r.WorstTwelveMonthReturn = amount : r.WorstTwelveMonthReturnStart = fromDate : r.WorstTwelveMonthReturnEnd = toDate
     r.WorstTwelveMonthFixedReturnPct = amount / mInitCap : r.WorstTwelveMonthFixedReturnPctStart = fromDate
    End If
    If Double.IsNaN(r.BestTwelveMonthReturnPct) OrElse pct > r.BestTwelveMonthReturnPct Then
     r.BestTwelveMonthReturnPct = pct : r.BestTwelveMonthReturnPctStart = fromDate : r.BestTwelveMonthReturnPctEnd = toDate
    End If
    If Double.IsNaN(r.WorstTwelveMonthReturnPct) OrElse pct < r.WorstTwelveMonthReturnPct Then
     r.WorstTwelveMonthReturnPct = pct : r.WorstTwelveMonthReturnPctStart = fromDate : r.WorstTwelveMonthReturnPctEnd = toDate
    End If
   Next
  End Sub

  ''' <summary>
  ''' Amount, percent of base and percent of initial capital of each episode: the maximum (the
  ''' largest runup, the deepest drawdown) with the date it was reached (EndDate), mean and
  ''' standard deviation. With no episode the maxima are 0.
  ''' </summary>
  Private Sub FillEpisodes(eps As RunupDrawdownCalcRecord(), amountOf As Func(Of RunupDrawdownCalcRecord, Double), baseOf As Func(Of RunupDrawdownCalcRecord, Double), larger As Boolean,
   ByRef maxAmt As Double, ByRef maxAmtDate As Date, ByRef avgAmt As Double, ByRef sdAmt As Double,
   ByRef maxPct As Double, ByRef maxPctDate As Date, ByRef avgPct As Double, ByRef sdPct As Double,
   ByRef maxFixed As Double, ByRef maxFixedDate As Date, ByRef avgFixed As Double, ByRef sdFixed As Double)
   Dim amt As Double() = eps.Select(amountOf).ToArray()
   Dim pct As Double() = eps.Select(Function(e) If(baseOf(e) = 0, Double.NaN, amountOf(e) / baseOf(e))).ToArray()
   Dim fixd As Double() = amt.Select(Function(a) a / mInitCap).ToArray()
   avgAmt = Mean(amt) : sdAmt = StdDev(amt)
   avgPct = Mean(pct) : sdPct = StdDev(pct)
   avgFixed = Mean(fixd) : sdFixed = StdDev(fixd)
   maxAmt = 0 : maxPct = 0 : maxFixed = 0
   For i As Integer = 0 To eps.Length - 1
    If If(larger, amt(i) > maxAmt, amt(i) < maxAmt) Then maxAmt = amt(i) : maxAmtDate = eps(i).EndDate : maxFixed = fixd(i) : maxFixedDate = eps(i).EndDate
    If If(larger, pct(i) > maxPct, pct(i) < maxPct) Then maxPct = pct(i) : maxPctDate = eps(i).EndDate
   Next
  End Sub

  ''' <summary>K ratio (2003 form) of a curve: slope of ln(equity) over the point number divided by its standard error and the number of points.</summary>
  Private Shared Function KRatio(curve As Double()) As Double
   Dim n As Integer = curve.Length
   If n < 3 Then Return Double.NaN
   Dim y As Double() = curve.Select(Function(e) Math.Log(e)).ToArray()
   Dim xm As Double = (n - 1) / 2.0, ym As Double = y.Average()
   Dim sxx, sxy As Double
   For i As Integer = 0 To n - 1
    sxx += (i - xm) ^ 2
    sxy += (i - xm) * (y(i) - ym)
   Next
   Dim slope As Double = sxy / sxx
   Dim sse As Double = 0
   For i As Integer = 0 To n - 1
    sse += (y(i) - (ym + slope * (i - xm))) ^ 2
   Next
   Return slope / (Math.Sqrt(sse / (n - 2) / sxx) * n)
  End Function

  ''' <summary>
  ''' Average maximum retracement of a curve (the denominator of the return retracement ratio): at
  ''' each point the larger of the fall from the highest earlier point and the fall to the lowest
  ''' later point, as a fraction.
  ''' </summary>
  Private Shared Function AverageMaxRetracement(curve As Double()) As Double
   Dim n As Integer = curve.Length
   Dim lowAfter(n - 1) As Double
   lowAfter(n - 1) = curve(n - 1)
   For i As Integer = n - 2 To 0 Step -1
    lowAfter(i) = Math.Min(curve(i), lowAfter(i + 1))
   Next
   Dim peak As Double = curve(0), total As Double = 0
   For i As Integer = 0 To n - 1
    peak = Math.Max(peak, curve(i))
    total += Math.Max((peak - curve(i)) / peak, (curve(i) - lowAfter(i)) / curve(i))
   Next
   Return total / n
  End Function

  Private Shared Function Mean(v As Double()) As Double
   Return If(v.Length = 0, Double.NaN, v.Average())
  End Function

  ''' <summary>Sample standard deviation; NaN below two values.</summary>
  Private Shared Function StdDev(v As Double()) As Double
   If v.Length < 2 Then Return Double.NaN
   Dim m As Double = v.Average()
   Return Math.Sqrt(v.Sum(Function(x) (x - m) ^ 2) / (v.Length - 1))
  End Function

 End Class

End Namespace
