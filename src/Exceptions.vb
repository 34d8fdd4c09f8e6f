' All Exception objects that are used in the rentevik application are here
Imports pmResources.Properties

''' <summary>
''' Represents errors that occur due to the price bar history being incomplete or 
''' out of range.
''' </summary>
<Serializable()> _
Public Class PMMissingHistoryException
    Inherits System.Exception

    Private n As Integer
    Private size As Integer

    ''' <summary>
    ''' n stays 0, so Message reports the current bar as unavailable.
    ''' </summary>
    Sub New()
        n = 0
        size = 0
    End Sub

    Sub New(ByVal n As Integer, ByVal size As Integer)
        MyBase.New("Missing Price Bar History")
        Me.n = n
        Me.size = size
    End Sub

    ''' <summary>
    ''' Overrides the base text, so the string passed to MyBase.New is never returned; n selects
    ''' the resource message.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Dim msg As String
            Select Case n
                Case 0
                    msg = Resources.ERROR_CURRENT_BAR_UNAVAILABLE
                Case 1
                    msg = Resources.ERROR_PREV_BAR_UNAVAILABLE
                ' Any other n, negatives included, is reported as a lookback out of range,
                ' formatted with n and size.
                Case Else
                    msg = String.Format(Resources.ERROR_LOOKBACK_OUT_OF_RANGE, n, size)
            End Select
            Return msg
        End Get
    End Property
End Class

''' <summary>
''' Exception to be raised when price bar is missing
''' </summary>
<Serializable()> _
Public Class MissingBarException
    Inherits Exception

    Private mInstID As Integer
    Public mbarDate As Date

    Public ReadOnly Property InstrumentID() As Integer
        Get
            Return mInstID
        End Get
    End Property

    Public ReadOnly Property BarDate() As Date
        Get
            Return mbarDate
        End Get
    End Property

    Sub New()
        ' Nothing for a Date is Date.MinValue, not null.
        mbarDate = Nothing
        mInstID = 0
    End Sub

    Sub New(ByVal bdate As Date, ByVal instid As Integer)
        ' bdate.ToString() follows the current culture, so the date format varies by machine.
        MyBase.New("Price bar for Instrument " & Convert.ToString(instid) & _
        " on date " & bdate.ToString() & " not available")
        mInstID = instid
        mbarDate = bdate
    End Sub
End Class
