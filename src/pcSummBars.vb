' Rolls an instrument's incoming price bars up into yearly, weekly, monthly or daily summary bars
' and serves their fields by offset, with offset 0 as the current period and higher offsets as
' older ones. Every public accessor goes through LookupSymbolBars. It selects or creates the
' instrument's array, loads older summarized periods from stored prices when the offset reaches
' past the array, and then folds the group's current bar into index 0 through
' SummarizeCurrentPriceBar. Per-instrument arrays live in SummBars, while SBars and
' currentInstrument cache the one last selected, so helpers that touch SBars rely on a lookup
' having set it. Starting a new period shifts the array down one slot, so its length changes only
' when history is loaded.
Imports pmDataSetProviders

Public Class pcSummBars

    ''' <summary>
    ''' Holds one array per instrument ID, with the newest summary bar at index 0.
    ''' </summary>
    Private SummBars As IDictionary(Of Integer, pmStruct.pmData.PriceBarRecord()) = Nothing
    ''' <summary>
    ''' Array of the instrument named by currentInstrument; stays Nothing until the first lookup
    ''' creates or selects one.
    ''' </summary>
    Private SBars As pmStruct.pmData.PriceBarRecord() = Nothing
    ''' <summary>
    ''' Set by LookupSymbolBars; once any history load finishes it equals SBars.Length - 1, the
    ''' highest slot InitCurrentBar shifts into, so the oldest bar falls off when a new period
    ''' starts.
    ''' </summary>
    Private historicalBars As Integer = 0
    ''' <summary>
    ''' Compared case-insensitively: Y, W and M give yearly, weekly and monthly bars, and any other
    ''' value gives daily bars.
    ''' </summary>
    Private mSummaryInterval As String
    Private currentInstrument As Integer = 0
    ''' <summary>
    ''' Per instrument, the current bar date last folded in, so repeated lookups on one bar do not
    ''' add its volume again.
    ''' </summary>
    Private lastSummarizedDate As IDictionary(Of Integer, DateTime) = New Dictionary(Of Integer, DateTime)
    ''' <summary>
    ''' Supplies the current bar date, instrument prices, data compression and volume type.
    ''' </summary>
    Private mGrp As pcGroup = Nothing

    '*******************************************************************************
    '* Create instance of Summarized Bars
   '*******************************************************************************
    Sub New(ByVal SummaryInterval As String, grp As pcGroup)
        SummBars = New Dictionary(Of Integer, pmstruct.pmData.PriceBarRecord())
        mSummaryInterval = SummaryInterval
        mGrp = grp
        historicalBars = 0
    End Sub

    '*******************************************************************************
    '* Get a bar by the requested offset
   '*******************************************************************************
    Public Function PriceBar(ByVal instID As Integer, ByVal offset As Integer) As pmStruct.pmData.PriceBarRecord
        Dim result As pmStruct.pmData.PriceBarRecord
        ' Negative offsets return an empty record before any lookup, so they neither create arrays
        ' nor fold in the current bar.
        If (offset < 0) Then
            Return Nothing
        End If

        ' Selects the instrument's array, grows it to reach offset and updates bar 0, so the index
        ' below is in range.
        LookupSymbolBars(instID, offset)

        If SBars Is Nothing Then
            result = Nothing
        Else
            result = SBars(offset)
        End If

        Return result
    End Function

    '*******************************************************************************
    '* Return date for the requested bar
   '*******************************************************************************
    Public Function BarDate(ByVal instID As Integer, ByVal offset As Integer) As DateTime
        Dim result As DateTime
        If (offset < 0) Then
            ' Nothing here yields the default DateTime.
            Return nothing
        End If

        LookupSymbolBars(instID, offset)

        If SBars Is Nothing Then
            result = Nothing
        Else
            result = SBars(offset).PriceDate
        End If

        Return result
    End Function

    '*******************************************************************************
    '* Return open price for the requested bar
   '*******************************************************************************
    Public Function OpenPrice(ByVal instID As Integer, ByVal offset As Integer) As Double
        Dim result As Double
        If (offset < 0) Then
            Return 0
        End If

        LookupSymbolBars(instID, offset)

        If SBars Is Nothing Then
            result = 0
        Else
            ' Open of the period's first bar, set when InitCurrentBar began it or taken from the
            ' first stored record for loaded history.
            result = SBars(offset).openPrice
        End If

        Return result
    End Function

    '*******************************************************************************
    '* Return high price for the requested bar
   '*******************************************************************************
    Public Function HighPrice(ByVal instID As Integer, ByVal offset As Integer) As Double
        Dim result As Double
        If (offset < 0) Then
            Return 0
        End If

        LookupSymbolBars(instID, offset)

        If SBars Is Nothing Then
            result = 0
        Else
            ' Highest high of every bar folded into the period.
            result = SBars(offset).highPrice
        End If

        Return result
    End Function

    '*******************************************************************************
    '* Return low price for the requested bar
   '*******************************************************************************
    Public Function LowPrice(ByVal instID As Integer, ByVal offset As Integer) As Double
        Dim result As Double
        If (offset < 0) Then
            Return 0
        End If

        LookupSymbolBars(instID, offset)

        If SBars Is Nothing Then
            result = 0
        Else
            ' Lowest low of every bar folded into the period.
            result = SBars(offset).lowPrice
        End If

        Return result
    End Function

    '*******************************************************************************
    '* Return close price for the requested bar
   '*******************************************************************************
    Public Function ClosePrice(ByVal instID As Integer, ByVal offset As Integer) As Double
        Dim result As Double
        If (offset < 0) Then
            Return 0
        End If

        LookupSymbolBars(instID, offset)

        If SBars Is Nothing Then
            result = 0
        Else
            ' Close of the latest bar folded into the period.
            result = SBars(offset).closePrice
        End If

        Return result
    End Function

    '*******************************************************************************
    '* Return volume for the requested bar
   '*******************************************************************************
    Public Function Volume(ByVal instID As Integer, ByVal offset As Integer) As Double
        Dim result As Double
        If (offset < 0) Then
            Return 0
        End If

        LookupSymbolBars(instID, offset)

        If SBars Is Nothing Then
            result = 0
        Else
            ' Sum of the volumes of every bar folded into the period.
            result = SBars(offset).vol
        End If

        Return result
    End Function

    '*******************************************************************************
    '* Return open interest for requested bar
   '*******************************************************************************
    Public Function OpenInterest(ByVal instID As Integer, ByVal offset As Integer) As Double
        Dim result As Double
        If (offset < 0) Then
            Return 0
        End If

        LookupSymbolBars(instID, offset)

        If SBars Is Nothing Then
            result = 0
        Else
            ' Taken from the latest bar folded in, not summed.
            result = SBars(offset).openInterest
        End If

        Return result
    End Function


    '*******************************************************************************
    '* Summarize the current price bar
   '*******************************************************************************
    Public Sub SummarizeCurrentPriceBar(ByVal prc As pcPrice)

        ' Nothing to update until a lookup has selected an array.
        If SBars Is Nothing Then
            Exit Sub
        End If

        Dim cd As DateTime = mGrp.Portfolio.CurrentBarDate

        ' Missing bars leave both the summary and the recorded date untouched.
        If prc.IsMissing Then
            Exit Sub
        End If

        ' Each current bar is folded in once, however many lookups read it.
        If lastSummarizedDate.ContainsKey(currentInstrument) AndAlso lastSummarizedDate(currentInstrument) = cd Then
            Exit Sub
        End If
        lastSummarizedDate(currentInstrument) = cd

        ' True means cd falls in bar 0's period, which is then extended; False starts a new bar.
        Dim newSummaryBar As Boolean = False

        Select Case mSummaryInterval.ToUpper()
            Case "Y"
                If cd.Year = SBars(0).PriceDate.Year Then
                    newSummaryBar = True
                End If
            Case "W"
                ' Whole day numbers are compared. With bar 0 dated at its week's Sunday, a
                ' Saturday is 6 days on and stays in that week, while the next Sunday is 7 days on
                ' and starts a new bar.
                If Fix(cd.ToOADate()) - Fix(SBars(0).PriceDate.ToOADate()) < 7 Then
                    newSummaryBar = True
                End If
            Case "M"
                If cd.Month = SBars(0).PriceDate.Month And cd.Year = SBars(0).PriceDate.Year Then
                    newSummaryBar = True
                End If
            Case Else
                ' Only the day counts, so bars at different times of the same day share one
                ' summary bar.
                If Fix(cd.ToOADate()) = Fix(SBars(0).PriceDate.ToOADate()) Then
                    newSummaryBar = True
                End If
        End Select
        If newSummaryBar = False Then
            ' The new bar is dated at its period's begin rather than cd, so later same-period
            ' tests measure from that date.
            InitCurrentBar(prc, CalcPeriodBeginDate(cd))
        Else
            ' High and low widen, close and open interest take the latest bar, and volume
            ' accumulates; open keeps the first bar's value.
            If prc.High(0) > SBars(0).highPrice Then
                SBars(0).highPrice = prc.High(0)
            End If
            If prc.Low(0) < SBars(0).lowPrice Then
                SBars(0).lowPrice = prc.Low(0)
            End If
            SBars(0).closePrice = prc.Close(0)
            SBars(0).vol += prc.Volume(0)
            SBars(0).openInterest = prc.OpenInterest(0)
        End If

        ' Stored back because a history load's ReDim Preserve leaves SBars pointing at a new array
        ' that the dictionary does not yet hold.
        SummBars(currentInstrument) = SBars

    End Sub

    '*******************************************************************************
    '* Load historical summarized data if it exists
   '*******************************************************************************
    Private Sub LoadSummarizedHistory(pID As Integer)
        ' Bars to add so that index historicalBars exists: a one-element array asked for offset 3
        ' needs 3 more.
        Dim pDif As Integer = historicalBars - (SBars.Length - 1)
        If pDif > 0 Then
            Dim startdate As DateTime = mGrp.Portfolio.CurrentBarDate()
            ' The last dated entry wins, which is the oldest bar, so loaded periods continue back
            ' from it; with no dated entry the current bar date is used.
            For i As Integer = 0 To SBars.Length - 1
                If SBars(i).PriceDate <> Nothing Then
                    startdate = SBars(i).PriceDate
                End If
            Next

            ' Returns pDif + 1 boundaries, enough for pDif consecutive ranges.
            Dim dates As DateTime() = CalcSummPeriodBeginDates(startdate, pDif)
            GetSummBars(pDif, dates, pID)

        End If
    End Sub

    '*******************************************************************************
    '* Initialize a new bar
   '*******************************************************************************
    Private Sub InitCurrentBar(ByVal prc As pcPrice, ByVal periodBegin As DateTime)
        Dim i As Integer

        ' Copies run from the top down so each bar is read before it is overwritten; the bar at
        ' index historicalBars is lost.
        For i = historicalBars To 1 Step -1
            CopyPriceBar(SBars(i - 1), SBars(i))
        Next

        SBars(0).PriceDate = periodBegin
        SBars(0).openPrice = prc.Open(0)
        SBars(0).highPrice = prc.High(0)
        SBars(0).lowPrice = prc.Low(0)
        SBars(0).closePrice = prc.Close(0)
        SBars(0).vol = prc.Volume(0)
        SBars(0).openInterest = prc.OpenInterest(0)
    End Sub

    '*******************************************************************************
    '* Copy a price bar
   '*******************************************************************************
    Private Sub CopyPriceBar(ByRef fromBar As pmStruct.pmData.PriceBarRecord, ByRef toBar As pmStruct.pmData.PriceBarRecord)
        ' Copies field by field into the ByRef target, so an array element passed as toBar is
        ' updated in place.
        toBar.PriceDate = fromBar.PriceDate
        toBar.openPrice = fromBar.openPrice
        toBar.highPrice = fromBar.highPrice
        toBar.lowPrice = fromBar.lowPrice
        toBar.closePrice = fromBar.closePrice
        toBar.vol = fromBar.vol
        toBar.openInterest = fromBar.openInterest
    End Sub

    '*******************************************************************************
    '* Calculate the period begin date for the given input date
   '*******************************************************************************
    Private Function CalcPeriodBeginDate(ByVal barDate As DateTime) As Date
        Dim result As Date = barDate

        Select Case mSummaryInterval.ToUpper()
            Case "Y"
                result = DateSerial(barDate.Year, 1, 1)
            Case "W"
                ' DayOfWeek counts Sunday as 0, so stepping back that many days lands on Sunday: a
                ' Wednesday (3) moves back three days.
                Dim pd As Integer = barDate.DayOfWeek() * -1
                barDate = barDate.AddDays(pd)
                ' DateSerial drops the time of day, so every begin date is a midnight.
                result = DateSerial(barDate.Year, barDate.Month, barDate.Day)
            Case "M"
                result = DateSerial(barDate.Year, barDate.Month, 1)
            Case Else
                result = DateSerial(barDate.Year, barDate.Month, barDate.Day)
        End Select

        Return result
    End Function

    '*******************************************************************************
    '* Get the SBars array for the given symbol
   '*******************************************************************************
    Private Sub LookupSymbolBars(ByVal instID As Integer, ByVal offset As Integer)
        Dim prc As pcPrice = mGrp.InstrumentPrices(instID)

        ' Only a change of instrument reselects; the same ID keeps SBars as it is. On the first
        ' call SBars is still Nothing, so ID 0 also reaches the creation step below.
        If currentInstrument <> instID Then
            If SummBars.ContainsKey(instID) = False Then
                SBars = Nothing
            Else
                SBars = SummBars(instID)
                currentInstrument = instID
            End If

        End If

        If SBars Is Nothing Then
            ' The new single slot holds a record with the default date, which GetSummBars and the
            ' period tests treat as not yet begun.
            ReDim SBars(0)
            InitializeInstrument(prc)
            SummBars.Add(instID, SBars)
            currentInstrument = instID
        End If

        ' After the load, the array has offset + 1 slots, so historicalBars matches its last index
        ' in both branches.
        If offset > (SBars.Length - 1) Then
            historicalBars = offset
            LoadSummarizedHistory(prc.PriceID)
        Else
            historicalBars = SBars.Length - 1
        End If
        ' Every lookup, including each field accessor, calls SummarizeCurrentPriceBar, which folds
        ' each current price bar into the summary once, before the value is read.
        SummarizeCurrentPriceBar(prc)

    End Sub

    '*******************************************************************************
    '* Initialize the instrument with price and volume id's
   '*******************************************************************************
    Private Sub InitializeInstrument(ByVal prc As pcPrice)

        If prc Is Nothing Then
            Exit Sub
        End If

    End Sub

    Private Sub GetSummBars(iBarsToLoad As Integer, pDates() As DateTime, pID As Integer)
        Dim dprices As dspPrice
        Dim ID As Integer = pID
        ' Summaries are built from daily prices: for a non-daily group, the instrument's daily
        ' series is used when found with a non-zero ID, else the passed ID is read.
        If mGrp.DataCompression <> pmStruct.pmData.enumCompressionTypes.Daily Then

            dprices = New dspPrice(False, 400, 250)
            Dim pr As pmStruct.pmData.PriceRecord = dprices.PriceIdByCompressionID(currentInstrument, pmStruct.pmData.enumCompressionTypes.Daily, 0, mGrp.VolumeType)
            If pr.ID <> 0 Then
                ID = pr.ID
            End If
        End If

        Dim pub As New pcPrice(ID)

        If pub Is Nothing Then
            Exit Sub
        End If
        Dim cnt As Integer = SBars.Length
        ' The array grows by exactly iBarsToLoad slots, making its last index cnt + iBarsToLoad -
        ' 1.
        ReDim Preserve SBars(cnt + iBarsToLoad - 1)

        ' Existing bars keep their indices and loaded bars follow them, newest first. A lone bar
        ' still at the default date has not been begun, so it moves to the top, where
        ' InitCurrentBar drops it, and loaded bars fill from index 0.
        Dim first As Integer = cnt
        If cnt = 1 AndAlso SBars(0).PriceDate = Nothing Then
            CopyPriceBar(SBars(0), SBars(iBarsToLoad))
            first = 0
        End If

        ' Range i runs from pDates(i - 1) to pDates(i) and lands at first + iBarsToLoad - i. With
        ' 3 bars and first 0, dates(2) to dates(3) goes to index 0 and dates(0) to dates(1) goes
        ' to index 2.
        For i As Integer = iBarsToLoad To 1 Step -1
            Dim avgRecords As pmStruct.pmData.PriceBarRecord() = pub.GetPricesForDateRange(pDates(i - 1), pDates(i))
            ' The loaded bar's date is that of its first stored record, or the range start when
            ' none were returned.
            Dim avg As pmStruct.pmData.PriceBarRecord = SummarizeBars(avgRecords, pDates(i - 1))
            CopyPriceBar(avg, SBars(first + iBarsToLoad - i))
        Next

    End Sub

    '*******************************************************************************
    '* Get the period begin dates counted back from the given input date
   '*******************************************************************************
    Private Function CalcSummPeriodBeginDates(ByVal barDate As DateTime, ByVal periods As Integer) As Date()
        Dim datesArr As Date() = Nothing

        ' periods + 1 entries, oldest at index 0 and the period begin of barDate at index periods.
        ReDim datesArr(periods)

        Dim result As Date = barDate

        Select Case mSummaryInterval.ToUpper()
            Case "Y"
                result = DateSerial(barDate.Year, 1, 1)
            Case "W"
                Dim pd As Integer = barDate.DayOfWeek() * -1
                barDate = barDate.AddDays(pd)
                result = DateSerial(barDate.Year, barDate.Month, barDate.Day)
            Case "M"
                result = DateSerial(barDate.Year, barDate.Month, 1)
            Case Else
                result = DateSerial(barDate.Year, barDate.Month, barDate.Day)
        End Select
        datesArr(periods) = result

        ' Each step counts from result rather than from the previous entry. With monthly periods =
        ' 2, index 2 is the first of barDate's month, index 1 the first of the month before and
        ' index 0 the first of two months back.
        For i As Integer = 1 To periods
            Select Case mSummaryInterval.ToUpper()
                Case "Y"
                    datesArr(periods - i) = result.AddYears(-1 * i)
                Case "W"
                    ' Seven-day steps from a Sunday stay on Sundays.
                    datesArr(periods - i) = result.AddDays(-1 * i * 7)
                Case "M"
                    datesArr(periods - i) = result.AddMonths(-1 * i)
                Case Else
                    datesArr(periods - i) = result.AddDays(-1 * i)
            End Select
        Next

        Return datesArr
    End Function

    Private Function SummarizeBars(pbrs As pmStruct.pmData.PriceBarRecord(), prcDate As Date) As pmStruct.pmData.PriceBarRecord
        Dim pbr As pmStruct.pmData.PriceBarRecord

        ' The zeroed record dated prcDate is what null or empty input returns.
        pbr.PriceDate = prcDate
        pbr.openPrice = 0
        pbr.highPrice = 0
        pbr.lowPrice = 0
        pbr.closePrice = 0
        pbr.vol = 0
        pbr.openInterest = 0

        If pbrs Is Nothing Then
            Return pbr
        End If
        If pbrs.Length = 0 Then
            Return pbr
        End If


        ' The first record gives the date and open, so records are taken as oldest first.
        pbr.PriceDate = pbrs(0).PriceDate
        pbr.openPrice = pbrs(0).openPrice
        pbr.highPrice = pbrs(0).highPrice
        pbr.lowPrice = pbrs(0).lowPrice
        pbr.closePrice = pbrs(0).closePrice
        pbr.vol = pbrs(0).vol
        pbr.openInterest = pbrs(0).openInterest

        ' With highs 5, 7 and 6 and volumes 10, 20 and 30, the result has high 7 and volume 60,
        ' and takes close and open interest from the third record.
        For i As Integer = 1 To pbrs.Length - 1
            If pbrs(i).highPrice > pbr.highPrice Then
                pbr.highPrice = pbrs(i).highPrice
            End If
            If pbrs(i).lowPrice < pbr.lowPrice Then
                pbr.lowPrice = pbrs(i).lowPrice
            End If
            pbr.closePrice = pbrs(i).closePrice
            pbr.vol += pbrs(i).vol

            pbr.openInterest = pbrs(i).openInterest
        Next


        Return pbr
    End Function

End Class
