' The interfaces user plug-in DLLs implement. The library loads each class with Assembly.LoadFrom
' and calls it through these members.
Imports pmInterface.pmExData

Namespace pmInterface

 ''' <summary>A trading strategy written as a DLL.</summary>
 Public Interface IpmTrading
  Sub Initialize(groupID As Integer, strategyID As Integer)
  ''' <summary>
  ''' Each plug-in interface here lists its parameters as exParameterRecord entries, and
  ''' SetParameterValue takes a value by name. The value is a String here and in the ranking and
  ''' portfolio-stop interfaces, but an Object in IpmMoneyManagement.
  ''' </summary>
  ReadOnly Property ParameterList As exParameterRecord()
  ReadOnly Property Descr As String
  Sub SetParameterValue(name As String, value As String)
  Sub Terminate()
 End Interface

 ''' <summary>Sizes an order: ApplyMM returns the quantity for the bars handed over just before.</summary>
 Public Interface IpmMoneyManagement
  ''' <summary>
  ''' pmMoneyManagementBase implements every member below as MustOverride. It also adds Initialize
  ''' and EnableQALogging, which callers reach through that base class because this interface does
  ''' not declare them.
  ''' </summary>
  ReadOnly Property Name As String
  ReadOnly Property ParameterList As exParameterRecord()
  ReadOnly Property BarsRequired As Integer
  Sub SetParameterValue(name As String, value As Object)
  Sub SetMoneyManagementPriceBars(bars As List(Of exPriceBarRecord), instrument As exInstrumentRecord, currentBar As Integer)
  ''' <summary>
  ''' ApplyMM takes no bars itself; the bars and instrument arrive only through
  ''' SetMoneyManagementPriceBars. The quantity comes back in exMMResultRecord.MMContracts.
  ''' </summary>
  Function ApplyMM(fillPrice As Double, equity As Double, exchangeRate As Double) As exMMResultRecord
 End Interface

 ''' <summary>Computes one ranking value per symbol from its bars (and optional reference series).</summary>
 Public Interface IpmRankingCalculation
  ReadOnly Property Name As String
  ReadOnly Property Description As String
  ReadOnly Property ParameterList As exParameterRecord()
  ReadOnly Property BarsRequired As Integer
  ReadOnly Property Compression As Integer
  ReadOnly Property MinuteBars As Integer
  ReadOnly Property CalcCompression As Integer
  ReadOnly Property CalcMinuteBars As Integer
  ReadOnly Property FilterMethod As Integer
  ReadOnly Property FilterLimit As Double
  ReadOnly Property HighValuesAreBetter As Boolean
  ReadOnly Property PerformanceCalculationsEnabled As Boolean
  ReadOnly Property RefDataSeriesList As List(Of Integer)
  ''' <summary>
  ''' This is a property, so callers read the ranking value without passing arguments. The symbol's
  ''' bars, performance and variables reach the plug-in only through the Set members below.
  ''' </summary>
  ReadOnly Property GetRankingValue As Double
  ''' <summary>
  ''' GetSysGroupVariables pairs with SetSysGroupVariables, as GetPortfolioVariables does with
  ''' SetPortfolioVariables. Variables go in and come back out as exVariableValue arrays, so the
  ''' caller holds the values between calls.
  ''' </summary>
  ReadOnly Property GetSysGroupVariables As exVariableValue()
  ReadOnly Property GetPortfolioVariables As exVariableValue()
  ReadOnly Property TraceValues As exTraceValue()
  Sub Initialize(groupID As Integer)
  Sub EnableQALog(logFile As String)
  Sub SetParameterValue(name As String, value As String)
  Sub InitializeSymbolPerformance()
  Sub SetSymbolPerformance(performance As exStrategyGroupSymbolPerformanceRecord)
  Sub SetRankingPriceBars(bars As List(Of exPriceBarRecord), instrument As exInstrumentRecord, currentBar As Integer)
  ''' <summary>
  ''' Reference bars are keyed by an Integer series number, the same type as the entries of
  ''' RefDataSeriesList, and by the symbol.
  ''' </summary>
  Sub SetReferencePriceBars(dataSeries As Integer, symbol As String, bars As List(Of exPriceBarRecord))
  Sub SetPortfolioVariables(vars As exVariableValue())
  Sub SetSysGroupVariables(vars As exVariableValue())
  Function AllowTrading() As Boolean
 End Interface

 ''' <summary>A portfolio stop: watches portfolio equity bar by bar and may block trading.</summary>
 Public Interface IpmPortfolioStopCalculation
  ReadOnly Property Name As String
  ReadOnly Property Description As String
  ReadOnly Property ParameterList As exParameterRecord()
  ReadOnly Property TraceValues As exTraceValue()
  ReadOnly Property BlockTrading As Boolean
  ReadOnly Property FirstBarOfPeriod As Boolean
  Sub Initialize()
  Sub SetParameterValue(name As String, value As String)
  Sub SetCurrentPortStopDate(barDate As Date)
  ''' <summary>
  ''' ProcessPortfolioBar takes one bar's equity record and returns a String. Whether trading is
  ''' blocked is read separately from BlockTrading.
  ''' </summary>
  Function ProcessPortfolioBar(equity As exPortfolioEquityRecord) As String
 End Interface

 ''' <summary>A custom optimization objective computed from the results it asks for.</summary>
 Public Interface IpmCustomObjectiveVariable
  ReadOnly Property Name As String
  ReadOnly Property Description As String
  ''' <summary>
  ''' Each Required flag matches a WriteOnly Set property below for the same data. Trade and
  ''' periodic results arrive as one record each, and daily to annual returns as exPeriodReturn
  ''' arrays.
  ''' </summary>
  ReadOnly Property TradeResultsRequired As Boolean
  ReadOnly Property PeriodicResultsRequired As Boolean
  ReadOnly Property DailyReturnsRequired As Boolean
  ReadOnly Property WeeklyReturnsRequired As Boolean
  ReadOnly Property MonthlyReturnsRequired As Boolean
  ReadOnly Property AnnualReturnsRequired As Boolean
  WriteOnly Property SetTradeResults As exTradeResultRecord
  WriteOnly Property SetPeriodicResults As exPeriodResult
  WriteOnly Property SetDailyReturns As exPeriodReturn()
  WriteOnly Property SetWeeklyReturns As exPeriodReturn()
  WriteOnly Property SetMonthlyReturns As exPeriodReturn()
  WriteOnly Property SetAnnualReturns As exPeriodReturn()
  Sub Initialize(executionID As Integer, analysisID As Integer, portfolioName As String, analysisName As String)
  Function CalcObjective() As Double
 End Interface

 ''' <summary>A group allocation component.</summary>
 Public Interface IpmGroupAllocation
  ''' <summary>
  ''' This interface declares only a name and a description, and exchanges nothing else.
  ''' </summary>
  ReadOnly Property Name As String
  ReadOnly Property Descr As String
 End Interface

End Namespace
