' Stand-in for pcEasyLanguageInterpreter.dll, the EasyLanguage interpreter that cannot be had here.
' DummyUserFunctionLibrary loads it by path and creates ELUserDefinedFunctionCall by reflection; the
' constructor throws when a function is not valid. It checks only what the text shows: a reserved
' word as the name, empty code, unbalanced parentheses, and a call of a function that neither this
' stand-in (mBuiltins) nor the library it is handed provides. It does not run or type-check the code.
Imports System.Text.RegularExpressions

Namespace pcEasyLanguageInterpreter

 Public Class ELUserDefinedFunctionCall

  Private Shared ReadOnly mReserved As String() = {"Open", "High", "Low", "Close", "Volume", "Date", "Time", "If", "Then", "Else",
   "Begin", "End", "For", "To", "While", "And", "Or", "Not", "True", "False", "Buy", "Sell", "SellShort", "BuyToCover",
   "Input", "Inputs", "Var", "Vars", "Variables", "Array", "Arrays", "Numeric", "TrueFalse", "String"}
  Private Shared ReadOnly mBuiltins As String() = {"Average", "XAverage", "Highest", "Lowest", "Summation", "StdDev",
   "AbsValue", "MaxList", "MinList", "Round", "SquareRoot", "IFF"}

  ''' <summary>The return type is taken as given; the text alone cannot check it.</summary>
  Public Sub New(name As String, code As String, returnType As String, library As rentevik.IUserDefinedFunctionLibrary)
   If mReserved.Contains(name, StringComparer.OrdinalIgnoreCase) Then Throw New Exception(name & " is reserved in EasyLanguage.")
   If String.IsNullOrWhiteSpace(code) Then Throw New Exception("Function " & name & " has no code.")
   ' Comments ({...} and //...) and string literals are not code.
   Dim text As String = Regex.Replace(code, "\{[^}]*\}|//[^\n]*|""[^""]*""", " ")
   Dim depth As Integer = 0
   For Each c As Char In text
    If c = "("c Then depth += 1
    If c = ")"c Then depth -= 1
    If depth < 0 Then Exit For
   Next
   If depth <> 0 Then Throw New Exception("Unbalanced parentheses in function " & name & ".")
   For Each statement As String In text.Split(";"c)
    ' Declarations such as "Inputs: Price(NumericSeries);" or "Vars: Sum(0);" are not calls.
    If Regex.IsMatch(statement, "^\s*(Inputs?|Vars?|Variables|Arrays?)\s*:", RegexOptions.IgnoreCase) Then Continue For
    For Each m As Match In Regex.Matches(statement, "\b([A-Za-z_]\w*)\s*\(")
     Dim called As String = m.Groups(1).Value
     If Not (mReserved.Contains(called, StringComparer.OrdinalIgnoreCase) OrElse mBuiltins.Contains(called, StringComparer.OrdinalIgnoreCase) _
       OrElse library.ProvidesFunction(called)) Then
      Throw New Exception("Function " & name & " calls unknown function " & called & ".")
     End If
    Next
   Next
  End Sub

  Public Sub New(name As String, code As String, library As rentevik.IUserDefinedFunctionLibrary)
   Me.New(name, code, Nothing, library)
  End Sub

 End Class

End Namespace
