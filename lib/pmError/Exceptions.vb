Namespace pmError.Exceptions

 ''' <summary>A component's DLL was found but could not be loaded as the expected plug-in.</summary>
 Public Class DLLNameInvalidException
  Inherits Exception
  Public Sub New()
  End Sub
  Public Sub New(message As String)
   MyBase.New(message)
  End Sub
 End Class

 ''' <summary>A component's DLL file does not exist.</summary>
 Public Class DLLNameNotFoundException
  Inherits Exception
  Public Sub New()
  End Sub
  Public Sub New(message As String)
   MyBase.New(message)
  End Sub
 End Class

 ''' <summary>The backtest reached a state it cannot go on from.</summary>
 Public Class InternalExecutionError
  Inherits Exception
  Public Sub New()
  End Sub
  Public Sub New(message As String)
   MyBase.New(message)
  End Sub
 End Class

End Namespace
