Imports System.Globalization
Imports pmInterface
Imports pmInterface.pmExData

' Small user components handed to the backtest from the test assembly, as a user's own DLL would be
' (a components row names this assembly's file and the class).

''' <summary>Money management: buys as many whole shares as Percent % of the equity pays for at the fill
''' price (converted); none (the order is refused) when that is less than one.</summary>
Public Class PercentOfEquityMM
 Inherits pmMoneyManagementBase

 ''' <summary>
 ''' At 1 until SetParameterValue changes it, so an unset strategy spends 1% of equity.
 ''' </summary>
 Private mPercent As Double = 1

 Public Overrides ReadOnly Property Name As String = "Percent of equity"
 ''' <summary>
 ''' No price history is needed, and SetMoneyManagementPriceBars ignores the bars it is given.
 ''' </summary>
 Public Overrides ReadOnly Property BarsRequired As Integer = 0

 Public Overrides ReadOnly Property ParameterList As exParameterRecord()
  Get
   ' Reports the current value, so after SetParameterValue("Percent", 5) the list shows 5.
   Return {New exParameterRecord With {.Name = "Percent", .PType = exParamType.EX_REAL_PARAM, .Value = mPercent}}
  End Get
 End Property

 Public Overrides Sub SetParameterValue(name As String, value As Object)
  ' The exact, case-sensitive name "Percent" is the only one that has an effect; a string value
  ' such as "2.5" is read with the invariant culture, whatever the user's culture.
  If name = "Percent" Then mPercent = Convert.ToDouble(value, CultureInfo.InvariantCulture)
 End Sub

 Public Overrides Sub SetMoneyManagementPriceBars(bars As List(Of exPriceBarRecord), instrument As exInstrumentRecord, currentBar As Integer)
 End Sub

 Public Overrides Function ApplyMM(fillPrice As Double, equity As Double, exchangeRate As Double) As exMMResultRecord
  ' Each share costs fillPrice * exchangeRate in equity's currency. Equity 100000 at 1% gives
  ' 1000; at fill 30 and rate 1 that is Floor(33.33) = 33 shares, and at fill 50 and rate 1.1 it
  ' is Floor(1000 / 55) = 18. A budget below one share's cost floors to 0.
  Dim lnShares As Double = Math.Floor(equity * mPercent / 100 / (fillPrice * exchangeRate))
  ' MMInfo records the inputs, for example "1% of 100000".
  Return New exMMResultRecord With {.MMContracts = lnShares, .MMInfo = String.Format(CultureInfo.InvariantCulture, "{0}% of {1}", mPercent, equity)}
 End Function

End Class

