' Serializable custom exception whose three constructors pass an optional message and inner
' exception unchanged to the base Exception.
Imports System

<Serializable>
Public Class pcBacktestRuntimeException : Inherits Exception
    Public Sub New()
        ' Passes an empty string rather than Nothing, so Message reads empty instead of the
        ' framework's default text.
        MyBase.New(String.Empty)
    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub
End Class
