Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports pmDataSetProviders
Imports pmStruct.pmData
Imports rentevik
Imports rentevik.DataStructures
Imports rentevik.Interfaces

''' <summary>
''' The host's part: opens (or creates from the schema and demo.sql) a database, loads a portfolio,
''' sets up pcBacktestEnv from the arguments, runs it and prints what was stored.
''' </summary>
Module Program

 ''' <summary>
 ''' Printed to standard error whenever argument parsing or setup fails, and Main then returns 1.
 ''' </summary>
 Private Const USAGE As String = "usage: RunBacktest <database file> <portfolio id> <start yyyy-MM-dd> <end yyyy-MM-dd> [Normal|Optimization|Genetic|WalkForward] " &
  "[--capital N] [--description TEXT] [--full-reports] [--ga INIT,OPT,MAXRUNS,OBJECTIVE[,CUSTOMOBJECTIVEID]] [--wf BACKTESTDAYS,TRADEDAYS,OBJECTIVE] " &
  "[--positions] [--autotest] [--keep-autotest] [--chart ID[,ID...]] [--cancel-after SECONDS]"

 ''' <summary>
 ''' Reports progress to the console for loEnv.Run. Start and end do nothing, and each update prints
 ''' the percentage right-aligned in three characters, so 5 and "Loading" print as "  5% Loading".
 ''' </summary>
 Private Class ConsoleProgress
  Implements IProgressReporter
  Public Sub StartReporting() Implements IProgressReporter.StartReporting
  End Sub
  Public Sub EndReporting() Implements IProgressReporter.EndReporting
  End Sub
  Public Sub Update(thePercentage As Integer, theOperation As String) Implements IProgressReporter.Update
   Console.WriteLine("{0,3}% {1}", thePercentage, theOperation)
  End Sub
 End Class

 ''' <summary>
 ''' Returns the process exit code: 0 after a completed run, and 1 for bad arguments or a failed
 ''' run.
 ''' </summary>
 Function Main(args As String()) As Integer
  Dim loEnv As pcBacktestEnv
  ' A value of -1 means no cancel timer is started; any value of 0 or more schedules one.
  Dim lnCancelAfter As Double = -1
  Try
   ' Fewer than four arguments jump straight to the usage message.
   If args.Length < 4 Then Throw New ArgumentException()
   ' Dates must match yyyy-MM-dd exactly. For example, "2020-1-5" raises FormatException, which
   ' leads to the usage message.
   Dim ldStart As Date = Date.ParseExact(args(2), "yyyy-MM-dd", CultureInfo.InvariantCulture)
   Dim ldEnd As Date = Date.ParseExact(args(3), "yyyy-MM-dd", CultureInfo.InvariantCulture)
   Dim lnPortfolioID As Integer = Integer.Parse(args(1), CultureInfo.InvariantCulture)
   ' Opens the database before the portfolio is loaded, because LoadDetails reads through
   ' dspDatabase.
   OpenDatabase(args(0))
   Dim loPortfolio As New dspPortfolio
   ' A portfolio ID with no row throws ArgumentException, so an unknown ID also ends in the usage
   ' message.
   loPortfolio.LoadDetails(lnPortfolioID)
   loEnv = New pcBacktestEnv(loPortfolio)
   loEnv.BacktestSymbols = PortfolioSymbols(loPortfolio)
   loEnv.ExcludedInstrumentList = New List(Of SystemGroupPriceRequest)
   loEnv.SetupHistoryRange(ldStart, ldEnd)
   Dim i As Integer = 4
   ' The fifth argument is the analysis type only when it does not start with "--". Enum.Parse
   ' ignores case, so "genetic" works, and an unknown name throws ArgumentException.
   If args.Length > 4 AndAlso Not args(4).StartsWith("--") Then
    loEnv.AnalysisType = CType([Enum].Parse(GetType(AnalysisType), args(4), True), AnalysisType)
    i = 5
   End If
   While i < args.Length
    ' Holds the argument after the option, or Nothing when the option is last. A missing value
    ' then fails in Parse or Split and leads to the usage message.
    Dim lsValue As String = If(i + 1 < args.Length, args(i + 1), Nothing)
    Select Case args(i)
     ' Options that take a value step i once here and again at the loop end. For "--capital 50000
     ' --positions", i goes from 5 to 7.
     Case "--capital" : loEnv.InitialCapital = Double.Parse(lsValue, CultureInfo.InvariantCulture) : i += 1
     Case "--description" : loEnv.Description = lsValue : i += 1
     Case "--full-reports" : loEnv.SaveFullReports = True
     Case "--positions" : loEnv.SaveFinalPositionList = True
     Case "--autotest" : loEnv.SaveAutoTest = True
     Case "--keep-autotest" : loEnv.KeepAutoTestResults = True
     ' For example, "--chart 3,7" gives the list {3, 7}.
     Case "--chart" : loEnv.ChartingInstrList = lsValue.Split(","c).Select(Function(s) Integer.Parse(s, CultureInfo.InvariantCulture)).ToList() : i += 1
     Case "--cancel-after" : lnCancelAfter = Double.Parse(lsValue, CultureInfo.InvariantCulture) : i += 1
     Case "--ga"
      Dim laGA As String() = lsValue.Split(","c)
      Dim loGA As New pcGeneticOptParams
      ' For example, "--ga 50,20,10,X" sets InitSize 50, OptSize 20, MaxRuns 10 and Objective "X".
      ' Fewer than four parts throw IndexOutOfRangeException, which leads to the usage message.
      loGA.InitSize = Integer.Parse(laGA(0)) : loGA.OptSize = Integer.Parse(laGA(1)) : loGA.MaxRuns = Integer.Parse(laGA(2)) : loGA.Objective = laGA(3)
      If laGA.Length > 4 Then loGA.CustomerObjectiveID = Integer.Parse(laGA(4))
      loEnv.GeneticAlgParams = loGA
      i += 1
     Case "--wf"
      Dim laWF As String() = lsValue.Split(","c)
      Dim loWF As New pcWalkForwardParams
      loWF.BacktestPeriod = Integer.Parse(laWF(0)) : loWF.TradePeriod = Integer.Parse(laWF(1)) : loWF.Objective = laWF(2)
      loEnv.WalkForwardParams = loWF
      i += 1
     ' Any unrecognised argument ends in the usage message. A repeated option simply overwrites
     ' the earlier value.
     Case Else : Throw New ArgumentException()
    End Select
    i += 1
   End While
  Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is NullReferenceException
   Console.Error.WriteLine(USAGE)
   Return 1
  End Try

  Try
   If lnCancelAfter >= 0 Then
    ' Fires once, because the period is Timeout.Infinite, after the given seconds in milliseconds
    ' (2.5 gives 2500), and asks the running environment to cancel.
    Dim loTimer As New Timer(Sub(state) loEnv.Cancel(), Nothing, CInt(lnCancelAfter * 1000), Timeout.Infinite)
   End If
   loEnv.Run(New ConsoleProgress, Nothing, Nothing)
   Console.WriteLine("Execution {0}", loEnv.ExecutionID)
   For Each lnResultID As Integer In loEnv.ResultIDs
    ' Reads each stored result's summary row. Rows(0) expects the analysis row to exist.
    Dim loRow As System.Data.DataTable = dspDatabase.Query("SELECT net_profit, number_of_trades FROM analyses WHERE analysis_id = @p0", lnResultID)
    Console.WriteLine("Result {0}: net profit {1}, trades {2}", lnResultID,
                      Convert.ToDouble(loRow.Rows(0)(0)).ToString("F2", CultureInfo.InvariantCulture), loRow.Rows(0)(1))
    ' A genetic run's saved solution: its parameters, and a custom objective's name and value.
    If loEnv.AnalysisType = AnalysisType.Genetic Then
     ' Info returns an empty string when the row is absent, so a run without a custom objective
     ' prints only the parameters.
     Dim lsObjective As String = Info(lnResultID, "CUSTOMRESULTNAME")
     Console.WriteLine("  {0}{1}", Info(lnResultID, "Parameters"), If(lsObjective = "", "", ", " & lsObjective & " " & Info(lnResultID, "CUSTOMRESULT")))
    End If
   Next
   Return 0
  Catch ex As Exception
   ' Any failure during the run prints only its message and returns 1.
   Console.Error.WriteLine(ex.Message)
   Return 1
  End Try
 End Function

 ''' <summary>A value of the analysis_info table.</summary>
 Private Function Info(analysisID As Integer, name As String) As String
  Return Convert.ToString(dspDatabase.Scalar("SELECT value FROM analysis_info WHERE analysis_id = @p0 AND name = @p1", analysisID, name))
 End Function

 ''' <summary>A file that does not exist is created from the schema and demo.sql.</summary>
 Private Sub OpenDatabase(file As String)
  ' Existence is checked before FilePath is set, so that a missing file is known to be new.
  Dim lbNew As Boolean = Not IO.File.Exists(file)
  dspDatabase.FilePath = Path.GetFullPath(file)
  ' demo.sql is read from the program's own folder, not from the current directory.
  If lbNew Then dspDatabase.RunScript(IO.File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "demo.sql")))
 End Sub

 ''' <summary>Every instrument of every group of the portfolio.</summary>
 Private Function PortfolioSymbols(portfolio As dspPortfolio) As List(Of SymbolInfoRec)
  ' Flattens groups, then lists, then instruments, keeping that order. An instrument that appears
  ' in two lists or two groups yields one record for each appearance.
  Dim loSymbols As New List(Of SymbolInfoRec)
  For Each loGroup As dspSystemGroup In portfolio.SystemGroups
   For Each loList As dspInstrumentList In loGroup.InstrumentLists
    For Each loInstr As InstrumentRecord In loList.Instruments
     Dim loSym As New SymbolInfoRec
     loSym.iSystemGroupID = loGroup.DetailId
     loSym.iInstrumentID = loInstr.ID
     loSym.sSymbol = loInstr.Symbol
     loSym.sBaseCurrency = loInstr.BaseCurrency
     loSym.iCategoryID = loInstr.InstrumentCategory
     loSym.iPriceSourceID = loInstr.PriceSourceID
     loSymbols.Add(loSym)
    Next
   Next
  Next
  Return loSymbols
 End Function

End Module
