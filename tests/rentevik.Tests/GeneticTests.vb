Imports System.Globalization
Imports pmDataSetProviders
Imports pmInterface.pmExData
Imports rentevik.DataStructures

''' <summary>A custom objective a user hands in: the smallest gross loss (gross loss is negative, so larger is better).</summary>
Public Class SmallestGrossLoss
 Implements pmInterface.IpmCustomObjectiveVariable

 ''' <summary>
 ''' CalcObjective reads the record that SetTradeResults stored, so the trade results must be handed
 ''' in before CalcObjective is called.
 ''' </summary>
 Private mTrades As exTradeResultRecord

 Public ReadOnly Property Name As String Implements pmInterface.IpmCustomObjectiveVariable.Name
  Get
   Return "Smallest gross loss"
  End Get
 End Property
 Public ReadOnly Property Description As String Implements pmInterface.IpmCustomObjectiveVariable.Description
  Get
   Return "Gross loss of the closed trades"
  End Get
 End Property
 ''' <summary>
 ''' Only trade results are asked for. The other five Required properties stay False, and their
 ''' setters drop what they are given.
 ''' </summary>
 Public ReadOnly Property TradeResultsRequired As Boolean = True Implements pmInterface.IpmCustomObjectiveVariable.TradeResultsRequired
 Public ReadOnly Property PeriodicResultsRequired As Boolean Implements pmInterface.IpmCustomObjectiveVariable.PeriodicResultsRequired
 Public ReadOnly Property DailyReturnsRequired As Boolean Implements pmInterface.IpmCustomObjectiveVariable.DailyReturnsRequired
 Public ReadOnly Property WeeklyReturnsRequired As Boolean Implements pmInterface.IpmCustomObjectiveVariable.WeeklyReturnsRequired
 Public ReadOnly Property MonthlyReturnsRequired As Boolean Implements pmInterface.IpmCustomObjectiveVariable.MonthlyReturnsRequired
 Public ReadOnly Property AnnualReturnsRequired As Boolean Implements pmInterface.IpmCustomObjectiveVariable.AnnualReturnsRequired
 Public WriteOnly Property SetTradeResults As exTradeResultRecord Implements pmInterface.IpmCustomObjectiveVariable.SetTradeResults
  Set(value As exTradeResultRecord)
   mTrades = value
  End Set
 End Property
 Public WriteOnly Property SetPeriodicResults As exPeriodResult Implements pmInterface.IpmCustomObjectiveVariable.SetPeriodicResults
  Set(value As exPeriodResult)
  End Set
 End Property
 Public WriteOnly Property SetDailyReturns As exPeriodReturn() Implements pmInterface.IpmCustomObjectiveVariable.SetDailyReturns
  Set(value As exPeriodReturn())
  End Set
 End Property
 Public WriteOnly Property SetWeeklyReturns As exPeriodReturn() Implements pmInterface.IpmCustomObjectiveVariable.SetWeeklyReturns
  Set(value As exPeriodReturn())
  End Set
 End Property
 Public WriteOnly Property SetMonthlyReturns As exPeriodReturn() Implements pmInterface.IpmCustomObjectiveVariable.SetMonthlyReturns
  Set(value As exPeriodReturn())
  End Set
 End Property
 Public WriteOnly Property SetAnnualReturns As exPeriodReturn() Implements pmInterface.IpmCustomObjectiveVariable.SetAnnualReturns
  Set(value As exPeriodReturn())
  End Set
 End Property
 Public Sub Initialize(executionID As Integer, analysisID As Integer, portfolioName As String, analysisName As String) Implements pmInterface.IpmCustomObjectiveVariable.Initialize
 End Sub
 Public Function CalcObjective() As Double Implements pmInterface.IpmCustomObjectiveVariable.CalcObjective
  ' A run that closes no losing trade scores 0, which is the highest possible value, so it ranks
  ' first.
  Return mTrades.GrossLoss
 End Function
End Class

Public Class GeneticTests

 ' 80 bars of two waves, then 8 falling bars so every Length ends flat. Length 2..12 step 2 gives net profits
 ' 4791, 2877, 2038, 2414, 2414, 1423 and gross losses -77, -599, -589, 0, 0, -74.
 Private Shared Function Closes() As Double()
  Dim lc As New List(Of Double)
  For i As Integer = 0 To 79
   ' The closes are 50 plus a slow wave of amplitude 8 and a fast wave of amplitude 3, rounded to
   ' cents, so they stay between 39 and 61. For example, bar 0 is exactly 50.
   lc.Add(Math.Round(50 + 8 * Math.Sin(i / 4.0) + 3 * Math.Sin(i / 1.3), 2))
  Next
  For i As Integer = 1 To 8
   ' Each of the eight final bars is 2 below the one before, which gives 88 bars in all.
   lc.Add(lc(lc.Count - 1) - 2)
  Next
  Return lc.ToArray()
 End Function

 ''' <summary>
 ''' This is the date of the last bar. Setup sets it, and both the plain runs and RunGenetic use it
 ''' as their end date.
 ''' </summary>
 Private mLast As Date

 ''' <summary>Portfolio 100 ranges Length 2..12 step 2; portfolios 2..12 each run one Length plainly. Returns the
 ''' plain results by Length.</summary>
 Private Function Setup() As Dictionary(Of Integer, Integer)
  TestData.NewDatabase()
  Dim lc As Double() = Closes()
  TestData.AddStock(1, "TST", #1/1/2024#, lc)
  mLast = #1/1/2024#
  ' There are 87 steps of one weekday each, one for every bar after the first, so mLast lands on
  ' bar 88.
  For i As Integer = 2 To lc.Length
   mLast = TestData.NextWeekday(mLast)
  Next
  Dim loPlain As New Dictionary(Of Integer, Integer)
  For l As Integer = 2 To 12 Step 2
   ' The portfolio ID equals its Length, and the first result ID is kept as that Length's plain
   ' result.
   TestData.AddPortfolio(l, {1}, l)
   loPlain(l) = TestData.RunBacktest(l, #1/1/2024#, mLast).ResultIDs(0)
  Next
  TestData.AddPortfolio(100, {1}, 2, 100, 2, 12, 2)
  Return loPlain
 End Function

 ''' <summary>Population 2, 2 rounds of 2 children: all 6 Lengths are tried; the 2 best are saved.</summary>
 Private Function RunGenetic(objective As String, Optional customObjectiveId As Integer = 0) As pcBacktestEnv
  ' The dates are the same as in the plain runs, so each genetic result can be compared with the
  ' plain run of its Length.
  Return TestData.RunBacktest(100, #1/1/2024#, mLast, Sub(e)
                                                        e.AnalysisType = pmStruct.pmData.AnalysisType.Genetic
                                                        ' InitSize 2 plus MaxRuns 2 rounds of OptSize 2
                                                        ' children gives 2 + 2 × 2 = 6 runs, one for each
                                                        ' Length from 2 to 12. A CustomerObjectiveID of 0
                                                        ' names no plug-in.
                                                        e.GeneticAlgParams = New pcGeneticOptParams With {.InitSize = 2, .OptSize = 2, .MaxRuns = 2, .Objective = objective, .CustomerObjectiveID = customObjectiveId}
                                                       End Sub)
 End Function

 Private Shared Function Info(analysisId As Integer, name As String) As String
  Return CStr(dspDatabase.Scalar("SELECT value FROM analysis_info WHERE analysis_id = @p0 AND name = @p1", analysisId, name))
 End Function

 ''' <summary>The Lengths of the saved analyses, best first.</summary>
 Private Shared Function SavedLengths(env As pcBacktestEnv) As Integer()
  ' With Length as the only parameter, the stored text is "Length=N", and removing the prefix
  ' leaves N. The order follows ResultIDs.
  Return env.ResultIDs.Select(Function(r) Integer.Parse(Info(r, "Parameters").Replace("Length=", ""))).ToArray()
 End Function

 <Fact>
 Public Sub GeneticRunSavesTheBestSolutionsByNetProfit()
  Dim loPlain As Dictionary(Of Integer, Integer) = Setup()
  Dim loEnv As pcBacktestEnv = RunGenetic("NetProfit")

  ' Only the two final runs are saved; the fitness runs leave no analysis.
  Assert.Equal(2L, dspDatabase.Scalar("SELECT COUNT(*) FROM analyses WHERE execution_id = @p0", loEnv.ExecutionID))
  ' The plain net profits rank Length 2 (4791) and Length 4 (2877) highest, so the expected order
  ' is {2, 4}.
  Dim lnBest As Integer() = loPlain.OrderByDescending(Function(p) CDbl(TestData.Stored(p.Value, "net_profit"))).Take(2).Select(Function(p) p.Key).ToArray()
  Assert.Equal(lnBest, SavedLengths(loEnv))
  For Each lnResult As Integer In loEnv.ResultIDs
   Dim lnLength As Integer = Integer.Parse(Info(lnResult, "Parameters").Replace("Length=", ""))
   ' Each saved result must match the plain run of the same Length to six decimals, which shows
   ' that the genetic run trades exactly as the plain run does.
   Assert.Equal(CDbl(TestData.Stored(loPlain(lnLength), "net_profit")), CDbl(TestData.Stored(lnResult, "net_profit")), 6)
  Next
 End Sub

 <Theory>
 <InlineData(True)>
 <InlineData(False)>
 Public Sub CustomObjectivePlugInChoosesTheSavedSolutions(byId As Boolean)
  Dim loPlain As Dictionary(Of Integer, Integer) = Setup()
  ' SmallestGrossLoss from this test assembly is registered as component 7 of the custom-objective
  ' type, found by its DLL path and full class name.
  dspDatabase.Execute("INSERT INTO components (component_id, name, type, dll_name, dll_class) VALUES (7, 'Smallest gross loss', @p0, @p1, @p2)",
                      CInt(pmStruct.pmData.enumComponentType.CustomObjective), GetType(SmallestGrossLoss).Assembly.Location, GetType(SmallestGrossLoss).FullName)
  ' Without an ID the plug-in is named by the CustomObjective setting, which wins over the objective name.
  If Not byId Then dspDatabase.Execute("INSERT INTO config (name, value) VALUES ('CustomObjective', 'smallest GROSS loss')")
  ' The objective stays "NetProfit" in both cases. Without the plug-in taking over, Lengths 2 and
  ' 4 would be saved.
  Dim loEnv As pcBacktestEnv = RunGenetic("NetProfit", If(byId, 7, 0))

  ' Lengths 8 and 10 close no losing trade.
  Assert.Equal({8, 10}, SavedLengths(loEnv).OrderBy(Function(l) l).ToArray())
  For Each lnResult As Integer In loEnv.ResultIDs
   Assert.Equal("Smallest gross loss", Info(lnResult, "CUSTOMRESULTNAME"))
   ' The custom result is stored as invariant-culture text and must equal the gross loss saved for
   ' the same analysis.
   Assert.Equal(CDbl(TestData.Stored(lnResult, "gross_loss")), Double.Parse(Info(lnResult, "CUSTOMRESULT"), CultureInfo.InvariantCulture), 6)
  Next
 End Sub

End Class
