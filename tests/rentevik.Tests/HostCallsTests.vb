Imports System.Data
Imports System.IO
Imports pmDataSetProviders
Imports pmInterface
Imports pmInterface.pmExData
Imports pmStruct.pmData
Imports Xunit

' The public calls a host makes outside a run. Plug-ins are the small classes below, loaded from this
' test assembly as a user's DLL would be.
Public Class HostCallsTests

 ''' <summary>
 ''' The test assembly's own file path, given to the host as the DLL name so that it loads the
 ''' plug-in classes at the end of this file as it would load a user's DLL.
 ''' </summary>
 Private ReadOnly mPluginPath As String = GetType(HostCallsTests).Assembly.Location

 ''' <summary>
 ''' xUnit makes a new instance for each test, so each test gets its own database file under the
 ''' temp folder. The GUID in "N" format adds 32 hex digits without dashes, which keeps file names
 ''' from colliding between tests.
 ''' </summary>
 Public Sub New()
  dspDatabase.FilePath = Path.Combine(Path.GetTempPath(), "host-calls-" & Guid.NewGuid().ToString("N") & ".db")
 End Sub

 ''' <summary>
 ''' Friend and Shared so that the plug-in classes below can build their parameter lists with it.
 ''' The description comes from the name: Parm("Length", EX_REAL_PARAM, 10) gives Description
 ''' "Length setting".
 ''' </summary>
 Friend Shared Function Parm(name As String, type As exParamType, value As Object) As exParameterRecord
  Return New exParameterRecord With {.Name = name, .Description = name & " setting", .PType = type, .Value = value}
 End Function

 ''' <summary>
 ''' Every user function built here declares a Numeric return type, so the checks below only
 ''' exercise names and code.
 ''' </summary>
 Private Shared Function UF(name As String, code As String) As UserFunctionRecord
  Return New UserFunctionRecord With {.Name = name, .FunctionCode = code, .ReturnType = "Numeric"}
 End Function

 <Fact>
 Public Sub UserFunctionsAreCheckedAndReservedNamesDropped()
  ' "Close" takes the name of a built-in price series. MyRange uses only built-ins and ends with a
  ' brace comment. Twice calls MyRange, so a function may call another one from the same library.
  Dim loLib As New DummyUserFunctionLibrary(AppContext.BaseDirectory, {UF("Close", "Close = Open;"),
   UF("MyRange", "MyRange = Highest(High, 10) - Lowest(Low, 10); { range }"),
   UF("Twice", "Inputs: Len(NumericSimple); Twice = 2 * MyRange(Len);")})

  ' The reserved name is dropped from the library rather than raising an error.
  Assert.False(loLib.ProvidesFunction("Close"))
  ' Lookup ignores case: "twice" finds the function declared as "Twice".
  Assert.True(loLib.ProvidesFunction("twice"))
  ' New code may call both a library function (MyRange) and a built-in (Average).
  Assert.True(loLib.VerifyFunction("Spread", "Spread = MyRange(3) - Average(Close, 3);"))
  ' A call to an unknown function is refused, and the exception message names that function.
  Assert.Contains("Missing", Assert.Throws(Of Exception)(Function() loLib.VerifyFunction("Bad", "Bad = Missing(3);")).Message)
  Assert.Contains("parentheses", Assert.Throws(Of Exception)(Function() loLib.VerifyFunction("Half", "Half = (Open + Close / 2;")).Message)
  Assert.Contains("no code", Assert.Throws(Of Exception)(Function() loLib.VerifyFunction("Empty", "")).Message)
 End Sub

 <Fact>
 Public Sub DllStrategyGivesParametersAndDescription()
  ' The type name in lower case is still taken as a DLL strategy.
  Dim loStrategy As New pcStrategy("dll_interface", "1", mPluginPath, GetType(HostTradingPlugin).FullName)

  ' The description is the plug-in's Descr, read through the DLL.
  Assert.Equal("Crossover on the close", loStrategy.Description)
  ' Parameters keep the plug-in's order.
  Assert.Equal({"Length", "Side"}, loStrategy.Parameters.Select(Function(p) p.Name))
  ' The plug-in's whole number 10 is held as a Long.
  Assert.Equal(10L, loStrategy.Parameters(0).Value)
  ' EX_STRING_PARAM maps to CHARACTER, just as EX_REAL_PARAM maps to NUMERIC in the next test.
  Assert.Equal(enumParamType.CHARACTER, loStrategy.Parameters(1).Type)
 End Sub

 <Fact>
 Public Sub PortfolioStopTakesParameterUpdates()
  ' The argument order here is ID, class, then DLL path, unlike pcStrategy, which takes the path
  ' before the class.
  Dim loStop As New pcPortfolioStop(3, GetType(HostStopPlugin).FullName, mPluginPath)
  Assert.Equal("Drawdown stop", loStop.Name)
  Assert.Equal(enumParamType.NUMERIC, loStop.Parameters(0).Type)

  ' Text for a numeric parameter is refused.
  Assert.Throws(Of ArgumentException)(Sub() loStop.UpdateParameter("MaxDrawdown", "lots"))
  ' The name is matched without regard to case. HostStopPlugin.SetParameterValue also compares
  ' ignoring case, so mMax changes from 10 to 15.
  loStop.UpdateParameter("maxdrawdown", "15")

  ' The saved record reads the plug-in again after the update. Its description is built from mMax,
  ' so "15%" proves the value reached the plug-in.
  Dim loSaved As PortfolioStopStrategy = loStop.ConvertToPortfolioStopStrategy()
  Assert.Equal(3, loSaved.ComponentID)
  Assert.Equal("Stops at 15% drawdown", loSaved.ComponentDescr)
  Assert.Equal("MaxDrawdown", loSaved.Parms(0).Name)
  ' "15" is stored as the Long 15, not as text.
  Assert.Equal(15L, loSaved.Parms(0).Value)
 End Sub

 <Fact>
 Public Sub RankingInitReadsTheCalculationDefaults()
  Dim lsClass As String = GetType(HostRankingPlugin).FullName
  ' A DLL name that does not exist is reported as such.
  Assert.Throws(Of pcRanking.DLLNameNotFoundException)(Sub() Call New pcRanking(4, lsClass, Path.Combine(Path.GetTempPath(), "no-such-ranking.dll")).Init())

  ' The same class with the real DLL path, after the missing-file case above.
  Dim loRanking As New pcRanking(4, lsClass, mPluginPath)
  loRanking.Init()

  Assert.Equal("Momentum", loRanking.StrategyValues.ComponentName)
  ' 21 is the plug-in's BarsRequired: mLookback 20 + 1.
  Assert.Equal(21, loRanking.RankingBarsRequired)
  ' eptIntegerNonneg passes through unchanged.
  Assert.Equal(enumParamType.eptIntegerNonneg, loRanking.StrategyValues.Parms(0).Type)
  ' The plug-in's eptBooleanT is mapped to TrueFalse.
  Assert.Equal(enumParamType.TrueFalse, loRanking.Parameters(1).Type)
  ' Lookback's Integer 20 comes back as a Long.
  Assert.Equal(20L, loRanking.Parameters(0).Value)
 End Sub

 <Fact>
 Public Sub DefaultMoneyManagementObjectComesFromTheComponentsTable()
  ' Component 5 names this assembly and the money plug-in class. Component 6 names the same DLL
  ' with an empty class.
  dspDatabase.Execute("INSERT INTO components (component_id, name, type, dll_name, dll_class) VALUES (5, 'Risk', 2, @p0, @p1)", mPluginPath, GetType(HostMoneyPlugin).FullName)
  dspDatabase.Execute("INSERT INTO components (component_id, name, type, dll_name, dll_class) VALUES (6, 'No class', 2, @p0, '')", mPluginPath)

  ' The object is looked up by component ID in the components table and loaded from the DLL and
  ' class of that row.
  Dim loMM As MoneyManager = pcMoneyManagement.GetDefaultMMObject(5)
  Assert.Equal("Fixed risk", loMM.Name)
  Assert.Equal("RiskPct", loMM.MMParameters(0).Name)
  ' The plug-in's default mRisk of 2 is held as a Long.
  Assert.Equal(2L, loMM.MMParameters(0).Value)
  ' An empty class name makes the component invalid.
  Assert.Throws(Of pmError.Exceptions.DLLNameInvalidException)(Function() pcMoneyManagement.GetDefaultMMObject(6))
 End Sub

 <Fact>
 Public Sub ParameterChecksAndXml()
  ' A negative decimal passes the numeric check.
  Assert.True(pcParameter.IsValueOfType("-12.5", enumParamType.NUMERIC))
  ' An empty string is not a valid CHARACTER value.
  Assert.False(pcParameter.IsValueOfType("", enumParamType.CHARACTER))
  ' Receives the error message from IsValidParameterValue, which is passed ByRef.
  Dim lsMsg As String = Nothing
  ' "yes" is not accepted as TrueFalse, and the message names the parameter.
  Assert.False(pcParameter.IsValidParameterValue("Flag", enumParamType.TrueFalse, "yes", False, lsMsg))
  Assert.Contains("Flag", lsMsg)
  ' Surrounding spaces are ignored, so " true " passes.
  Assert.True(pcParameter.IsValidParameterValue("Flag", enumParamType.TrueFalse, " true ", False, lsMsg))
  Assert.Equal(enumParamType.TrueFalse, pcParameter.ConvertStringToParamType("TrueFalse"))
  ' A type name with no matching member throws InvalidCastException rather than returning a
  ' default.
  Assert.Throws(Of InvalidCastException)(Function() pcParameter.ConvertStringToParamType("Integer"))

  ' The second parameter has no Description, and its Value "Close" is text for a Numeric type.
  Dim lsXml As String = "<Parameters><Parameter Name=""Length"" Description=""Bars"" Type=""Numeric"" Value=""10""/>" &
   "<Parameter Name=""Price"" Type=""Numeric"" Value=""Close""/></Parameters>"
  Dim laParms As pcParameter() = pcParameter.XmlToParameterArray(Xml.XmlReader.Create(New StringReader(lsXml)))
  Assert.Equal(2, laParms.Length)
  ' "10" is parsed into the Long 10.
  Assert.Equal(10L, laParms(0).Value)
  ' Text for a numeric parameter becomes an expression.
  Assert.Equal(enumParamType.EXPRESSION, laParms(1).Type)
  ' Constraint XML without a Constraint element gives no constraint, and returns.
  Dim loConstraint = Threading.Tasks.Task.Run(Function() New ConstraintMaker().GetConstraint("<Constraints/>"))
  ' Wait with a timeout, so a GetConstraint that never returns fails the test instead of hanging
  ' the run.
  Assert.True(loConstraint.Wait(5000))
  Assert.Null(loConstraint.Result)
  ' Saved constraint XML may begin with a declaration; its parameters still load.
  Dim loMax = New ConstraintMaker().GetConstraint("<?xml version=""1.0""?>" & vbLf & "<Constraint Type=""Maximum Number of Open Positions""><Parameters>" &
   "<Parameter Name=""" & pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_LIMIT & """ Type=""LongParam"" Value=""3""/></Parameters></Constraint>")
  ' The value is converted to Double because the stored type of a LongParam value may not be
  ' Double.
  Assert.Equal(3.0, Convert.ToDouble(loMax.Parameters(0).Value))
 End Sub

 <Fact>
 Public Sub TradeResultsSumCommissionsAndOpenProfit()
  ' All columns are typed Object, so a DBNull commission and mixed number types can be stored in
  ' the same column.
  Dim loTrades As New DataTable
  For Each lsName As String In {"TradeDate", "SignalDate", "Symbol", "InstrumentCategory", "AssetClass", "Type", "Price", "Quantity",
    "Commissions", "Profit", "PctProfit", "Bars", "Efficiency", "EntryEfficiency", "ExitEfficiency", "Drawdown", "DrawdownDate",
    "DrawdownPct", "DrawdownPctDate", "Runup", "RunupDate", "RunupPct", "RunupPctDate", "HighPrice", "LowPrice", "OpenPrice",
    "TimeInTrade", "TradeNumber", "Strategy", "SubStrategy", "InstrumentID", "MoneyManagementInfo", "MoneyManagementStrategy", "ConstraintInfo"}
   loTrades.Columns.Add(lsName, GetType(Object))
  Next
  ' Two rows of the same trade (number 1, instrument 5): one with a commission of 2.5 and one with
  ' none.
  For Each lnCommission As Object In {2.5, DBNull.Value}
   Dim loRow As DataRow = loTrades.NewRow()
   loRow("Symbol") = "ABC" : loRow("InstrumentID") = 5 : loRow("TradeNumber") = 1 : loRow("Price") = 20.0 : loRow("Quantity") = 100
   loRow("Commissions") = lnCommission   ' the second trade's commission is empty
   loTrades.Rows.Add(loRow)
  Next
  Dim loPositions As New DataTable
  For Each lsName As String In {"PositionID", "InstrumentID", "IsOpen", "OpenProfit"}
   loPositions.Columns.Add(lsName, GetType(Object))
  Next
  ' One open position (IsOpen 1) on instrument 5 with an open profit of 100.
  loPositions.Rows.Add(1, 5, 1, 100.0)

  ' The culture is given explicitly, so number handling does not depend on the machine.
  Dim loCalc As New pcCalculations(Globalization.CultureInfo.GetCultureInfo("en-US"))
  Dim laResults As List(Of TradeResultRecord) = loCalc.ConvertTradeResults(loTrades, loPositions)
  Assert.Equal(2, laResults.Count)
  ' Index 0 is read below as the total (loTotal), and index 1 as the ABC record.
  Assert.Equal("ABC", laResults(1).Symbol)
  ' The DBNull commission counts as zero: 2.5 + 0 = 2.5.
  Assert.Equal(2.5, laResults(0).CommissionPaid)
  ' 97.5 matches the position's open profit of 100 less the 2.5 commission.
  Assert.Equal(97.5, laResults(1).OpenPositionProfit)

  ' Once the position is marked closed, it adds no open profit.
  loPositions.Rows(0)("IsOpen") = 0
  Assert.Equal(0.0, loCalc.ConvertTradeResults(loTrades, loPositions)(0).OpenPositionProfit)
  ' A row whose Type is an exit closes a trade.
  loTrades.Rows(1)("Type") = "Long Exit" : loTrades.Rows(1)("Profit") = 150.0
  Dim loTotal As TradeResultRecord = loCalc.ConvertTradeResults(loTrades, loPositions)(0)
  ' The exit row makes one trade, and NetProfit is its Profit of 150, with the 2.5 commission not
  ' taken off.
  Assert.Equal(1, loTotal.NumTrades)
  Assert.Equal(150.0, loTotal.NetProfit)
 End Sub

End Class

''' <summary>
''' Only Descr and ParameterList are read by the host calls above; the life-cycle members do
''' nothing.
''' </summary>
Public Class HostTradingPlugin
 Implements IpmTrading
 Public ReadOnly Property Descr As String = "Crossover on the close" Implements IpmTrading.Descr
 Public ReadOnly Property ParameterList As exParameterRecord() Implements IpmTrading.ParameterList
  Get
   ' A new array on each read, so callers cannot change the plug-in's defaults.
   Return {HostCallsTests.Parm("Length", exParamType.EX_REAL_PARAM, 10), HostCallsTests.Parm("Side", exParamType.EX_STRING_PARAM, "Long")}
  End Get
 End Property
 Public Sub Initialize(groupID As Integer, strategyID As Integer) Implements IpmTrading.Initialize : End Sub
 Public Sub SetParameterValue(name As String, value As String) Implements IpmTrading.SetParameterValue : End Sub
 Public Sub Terminate() Implements IpmTrading.Terminate : End Sub
End Class

Public Class HostStopPlugin
 Implements IpmPortfolioStopCalculation
 ''' <summary>
 ''' Shared by Description and ParameterList, so one SetParameterValue call changes both.
 ''' </summary>
 Private mMax As Double = 10
 Public ReadOnly Property Name As String = "Drawdown stop" Implements IpmPortfolioStopCalculation.Name
 Public ReadOnly Property Description As String Implements IpmPortfolioStopCalculation.Description
  Get
   ' Concatenation formats the Double, so 15 gives "Stops at 15% drawdown".
   Return "Stops at " & mMax & "% drawdown"
  End Get
 End Property
 Public ReadOnly Property ParameterList As exParameterRecord() Implements IpmPortfolioStopCalculation.ParameterList
  Get
   Return {HostCallsTests.Parm("MaxDrawdown", exParamType.EX_REAL_PARAM, mMax)}
  End Get
 End Property
 ''' <summary>
 ''' These run-time members are left at their default values; no test here reads them.
 ''' </summary>
 Public ReadOnly Property TraceValues As exTraceValue() Implements IpmPortfolioStopCalculation.TraceValues
 Public ReadOnly Property BlockTrading As Boolean Implements IpmPortfolioStopCalculation.BlockTrading
 Public ReadOnly Property FirstBarOfPeriod As Boolean Implements IpmPortfolioStopCalculation.FirstBarOfPeriod
 Public Sub Initialize() Implements IpmPortfolioStopCalculation.Initialize : End Sub
 Public Sub SetParameterValue(name As String, value As String) Implements IpmPortfolioStopCalculation.SetParameterValue
  ' Any other name is ignored.
  If String.Compare(name, "MaxDrawdown", True) = 0 Then mMax = CDbl(value)
 End Sub
 Public Sub SetCurrentPortStopDate(barDate As Date) Implements IpmPortfolioStopCalculation.SetCurrentPortStopDate : End Sub
 Public Function ProcessPortfolioBar(equity As exPortfolioEquityRecord) As String Implements IpmPortfolioStopCalculation.ProcessPortfolioBar
  ' The empty string is returned on every bar.
  Return ""
 End Function
End Class

Public Class HostRankingPlugin
 Implements IpmRankingCalculation
 ''' <summary>
 ''' Read by both ParameterList and BarsRequired.
 ''' </summary>
 Private mLookback As Integer = 20
 Public ReadOnly Property Name As String = "Momentum" Implements IpmRankingCalculation.Name
 Public ReadOnly Property Description As String = "Change over the lookback" Implements IpmRankingCalculation.Description
 Public ReadOnly Property ParameterList As exParameterRecord() Implements IpmRankingCalculation.ParameterList
  Get
   Return {HostCallsTests.Parm("Lookback", exParamType.eptIntegerNonneg, mLookback), HostCallsTests.Parm("2PassRanking", exParamType.eptBooleanT, False)}
  End Get
 End Property
 Public ReadOnly Property BarsRequired As Integer Implements IpmRankingCalculation.BarsRequired
  Get
   ' One bar more than the lookback: 20 gives 21.
   Return mLookback + 1
  End Get
 End Property
 Public ReadOnly Property Compression As Integer Implements IpmRankingCalculation.Compression
 Public ReadOnly Property MinuteBars As Integer Implements IpmRankingCalculation.MinuteBars
 Public ReadOnly Property CalcCompression As Integer Implements IpmRankingCalculation.CalcCompression
 Public ReadOnly Property CalcMinuteBars As Integer Implements IpmRankingCalculation.CalcMinuteBars
 Public ReadOnly Property FilterMethod As Integer Implements IpmRankingCalculation.FilterMethod
 Public ReadOnly Property FilterLimit As Double Implements IpmRankingCalculation.FilterLimit
 ''' <summary>
 ''' The only run-time property here given a non-default value.
 ''' </summary>
 Public ReadOnly Property HighValuesAreBetter As Boolean = True Implements IpmRankingCalculation.HighValuesAreBetter
 Public ReadOnly Property PerformanceCalculationsEnabled As Boolean Implements IpmRankingCalculation.PerformanceCalculationsEnabled
 Public ReadOnly Property RefDataSeriesList As New List(Of Integer) Implements IpmRankingCalculation.RefDataSeriesList
 Public ReadOnly Property GetRankingValue As Double Implements IpmRankingCalculation.GetRankingValue
 Public ReadOnly Property GetSysGroupVariables As exVariableValue() Implements IpmRankingCalculation.GetSysGroupVariables
 Public ReadOnly Property GetPortfolioVariables As exVariableValue() Implements IpmRankingCalculation.GetPortfolioVariables
 Public ReadOnly Property TraceValues As exTraceValue() Implements IpmRankingCalculation.TraceValues
 Public Sub Initialize(groupID As Integer) Implements IpmRankingCalculation.Initialize : End Sub
 Public Sub EnableQALog(logFile As String) Implements IpmRankingCalculation.EnableQALog : End Sub
 Public Sub SetParameterValue(name As String, value As String) Implements IpmRankingCalculation.SetParameterValue
  ' Only Lookback is stored; 2PassRanking updates are ignored.
  If String.Compare(name, "Lookback", True) = 0 Then mLookback = CInt(value)
 End Sub
 Public Sub InitializeSymbolPerformance() Implements IpmRankingCalculation.InitializeSymbolPerformance : End Sub
 Public Sub SetSymbolPerformance(performance As exStrategyGroupSymbolPerformanceRecord) Implements IpmRankingCalculation.SetSymbolPerformance : End Sub
 Public Sub SetRankingPriceBars(bars As List(Of exPriceBarRecord), instrument As exInstrumentRecord, currentBar As Integer) Implements IpmRankingCalculation.SetRankingPriceBars : End Sub
 Public Sub SetReferencePriceBars(dataSeries As Integer, symbol As String, bars As List(Of exPriceBarRecord)) Implements IpmRankingCalculation.SetReferencePriceBars : End Sub
 Public Sub SetPortfolioVariables(vars As exVariableValue()) Implements IpmRankingCalculation.SetPortfolioVariables : End Sub
 Public Sub SetSysGroupVariables(vars As exVariableValue()) Implements IpmRankingCalculation.SetSysGroupVariables : End Sub
 Public Function AllowTrading() As Boolean Implements IpmRankingCalculation.AllowTrading
  ' Trading is allowed on every call.
  Return True
 End Function
End Class

Public Class HostMoneyPlugin
 Inherits pmMoneyManagementBase
 Private mRisk As Double = 2
 Public Overrides ReadOnly Property Name As String
  Get
   Return "Fixed risk"
  End Get
 End Property
 Public Overrides ReadOnly Property ParameterList As exParameterRecord()
  Get
   Return {HostCallsTests.Parm("RiskPct", exParamType.EX_REAL_PARAM, mRisk)}
  End Get
 End Property
 Public Overrides ReadOnly Property BarsRequired As Integer
  Get
   Return 0
  End Get
 End Property
 Public Overrides Sub SetParameterValue(name As String, value As Object)
  ' The name is not checked: any parameter update sets mRisk.
  mRisk = CDbl(value)
 End Sub
 Public Overrides Sub SetMoneyManagementPriceBars(bars As List(Of exPriceBarRecord), instrument As exInstrumentRecord, currentBar As Integer)
 End Sub
 Public Overrides Function ApplyMM(fillPrice As Double, equity As Double, exchangeRate As Double) As exMMResultRecord
  ' Shares are rounded down. Equity 100000, risk 2, fill 20, rate 1: 100000 × 2 / 100 = 2000, and
  ' 2000 / 20 = 100 contracts.
  Return New exMMResultRecord With {.MMContracts = Math.Floor(equity * mRisk / 100 / (fillPrice * exchangeRate)), .MMInfo = "risk " & mRisk & "%"}
 End Function
End Class
