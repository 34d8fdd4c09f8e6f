Imports pmDataSetProviders
Imports pmError
Imports pmStruct.pmData

''' <summary>
''' Supports Roll Rates for portfolio during simulation
''' </summary>
''' <remarks>
''' Initially there will be no exchange rate support. If two portfolios are trading and one is based in one currency 
''' while the other is based in another, then the trades for conversion for appropriate currencies 
''' will not be done at the current rates; instead, a conversion multiplier = 1 will be used. 
''' 
''' Once support is added for daily/intraday currency exchange rates, they will be applied by referencing the table 
''' for the trade date. This will be done in the pcPTTE classes that process the trades. Fx rates will not be used until
''' time of trade; up and down fx rates are used for those 2 scenarios.
''' </remarks>
Public Class pcExchangeRoll
    ''' <summary>
    ''' rrDate mirrors the record dates so Array.BinarySearch can search them, which needs the
    ''' records in ascending date order.
    ''' </summary>
    Public Class RollRateSeries
        Private conversionRateID As Integer
        Private rr() As RollRateRecord = Nothing
        Private rrDate() As Date = Nothing
        Private currentIndex As Integer
        Private LongRollRate, ShortRollRate As Double

        Public Sub New(ByVal rrID As Integer, ByVal rrs() As RollRateRecord)
            conversionRateID = rrID
            ' With null or empty records, rrDate stays Nothing and both rates stay 0, so every
            ' lookup on this series returns 0.
            If rrs Is Nothing OrElse rrs.Length = 0 Then
                ShortRollRate = 0
                LongRollRate = 0
                Exit Sub
            End If
            rr = rrs
            ReDim rrDate(rr.Length - 1)
            For i As Integer = 0 To rr.Length - 1
                rrDate(i) = rr(i).RateDate
            Next
            currentIndex = 0
            LongRollRate = rr(0).LongRate
            ShortRollRate = rr(0).ShortRate
        End Sub
        Public ReadOnly Property ID() As Integer
            Get
                Return conversionRateID
            End Get
        End Property
        Public ReadOnly Property ShortRate() As Double
            Get
                Return ShortRollRate
            End Get
        End Property
        Public ReadOnly Property LongRate() As Double
            Get
                Return LongRollRate
            End Get
        End Property
        Public Function GetRateOnDate(ByVal rDate As Date, ByVal bUseShortRate As Boolean) As Double
            If rrDate Is Nothing Then
                Return 0
            End If
            ' BinarySearch returns the index on an exact match and a negative value when the
            ' date is absent. A miss returns 0 here.
            Dim nIndex As Integer = System.Array.BinarySearch(rrDate, rDate)
            If nIndex < 0 Then
                Return 0    'invalid date from GetRateOnDate. 
            Else
                If bUseShortRate Then
                    Return rr(nIndex).ShortRate
                Else
                    ' Long rates come back negated, the same as the cached path in RollRate.
                    Return rr(nIndex).LongRate * (-1)
                End If
            End If

        End Function
        Public Sub SetCurrentRate(ByVal currDate As Date)
            If rrDate IsNot Nothing Then
                ' On a miss, BinarySearch returns -(insertion point) - 1. For five dates and a
                ' date between entries 2 and 3, it returns -4, so n = 4 - 2 = 2, the entry
                ' before the date. A result below 0 is raised to 0.
                Dim n As Integer = System.Array.BinarySearch(rrDate, currDate)
                If n < 0 Then
                    n = (n * -1) - 2
                    If n < 0 Then n = 0
                End If
                currentIndex = n
                LongRollRate = rr(n).LongRate
                ShortRollRate = rr(n).ShortRate
            End If
        End Sub

    End Class

    Private mRollRates() As RollRateSeries = Nothing
    Private mCurrentDate As Date = Nothing

    ''' <summary>
    ''' An omitted crDate equals Date.MinValue and uses the rates cached by SetCurrentDate; any
    ''' other date needs an exact match. An unknown id returns 0.
    ''' </summary>
    Public Function RollRate(ByVal crID As Integer, ByVal bIsShort As Boolean, Optional ByVal crDate As Date = Nothing) As Double
        If mRollRates IsNot Nothing Then
            For j As Integer = 0 To mRollRates.Length - 1
                If crID = mRollRates(j).ID Then
                    If crDate = Date.MinValue Then
                        If bIsShort Then
                            Return mRollRates(j).ShortRate
                        Else
                            Return mRollRates(j).LongRate * (-1)
                        End If
                    Else
                        Return mRollRates(j).GetRateOnDate(crDate, bIsShort)
                    End If
                End If
            Next
        End If
        Return 0
    End Function

    Public Sub AddRollRate(ByVal rrID As Integer, ByVal rrRecs() As pmStruct.pmData.RollRateRecord)
        ' Ids below 1 mean no roll rate and are not stored.
        If rrID < 1 Then
            Return
        End If
        If mRollRates Is Nothing Then
            ReDim mRollRates(0)
        Else
            ReDim Preserve mRollRates(mRollRates.Length)
        End If
        mRollRates(mRollRates.Length - 1) = New RollRateSeries(rrID, rrRecs)
    End Sub

    Public Sub SetCurrentDate(ByVal rrDate As Date)
        ' Only the date part is compared, so repeated calls within the same day skip the
        ' per-series searches.
        Dim d As Date = rrDate.Date
        If d = mCurrentDate Then Exit Sub
        mCurrentDate = d
        If mRollRates IsNot Nothing Then
            For j As Integer = 0 To mRollRates.Length - 1
                mRollRates(j).SetCurrentRate(mCurrentDate)
            Next
        End If

    End Sub

End Class
