Namespace pmInterface

 ''' <summary>
 ''' The class a money-management plug-in inherits. The library calls Initialize with the component
 ''' ID right after loading it, and EnableQALogging with a log file when debug logs are on.
 ''' </summary>
 Public MustInherit Class pmMoneyManagementBase
  Implements IpmMoneyManagement

  Protected mComponentID As Integer
  Protected mQALogFile As String

  Public Overridable Sub Initialize(componentID As Integer)
   mComponentID = componentID
  End Sub

  Public Overridable Sub EnableQALogging(logFile As String)
   mQALogFile = logFile
  End Sub

  Public MustOverride ReadOnly Property Name As String Implements IpmMoneyManagement.Name
  Public MustOverride ReadOnly Property ParameterList As pmExData.exParameterRecord() Implements IpmMoneyManagement.ParameterList
  Public MustOverride ReadOnly Property BarsRequired As Integer Implements IpmMoneyManagement.BarsRequired
  Public MustOverride Sub SetParameterValue(name As String, value As Object) Implements IpmMoneyManagement.SetParameterValue
  Public MustOverride Sub SetMoneyManagementPriceBars(bars As List(Of pmExData.exPriceBarRecord), instrument As pmExData.exInstrumentRecord, currentBar As Integer) Implements IpmMoneyManagement.SetMoneyManagementPriceBars
  Public MustOverride Function ApplyMM(fillPrice As Double, equity As Double, exchangeRate As Double) As pmExData.exMMResultRecord Implements IpmMoneyManagement.ApplyMM

 End Class

End Namespace