''' <summary>Portfolio stop: once the portfolio's equity is below Floor it blocks trading for good.</summary>
Public Class EquityFloorStop
 Implements IpmPortfolioStopCalculation

 ''' <summary>
 ''' Stays 0 until a Floor parameter arrives, so by default trading is blocked only once equity
 ''' drops below zero.
 ''' </summary>
 Private mFloor As Double
 ''' <summary>
 ''' A latch: set in ProcessPortfolioBar and cleared only in Initialize.
 ''' </summary>
 Private mBlocked As Boolean
 Private mEquity As Double

 Public ReadOnly Property Name As String = "Equity floor" Implements IpmPortfolioStopCalculation.Name
 Public ReadOnly Property Description As String = "Blocks trading below an equity floor" Implements IpmPortfolioStopCalculation.Description
 Public ReadOnly Property FirstBarOfPeriod As Boolean = False Implements IpmPortfolioStopCalculation.FirstBarOfPeriod

 Public ReadOnly Property ParameterList As exParameterRecord() Implements IpmPortfolioStopCalculation.ParameterList
  Get
   Return {New exParameterRecord With {.Name = "Floor", .PType = exParamType.EX_REAL_PARAM, .Value = mFloor}}
  End Get
 End Property

 Public ReadOnly Property TraceValues As exTraceValue() Implements IpmPortfolioStopCalculation.TraceValues
  Get
   ' Shows the equity from the last ProcessPortfolioBar call, or 0 before the first one.
   Return {New exTraceValue With {.VarName = "Equity", .VarValue = mEquity.ToString(CultureInfo.InvariantCulture)}}
  End Get
 End Property

 Public ReadOnly Property BlockTrading As Boolean Implements IpmPortfolioStopCalculation.BlockTrading
  Get
   Return mBlocked
  End Get
 End Property

 Public Sub Initialize() Implements IpmPortfolioStopCalculation.Initialize
  ' Only the latch is reset; the floor and the last equity are kept across runs.
  mBlocked = False
 End Sub

 Public Sub SetParameterValue(name As String, value As String) Implements IpmPortfolioStopCalculation.SetParameterValue
  ' Double.Parse with the invariant culture expects a decimal point ("900.5") and throws on text
  ' that is not a number.
  If name = "Floor" Then mFloor = Double.Parse(value, CultureInfo.InvariantCulture)
 End Sub

 ''' <summary>
 ''' The date is not needed, because ProcessPortfolioBar takes the date from the equity record.
 ''' </summary>
 Public Sub SetCurrentPortStopDate(barDate As Date) Implements IpmPortfolioStopCalculation.SetCurrentPortStopDate
 End Sub

 Public Function ProcessPortfolioBar(equity As exPortfolioEquityRecord) As String Implements IpmPortfolioStopCalculation.ProcessPortfolioBar
  mEquity = equity.Equity
  ' The comparison is strict, so with a floor of 900 an equity of 900 does not block but 899.99
  ' does; a later recovery above the floor leaves the block in place.
  If mEquity < mFloor Then mBlocked = True
  Return String.Format(CultureInfo.InvariantCulture, "equity {0} on {1:yyyy-MM-dd}", mEquity, equity.BarDate)
 End Function

End Class

''' <summary>Ranking: each symbol's value is its last close (high values are better), ranked daily on the
''' group's own bars; every symbol may trade, so only the group's filter limits them.</summary>
Public Class LastCloseRanking
 Implements IpmRankingCalculation

 ''' <summary>
 ''' The close of the newest bar seen, returned as the ranking value.
 ''' </summary>
 Private mClose As Double

 Public ReadOnly Property Name As String = "Last close" Implements IpmRankingCalculation.Name
 Public ReadOnly Property Description As String = "Ranks by the last close" Implements IpmRankingCalculation.Description
 Public ReadOnly Property ParameterList As exParameterRecord() = {} Implements IpmRankingCalculation.ParameterList
 ''' <summary>
 ''' One bar is enough, because SetRankingPriceBars reads only the last one.
 ''' </summary>
 Public ReadOnly Property BarsRequired As Integer = 1 Implements IpmRankingCalculation.BarsRequired
 Public ReadOnly Property Compression As Integer = pmStruct.pmData.conBarUnit.Daily Implements IpmRankingCalculation.Compression
 Public ReadOnly Property MinuteBars As Integer = 0 Implements IpmRankingCalculation.MinuteBars
 Public ReadOnly Property CalcCompression As Integer = pmStruct.pmData.enumCompressionTypes.Daily Implements IpmRankingCalculation.CalcCompression
 Public ReadOnly Property CalcMinuteBars As Integer = 0 Implements IpmRankingCalculation.CalcMinuteBars
 Public ReadOnly Property FilterMethod As Integer = 0 Implements IpmRankingCalculation.FilterMethod
 Public ReadOnly Property FilterLimit As Double = 0 Implements IpmRankingCalculation.FilterLimit
 Public ReadOnly Property HighValuesAreBetter As Boolean = True Implements IpmRankingCalculation.HighValuesAreBetter
 Public ReadOnly Property PerformanceCalculationsEnabled As Boolean = False Implements IpmRankingCalculation.PerformanceCalculationsEnabled
 Public ReadOnly Property RefDataSeriesList As New List(Of Integer) Implements IpmRankingCalculation.RefDataSeriesList
 Public ReadOnly Property GetSysGroupVariables As exVariableValue() = {} Implements IpmRankingCalculation.GetSysGroupVariables
 Public ReadOnly Property GetPortfolioVariables As exVariableValue() = {} Implements IpmRankingCalculation.GetPortfolioVariables

 Public ReadOnly Property GetRankingValue As Double Implements IpmRankingCalculation.GetRankingValue
  Get
   ' Stays 0 until SetRankingPriceBars has been called.
   Return mClose
  End Get
 End Property

 Public ReadOnly Property TraceValues As exTraceValue() Implements IpmRankingCalculation.TraceValues
  Get
   Return {New exTraceValue With {.VarName = "Close", .VarValue = mClose.ToString(CultureInfo.InvariantCulture)}}
  End Get
 End Property

 ''' <summary>
 ''' This and the following empty members satisfy the interface; the ranking uses no parameters,
 ''' variables, reference series or symbol performance.
 ''' </summary>
 Public Sub Initialize(groupID As Integer) Implements IpmRankingCalculation.Initialize
 End Sub
 Public Sub EnableQALog(logFile As String) Implements IpmRankingCalculation.EnableQALog
 End Sub
 Public Sub SetParameterValue(name As String, value As String) Implements IpmRankingCalculation.SetParameterValue
 End Sub
 Public Sub InitializeSymbolPerformance() Implements IpmRankingCalculation.InitializeSymbolPerformance
 End Sub
 Public Sub SetSymbolPerformance(performance As exStrategyGroupSymbolPerformanceRecord) Implements IpmRankingCalculation.SetSymbolPerformance
 End Sub
 Public Sub SetReferencePriceBars(dataSeries As Integer, symbol As String, bars As List(Of exPriceBarRecord)) Implements IpmRankingCalculation.SetReferencePriceBars
 End Sub
 Public Sub SetPortfolioVariables(vars As exVariableValue()) Implements IpmRankingCalculation.SetPortfolioVariables
 End Sub
 Public Sub SetSysGroupVariables(vars As exVariableValue()) Implements IpmRankingCalculation.SetSysGroupVariables
 End Sub

 Public Sub SetRankingPriceBars(bars As List(Of exPriceBarRecord), instrument As exInstrumentRecord, currentBar As Integer) Implements IpmRankingCalculation.SetRankingPriceBars
  ' Takes the list's last bar and ignores currentBar; an empty list throws
  ' ArgumentOutOfRangeException.
  mClose = bars(bars.Count - 1).closePrice
 End Sub

 Public Function AllowTrading() As Boolean Implements IpmRankingCalculation.AllowTrading
  ' Every symbol is allowed, so the ranking never removes a symbol from trading.
  Return True
 End Function

End Class
