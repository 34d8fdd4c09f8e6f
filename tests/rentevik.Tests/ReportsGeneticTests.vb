Imports System.Globalization
Imports System.IO
Imports pmGeneticAlgorithm
Imports pmReports
Imports pmStruct.Data
Imports pmStruct.pmData
Imports Xunit

Public Class ReportsGeneticTests

 ''' <summary>
 ''' Reads the arguments as date, equity pairs, stepping by two, so (#1/1/2024#, 1010.0, #1/5/2024#,
 ''' 1100.0) yields two records; an odd count of arguments throws at points(i + 1) because the last
 ''' date has no equity.
 ''' </summary>
 Private Shared Function Curve(ParamArray points As Object()) As EquityCalcRecord()
  Dim eq As New List(Of EquityCalcRecord)
  For i As Integer = 0 To points.Length - 1 Step 2
   eq.Add(New EquityCalcRecord With {.BarDate = CDate(points(i)), .Equity = CDbl(points(i + 1))})
  Next
  Return eq.ToArray()
 End Function

 ''' <summary>
 ''' Passing Nothing for drawdowns gives an empty array, so tests without a drawdown still build a
 ''' ReportPeriodic; the 1000 is the capital that the fixed percentages divide by.
 ''' </summary>
 Private Shared Function Periodic(eq As EquityCalcRecord(), Optional drawdowns As RunupDrawdownCalcRecord() = Nothing) As ReportPeriodic
  Return New ReportPeriodic(eq, {}, If(drawdowns, {}), 1000, 0, PeriodType.Weekly, Nothing)
 End Function

 <Fact>
 Public Sub WeeklyReturnRunsFromThePreviousWeeksLastEquity()
  ' Mon 2024-01-01 .. Fri 2024-01-05, then Mon 2024-01-08 .. Wed 2024-01-10; capital 1000.
  Dim rp As ReportPeriodic = Periodic(Curve(#1/1/2024#, 1010.0, #1/5/2024#, 1100.0, #1/8/2024#, 1050.0, #1/10/2024#, 1155.0))
  Dim w = rp.WeeklyData
  Assert.Equal(2, w.Count)
  ' The first week runs from the capital, not from its own first bar: 1100 - 1000 = 100.
  Assert.Equal(100, w(0).Change, 9)
  Assert.Equal(#1/8/2024#, w(1).StartDate)
  Assert.Equal(#1/10/2024#, w(1).EndDate)
  ' The second week starts from the first week's last equity: 1155 - 1100 = 55, PctChange 55 /
  ' 1100 = 0.05, PctChangeFixed 55 / 1000 = 0.055.
  Assert.Equal(55, w(1).Change, 9)
  Assert.Equal(0.05, w(1).PctChange, 9)
  Assert.Equal(0.055, w(1).PctChangeFixed, 9)
 End Sub

 <Fact>
 Public Sub MonthlyAverageAndProfitableShareComeFromTheMonths()
  Dim r As PeriodResult = Periodic(Curve(#1/31/2024#, 1100.0, #2/29/2024#, 1045.0, #3/29/2024#, 1254.0)).CalculatePeriodReturnData()
  Assert.Equal(3, r.NumMonths)
  ' The monthly changes are +100 (1000 to 1100), -55 (1100 to 1045) and +209 (1045 to 1254), which
  ' sum to 254, or 10%, -5% and 20%; two of the three months gain.
  Assert.Equal(254 / 3, r.AverageMonthlyReturn, 9)
  Assert.Equal((0.1 - 0.05 + 0.2) / 3, r.AverageMonthlyReturnPct, 9)
  Assert.Equal(2 / 3, r.PctMonthsProfitable, 9)
 End Sub

 <Fact>
 Public Sub DrawdownIsNegativeAndMeasuredFromItsPeak()
  Dim dd = {New RunupDrawdownCalcRecord With {.StartDate = #1/2/2024#, .EndDate = #1/3/2024#, .High = 1200, .Low = 900}}
  Dim r As PeriodResult = Periodic(Curve(#1/2/2024#, 1200.0, #1/3/2024#, 900.0), dd).CalculatePeriodReturnData()
  ' High 1200 and Low 900 give -300, then -300 / 1200 = -0.25; the date reported is the record's
  ' EndDate.
  Assert.Equal(-300, r.MaxEquityDrawdown, 9)
  Assert.Equal(-0.25, r.MaxEquityPctDrawdown, 9)
  Assert.Equal(#1/3/2024#, r.MaxEquityDrawdownDate)
 End Sub

 <Fact>
 Public Sub CurrencyUsesItsCultureAndPercentTheUserCulture()
  ' The first culture formats currency and the second formats percentages, so the amount takes
  ' German separators and a euro sign while the percent takes an en-US decimal point.
  Dim f As New ReportFormatter(New CultureInfo("de-DE"), New CultureInfo("en-US"), New CultureInfo("en-US"))
  Assert.StartsWith("1.234,50", f.FormatCurrency(1234.5))
  Assert.EndsWith("€", f.FormatCurrency(1234.5))
  Assert.Equal("12.50%", f.FormatPercentage(0.125))
  ' For NaN, the caller's fallback text is returned in place of a number.
  Assert.Equal("n/a", f.FormatPercentage(Double.NaN, "n/a"))
 End Sub

 <Fact>
 Public Sub ChildrenStayOnTheirParametersGrid()
  ' The asserts below treat the three arrays as maxima, minima and steps: the first parameter may
  ' be 1, 4, 7 or 10 and the second 0.5 to 2 in steps of 0.25, which makes 28 grid points.
  Dim ga As New GeneticAlgorithm({10.0, 2.0}, {1.0, 0.5}, {3.0, 0.25}, False, 0.05, 100)
  Dim pop = ga.CreatePop(6)
  ga.SetInitialPop(pop, {1.0, 2, 3, 4, 5, 6})
  For round As Integer = 1 To 5
   Dim kids = ga.GetNextTwoSolutions(100000)
   For Each kid In kids.Concat(pop)
    Assert.Contains(kid(0), {1.0, 4, 7, 10})
    Assert.InRange(kid(1), 0.5, 2.0)
    ' 0.25 and every offset from 0.5 are exact in binary, so Mod leaves zero on the grid.
    Assert.Equal(0, (kid(1) - 0.5) Mod 0.25, 9)
   Next
   ' Each round scores its two children before asking for the next pair.
   ga.SetFitnessForForTwoSolutions(kids, {0.0, 0})
  Next
 End Sub

 <Fact>
 Public Sub LargerFitnessRanksFirstAndThePopulationKeepsItsSize()
  Dim ga As New GeneticAlgorithm({100.0}, {1.0}, {1.0}, False, 0.05, 100)
  ga.SetInitialPop({New Double() {1}, New Double() {2}, New Double() {3}}, {5.0, 9, 7})
  Dim kids = ga.GetNextTwoSolutions(100000)
  ' Scores of 20 and 1 join 5, 9 and 7; the size stays at 3, the child scored 20 ranks first and
  ' fitness 9 ranks second.
  ga.SetFitnessForForTwoSolutions(kids, {20.0, 1})
  Assert.Equal(3, ga.PopulationSize)
  Assert.Equal(1, ga.TotalRounds)
  Assert.Equal(20.0, ga.BestFitness)
  Assert.Equal(kids(0), ga.KthBestSolution(0))
  Assert.Equal({2.0}, ga.KthBestSolution(1))
 End Sub

 <Fact>
 Public Sub NoChildrenOnceEveryGridPointWasTried()
  Dim ga As New GeneticAlgorithm({3.0}, {1.0}, {1.0}, False, 0.05, 100)
  ga.SetInitialPop({New Double() {1}, New Double() {2}, New Double() {3}}, {1.0, 2, 3})
  ' The grid 1..3 with step 1 has three points, and all three are already in the population, so no
  ' untried child remains and Nothing is returned.
  Assert.Null(ga.GetNextTwoSolutions(1000))
 End Sub

 <Fact>
 Public Sub PositionListHasOneLinePerSymbol()
  Dim file As String = Path.GetTempFileName()
  Dim pos As New Dictionary(Of String, Integer) From {{"AAPL", 3}, {"MSFT", 0}}
  Call New pmImportExport.pmTradeExporter().SavePositionList(file, pos)
  ' Lines follow the dictionary's insertion order, and a zero position is still written.
  Assert.Equal({"AAPL,3", "MSFT,0"}, IO.File.ReadAllLines(file))
 End Sub

 <Fact>
 Public Sub BaselineAndLaterResultsAreSeparateFiles()
  ' The "N" format makes a 32-digit hex name with no hyphens, so each run writes to a fresh
  ' folder.
  Dim dir As String = Path.Combine(Path.GetTempPath(), "auto-" & Guid.NewGuid().ToString("N"))
  Dim trades As New List(Of TradeResultRecord) From {New TradeResultRecord With {.NumTrades = 4}}
  For Each baseline As Boolean In {True, False}
   Call New pmImportExport.pmAutomation(dir).SaveAutomation(57, baseline, "P", "", 1000, 1, "P", #1/1/2024#, 0, 0, #2/1/2024#,
    {}, {}, {}, {}, {}, trades, New PeriodResult With {.SharpeRatio = 1.5})
  Next
  ' The baseline pass and the later pass are read from two different names,
  ' Automation_57_Baseline.xml and Automation_57.xml.
  Dim doc = XDocument.Load(Path.Combine(dir, "Automation_57_Baseline.xml"))
  Assert.Equal("4", doc.Root.Element("TradeResults").Element("TradeResult").Attribute("NumTrades").Value)
  Assert.Equal("1.5", doc.Root.Element("PeriodResult").Attribute("SharpeRatio").Value)
  Assert.True(IO.File.Exists(Path.Combine(dir, "Automation_57.xml")))
 End Sub

End Class
