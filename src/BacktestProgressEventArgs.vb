''' <summary>
''' Event data raised during a backtest: a progress number, and whether the run is initializing or
''' performing backtest steps.
''' </summary>
Public Class BacktestProgressEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Public and writable, and no range is checked on this value.
    ''' </summary>
    Public CurrentProgress As Integer ' This is used to track how far into the backtesting process the backtest is.
    Public CurrentOperation As enumOperationType

    Public Enum enumOperationType
        Initializing
        BacktestStep
    End Enum

    ''' <summary>
    ''' Construct a new BacktestProgressEventArgs and initialize the CurrentProgress value
    ''' </summary>
    ''' <param name="theProgressValue"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal theProgressValue As Integer, theOperationType As enumOperationType)
        CurrentProgress = theProgressValue
        CurrentOperation = theOperationType
    End Sub


End Class
