' Defines two serializable exception types. pcException can carry an ExceptionType code, and
' Ignore is True only when it was built with UserCancel, letting callers tell a user cancellation
' apart from a real error; pcValidationException only wraps a message and optional inner
' exception.
Imports pmError

<Serializable()> Public Class pcException
    Inherits ApplicationException


    Public Enum ExceptionType
        UserCancel = 1
    End Enum


    ''' <summary>
    ''' Stays 0 unless the ExceptionType constructor sets it, so exceptions built from a message
    ''' report Ignore as False.
    ''' </summary>
    Private mType As ExceptionType = 0
    Private Function ExceptionMessage(ByVal type As ExceptionType) As String
        Select Case type
            Case ExceptionType.UserCancel
                Return "User cancelled action"

            Case Else
                Return ""
        End Select
    End Function
    Public Sub New()

    End Sub


    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public ReadOnly Property Ignore As Boolean
        Get

            Select Case mType

                Case 0  'pcException(Message)
                    Return False

                Case ExceptionType.UserCancel
                    Return True

                Case Else
                    Return False

            End Select
        End Get
    End Property

    ''' <summary>
    ''' Only this constructor sets mType; passing UserCancel makes Ignore return True.
    ''' </summary>
    Public Sub New(ByVal type As ExceptionType)
        mType = type
    End Sub

    Public Sub New(ByVal Message As String, ByVal Inner As Exception)
        MyBase.New(Message, Inner)
    End Sub

End Class

<Serializable()> _
Public Class pcValidationException
    Inherits Exception

    Public Sub New()
    End Sub
    Public Sub New(ByVal Message As String, ByVal Inner As Exception)
        MyBase.New(Message, Inner)
    End Sub
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
