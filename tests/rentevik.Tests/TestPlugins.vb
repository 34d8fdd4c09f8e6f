Imports System.Globalization
Imports pmInterface
Imports pmInterface.pmExData

' Small user components handed to the backtest from the test assembly, as a user's own DLL would be
' (a components row names this assembly's file and the class).

''' <summary>Money management: buys as many whole shares as Percent % of the equity pays for at the fill
''' price (converted); none (the order is refused) when that is less than one.</summary>
Public Class PercentOfEquityMM
 Inherits pmMoneyManagementBase

 Private mPercent As Double = 1

 Public Overrides ReadOnly Property Name As String = "Percent of equity"
 Public Overrides ReadOnly Property BarsRequired As Integer = 0

 Public Overrides ReadOnly Property ParameterList As exParameterRecord()
  Get
   Return {New exParameterRecord With {.Name = "Percent", .PType = exParamType.EX_REAL_PARAM, .Value = mPercent}}
  End Get
 End Property

 Public Overrides Sub SetParameterValue(name As String, value As Object)
  If name = "Percent" Then mPercent = Convert.ToDouble(value, CultureInfo.InvariantCulture)
 End Sub

 Public Overrides Sub SetMoneyManagementPriceBars(bars As List(Of exPriceBarRecord), instrument As exInstrumentRecord, currentBar As Integer)
 End Sub

 Public Overrides Function ApplyMM(fillPrice As Double, equity As Double, exchangeRate As Double) As exMMResultRecord
  Dim lnShares As Double = Math.Floor(equity * mPercent / 100 / (fillPrice * exchangeRate))
  Return New exMMResultRecord With {.MMContracts = lnShares, .MMInfo = String.Format(CultureInfo.InvariantCulture, "{0}% of {1}", mPercent, equity)}
 End Function

End Class
