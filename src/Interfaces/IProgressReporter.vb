' Declares a progress reporter with start, end and percentage-plus-operation update members.
Imports pmInterface

Namespace Interfaces
Public Interface IProgressReporter

    Sub StartReporting()
    Sub EndReporting()
    Sub Update(ByVal thePercentage As Integer, ByVal theOperation As String)
End Interface
End Namespace
