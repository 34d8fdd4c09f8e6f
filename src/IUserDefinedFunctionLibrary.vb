''' <summary>
''' Contract for a library that reports whether it has a user-defined function, gives its code and
''' return type, and verifies function code.
''' </summary>
Public Interface IUserDefinedFunctionLibrary

    Function ProvidesFunction(ByVal functionName As String) As Boolean
    Function FunctionText(ByVal functionName As String) As String
    Function FunctionReturnType(ByVal functionName As String) As String
    Function VerifyFunction(ByVal appPath As String, ByVal functionName As String, ByVal functionText As String) As Boolean

End Interface
