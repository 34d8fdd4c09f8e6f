' Tracks a portfolio's equity curve bar by bar during a run. It keeps a list of EquityBar
' snapshots for the whole portfolio and one list per strategy group, per-instrument and per-group
' streams of equity and price change, a maximum-drawdown tracker per group and instrument, and
' stacks of runups and drawdowns. AddEquityBar must be called for each new date before that bar is
' touched, since it appends a bar to every list and carries forward equity, cash and cumulative
' realized statistics. Update then rebuilds a bar's open-position equity from the position list,
' while the Adjust methods book closed trades and cash. FinalizeEquity drops unfinished runup and
' drawdown candidates before Runups and Drawdowns are read, and ResetEquity empties the per-bar
' data for a fresh pass.
Imports pmImportExport
Imports pmReports
Imports pmDataSetProviders

''' <summary>
''' All per-bar lists share one 1-based bar numbering, and the group arrays are indexed in the order
''' of the portfolio's StrategyGroups at construction time.
''' </summary>
Public Class pcEquity
#Region " Local Declarations "
    ''' <summary>
    ''' Portfolio-wide snapshots, one per AddEquityBar call; the list position is the bar index
    ''' minus one.
    ''' </summary>
    Private mEquityBars As List(Of EquityBar) = Nothing
    ''' <summary>
    ''' Dates of the bars, appended in step with mEquityBars.
    ''' </summary>
    Private mEquityBarDates As List(Of DateTime) = Nothing
    'Group equity list. One list per group
    Private mGroupEquityBars As Dictionary(Of Integer, List(Of EquityBar)) = Nothing
    Private mPortfolio As pcPortfolio   ' just a reference to the portfolio

    ''' <summary>
    ''' Slot x matches entry x of the portfolio's trading instrument list at construction. mInstList
    ''' maps an instrument ID to its slot here, and the instrument helpers do nothing for an ID that
    ''' is not in that map.
    ''' </summary>
    Private mInstEquityBars() As InstrumentEquityBars = Nothing         ' one per instrument (watch multigroup, though)
    Private mInstList As IDictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Maps a strategy group ID to its slot in mGroupEquityChangeBars and mGroupInstrumentDrawdown.
    ''' </summary>
    Private mGroupList As IDictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
    Private mGroupEquityChangeBars() As InstrumentEquityBars = Nothing      ' one per strategy group
    ''' <summary>
    ''' One dictionary per group slot, keyed by instrument ID, holding an InstrumentDrawdown for
    ''' every trading instrument of the portfolio, not just the group's own instruments.
    ''' </summary>
    Private mGroupInstrumentDrawdown() As IDictionary(Of Integer, InstrumentDrawdown) = Nothing

    ' keep track of runups and drawdowns as they happen
    Private mRunups As Stack = New Stack()
    ''' <summary>
    ''' The top of each stack is the runup or drawdown still in progress, and it may be a dummy
    ''' candidate whose High or Low has not yet been set.
    ''' </summary>
    Private mDrawDowns As Stack = New Stack()

    ' for live real-time calcs
    Private mLiveCashOnHandAdjustment As Double = 0.0R
    ''' <summary>
    ''' Running totals fed by the two live adjustment methods; ResetEquity does not clear them.
    ''' </summary>
    Private mLiveRealizedGainAdjustment As Double = 0.0R

    ' equity datatatble
    Private mEquityDataSet As DataSet = Nothing

#End Region

    ''' <summary>
    ''' Sizes the instrument and group arrays once from the portfolio. The ID list and the symbol
    ''' list are read in parallel, so entry x of each must describe the same instrument. A repeated
    ''' instrument or group ID makes Dictionary.Add throw. Instrument streams are created with
    ''' price-change tracking and group streams without it.
    ''' </summary>
    Public Sub New(ByVal dspA As dspAnalysis, ByVal thePortfolio As pcPortfolio)

        mPortfolio = thePortfolio
        mEquityBarDates = New List(Of DateTime)
        mEquityBars = New List(Of EquityBar)

        mGroupEquityBars = New Dictionary(Of Integer, List(Of EquityBar))

        Dim tradingInstIDs As List(Of Integer) = thePortfolio.GetTradingInstruments()
        Dim tradingsymbols As List(Of String) = thePortfolio.GetTradingSymbols()
        ' An empty instrument list gives ReDim an upper bound of -1, which is a zero-length array,
        ' so later loops over the instruments do nothing.
        ReDim mInstEquityBars(tradingInstIDs.Count - 1)
        For x As Integer = 0 To tradingInstIDs.Count - 1
            mInstEquityBars(x) = New InstrumentEquityBars(dspA, tradingInstIDs(x), tradingsymbols(x), pcEquity.InstrumentEquityBars.STREAM_DAILY_INSTRUMENT_EQUITY, True)
            mInstList.Add(tradingInstIDs(x), x)
        Next

        Dim grpCount As Integer = thePortfolio.StrategyGroups.Count
        ReDim mGroupEquityChangeBars(grpCount - 1)
        ReDim mGroupInstrumentDrawdown(grpCount - 1)

        For g As Integer = 0 To grpCount - 1
            ' add group equity bars here
            mGroupEquityChangeBars(g) = New InstrumentEquityBars(dspA, thePortfolio.StrategyGroups(g).GroupID, thePortfolio.StrategyGroups(g).Name, pcEquity.InstrumentEquityBars.STREAM_DAILY_GROUP_EQUITY, False)

            ' add instrument alone to maxcount
            mGroupInstrumentDrawdown(g) = New Dictionary(Of Integer, pcEquity.InstrumentDrawdown)
            ' Every group gets a tracker for every portfolio instrument, so a lookup by any
            ' trading instrument ID succeeds in any group.
            For x As Integer = 0 To tradingInstIDs.Count - 1
                mGroupInstrumentDrawdown(g).Add(tradingInstIDs(x), New pcEquity.InstrumentDrawdown(tradingInstIDs(x), tradingsymbols(x)))
            Next
            mGroupList.Add(thePortfolio.StrategyGroups(g).GroupID, g)
            mGroupEquityBars.Add(thePortfolio.StrategyGroups(g).GroupID, New List(Of EquityBar))
        Next
        ' The value goes into a shared field, so every RunupDrawdown sees the capital of the most
        ' recently constructed pcEquity, including RunupDrawdowns belonging to other pcEquity
        ' objects.
        pcEquity.RunupDrawdown.SetInfo(thePortfolio.InitialCapital)
    End Sub

    ''' <summary>
    ''' Empties all per-bar data and both stacks, but keeps the arrays, the ID maps, the live
    ''' adjustment totals and any cached DataSet, so the same object can replay a run from bar 1.
    ''' </summary>
    Public Sub ResetEquity()
        mEquityBarDates = New List(Of DateTime)
        mEquityBars = New List(Of EquityBar)
        For x As Integer = 0 To mInstEquityBars.Length - 1
            mInstEquityBars(x).ResetBars()
        Next

        For g As Integer = 0 To mGroupEquityChangeBars.Length - 1
            mGroupEquityChangeBars(g).ResetBars()
            ' Finds the group ID by slot g, which relies on StrategyGroups still being in the
            ' order the constructor used.
            mGroupEquityBars(mPortfolio.StrategyGroups(g).GroupID).Clear()
            For Each kvp As KeyValuePair(Of Integer, InstrumentDrawdown) In mGroupInstrumentDrawdown(g)
                kvp.Value.Reset()
            Next
        Next

        ' clear stacks
        mRunups = New Stack
        mDrawDowns = New Stack
    End Sub

#Region " Equity methods and properties "

    ''' <summary>
    ''' Must run once per date before Update or any adjustment on that bar, because those methods
    ''' index existing bars. The new bar starts from the previous bar's current Equity and
    ''' CashOnHand and copies its cumulative realized totals and trade counts. Open positions start
    ''' at zero until Update fills them in. Adjustments made to a bar after the next bar has been
    ''' added do not carry forward.
    ''' </summary>
    Public Sub AddEquityBar(ByVal BarDate As DateTime)

        ' add to list of bar dates
        mEquityBarDates.Add(BarDate)

        ' The first bar starts at initial capital for both equity and cash, for example 100000 and
        ' 100000, and has no predecessor to copy from.
        If mEquityBars.Count = 0 Then
            mEquityBars.Add(New EquityBar(BarDate, mPortfolio.InitialCapital, mPortfolio.InitialCapital, mPortfolio.InitialCapital, Nothing))
        Else
            Dim previousIdx As Integer = Me.mEquityBars.Count - 1
            ' Passing the previous bar carries realized gain forward. With capital 100000 and 2000
            ' realized so far, the new bar's Equity reads 102000 plus whatever open profit Update
            ' later adds.
            mEquityBars.Add(New EquityBar(BarDate, mPortfolio.InitialCapital, mEquityBars(previousIdx).Equity, mEquityBars(previousIdx).CashOnHand, mEquityBars(previousIdx)))
        End If

        ' now add one for each group
        Dim groupequityBar As List(Of EquityBar) = Nothing

        ' Each group's bars evolve separately, and each group's first bar also starts from the
        ' full portfolio initial capital.
        For Each grp As pcGroup In mPortfolio.StrategyGroups
            groupequityBar = mGroupEquityBars(grp.GroupID)

            If groupequityBar.Count = 0 Then
                groupequityBar.Add(New EquityBar(BarDate, mPortfolio.InitialCapital, mPortfolio.InitialCapital, mPortfolio.InitialCapital, Nothing))
            Else
                Dim previousIdx As Integer = groupequityBar.Count - 1
                groupequityBar.Add(New EquityBar(BarDate, mPortfolio.InitialCapital, groupequityBar(previousIdx).Equity, groupequityBar(previousIdx).CashOnHand, groupequityBar(previousIdx)))
            End If
        Next

        ' Appends a zero change entry to every instrument and group stream so that their bar
        ' counts stay equal to the portfolio's.
        For Each instEq As InstrumentEquityBars In mInstEquityBars
            instEq.AddEquityBar()
        Next

        For Each grpEq As InstrumentEquityBars In mGroupEquityChangeBars
            grpEq.AddEquityBar()
        Next
    End Sub

    Public ReadOnly Property EquityBarCount() As Integer
        Get
            Return mEquityBars.Count
        End Get
    End Property

    ' wrapper to check bar 1 <= baridx <= barcount. Throws exception
    Private Sub CheckBarIndex(ByRef baridx As Integer)
        ' Valid indexes run from 1 to the portfolio bar count, so bar 0 or count+1 throws
        ' BarNotFoundException carrying the bad index.
        If baridx < 1 Or baridx > mEquityBars.Count Then
            Throw New BarNotFoundException(baridx)
        End If
    End Sub

    ''' <summary>
    ''' Returns the list itself rather than a copy, so a caller that changes it changes this
    ''' object's state. An unknown ID throws a plain Exception instead of returning Nothing.
    ''' </summary>
    Public Function GroupEquityBars(ByRef grpID As Integer) As List(Of EquityBar)
        If Not mGroupEquityBars.ContainsKey(grpID) Then
            Throw New Exception("Invalid Strategy Group ID: " + grpID.ToString)
        End If
        Return mGroupEquityBars(grpID)
    End Function


    ''' <summary>
    ''' The index is checked against the portfolio bar count; this also holds for groups because
    ''' AddEquityBar grows every group list in step with the portfolio list.
    ''' </summary>
    Public Function GroupEquityBar(ByRef grpID As Integer, ByRef baridx As Integer) As EquityBar
        CheckBarIndex(baridx)
        Return GroupEquityBars(grpID)(baridx - 1)
    End Function

    ''' <summary>
    ''' Bar and the accessors below all translate the 1-based baridx to list position baridx-1 after
    ''' CheckBarIndex has passed.
    ''' </summary>
    Public Function Bar(ByVal baridx As Integer) As EquityBar
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1)
    End Function

    ' some handlers on the bar itself
    Public Function BarDate(ByVal baridx As Integer) As DateTime
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).BarDate
    End Function

    Public Function Equity(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).Equity
    End Function

    ''' <summary>
    ''' Open equity under the bar's mode: the open amount when equity is cash-based, otherwise the
    ''' open profit.
    ''' </summary>
    Public Function UnrealizedEquity(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).OpenPositionEquity
    End Function

    ''' <summary>
    ''' Realized equity under the bar's mode: cash on hand when equity is cash-based, otherwise
    ''' initial equity plus cumulative realized gain.
    ''' </summary>
    Public Function RealizedEquity(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).RealizedEquity
    End Function

    ''' <summary>
    ''' Reads the last bar; an empty curve gives 0 instead of throwing.
    ''' </summary>
    Public Function FinalEquity() As Double
        If mEquityBars.Count = 0 Then Return 0.0R
        Return mEquityBars(mEquityBars.Count - 1).Equity
    End Function

    Public Function TotalDays() As Double
        If mEquityBars.Count = 0 Then Return 0.0R
        ' Span from the first to the last bar date in fractional days, so a last bar two and a
        ' half days after the first gives 2.5. A single bar gives 0.
        Return TimeSpan.FromTicks(mEquityBars(mEquityBars.Count - 1).BarDate.Ticks - mEquityBars(0).BarDate.Ticks).TotalDays()
    End Function

    Public Function OpenLong(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).OpenLong
    End Function

    Public Function OpenShort(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).OpenShort
    End Function

    Public Function OpenGross(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).OpenGross
    End Function

    Public Function OpenAmt(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).OpenAmt
    End Function

    Public Function OpenProfit(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).OpenProfit
    End Function

    Public Function OpenLongProfit(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).OpenLongProfit
    End Function

    Public Function OpenShortProfit(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).OpenShortProfit
    End Function

    Public Function RealizedGain(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).RealizedGain
    End Function

    Public Function RealizedLongGain(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).RealizedLongGain
    End Function

    Public Function RealizedShortGain(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).RealizedShortGain
    End Function

    Public Function RealizedGrossProfit(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).RealizedGrossProfit
    End Function

    Public Function RealizedLongGrossProfit(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).RealizedLongGrossProfit
    End Function

    Public Function RealizedShortGrossProfit(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).RealizedShortGrossProfit
    End Function

    Public Function RealizedGrossLoss(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).RealizedGrossLoss
    End Function

    Public Function RealizedLongGrossLoss(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).RealizedLongGrossLoss
    End Function

    Public Function RealizedShortGrossLoss(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).RealizedShortGrossLoss
    End Function

    Public Function NumTrades(ByVal baridx As Integer) As Integer
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).NumTrades
    End Function

    Public Function NumLongTrades(ByVal baridx As Integer) As Integer
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).NumLongTrades
    End Function

    Public Function NumShortTrades(ByVal baridx As Integer) As Integer
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).NumShortTrades
    End Function

    Public Function NumWinTrades(ByVal baridx As Integer) As Integer
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).NumWinTrades
    End Function

    Public Function NumLongWinTrades(ByVal baridx As Integer) As Integer
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).NumLongWinTrades
    End Function

    Public Function NumShortWinTrades(ByVal baridx As Integer) As Integer
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).NumShortWinTrades
    End Function

    Public Function NumLossTrades(ByVal baridx As Integer) As Integer
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).NumLossTrades
    End Function

    Public Function NumLongLossTrades(ByVal baridx As Integer) As Integer
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).NumLongLossTrades
    End Function

    Public Function NumShortLossTrades(ByVal baridx As Integer) As Integer
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).NumShortLossTrades
    End Function

    Public Function CashOnHand(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).CashOnHand
    End Function

    ''' <summary>
    ''' Change from initial capital: equity 103500 on capital 100000 gives 3500.
    ''' </summary>
    Public Function TotalChange(ByVal baridx As Integer) As Double
        CheckBarIndex(baridx)
        Return mEquityBars(baridx - 1).Equity - mPortfolio.InitialCapital
    End Function

    ' change from equity bar baridx as a percentage of equity bar (baridx-1)
    ' If baridx - 1 < 1, then 1 is returned
    Public Function PercentChangeFromPrevBar(ByVal baridx As Integer) As Double
        ' Returns a fraction, so equity 110000 after 100000 gives 0.1. A zero previous equity
        ' gives positive infinity, negative infinity or NaN depending on the sign of the current
        ' equity. An index outside 1 to count throws from the list itself rather than
        ' BarNotFoundException.
        Dim currEq As Double = mEquityBars(baridx - 1).Equity
        Dim prevIdx = baridx - 2
        If prevIdx < 0 Then
            Return 1.0R
        Else
            Dim prevEq = mEquityBars(prevIdx).Equity
            If prevEq = 0 Then
                If currEq > 0 Then
                    Return Double.PositiveInfinity
                ElseIf currEq < 0 Then
                    Return Double.NegativeInfinity
                Else
                    Return Double.NaN
                End If
            Else
                Return (currEq / prevEq) - 1
            End If
        End If
    End Function

    Public Function TotalPercentChange(ByVal baridx As Integer) As Double
        ' Growth as a fraction of initial capital: 105000 on 100000 gives 0.05. Zero capital gives
        ' infinity or NaN according to the sign of equity instead of dividing.
        Dim initialEq As Double = mPortfolio.InitialCapital
        Dim currEq As Double = mEquityBars(baridx - 1).Equity

        If initialEq = 0 Then
            If currEq > 0 Then
                Return Double.PositiveInfinity
            ElseIf currEq < 0 Then
                Return Double.NegativeInfinity
            Else
                Return Double.NaN
            End If
        Else
            Return (currEq / initialEq) - 1
        End If
    End Function
#End Region

#Region " Runup and Drawdown Methods "
    ''' <summary>
    ''' Pops only the top entry of each stack, and only when it is a dummy; completed entries
    ''' beneath it stay on the stack.
    ''' </summary>
    Private Sub FinalizeRUDD()
        ' get rid of any dummy runups or drawdowns
        If mRunups.Count > 0 Then
            Dim CurrentRunup As RunupDrawdown
            CurrentRunup = mRunups.Peek
            If Not (CurrentRunup Is Nothing) Then
                If CurrentRunup.IsDummy Then
                    mRunups.Pop()
                End If
            End If
        End If

        If mDrawDowns.Count > 0 Then
            Dim CurrentDrawdown As RunupDrawdown
            CurrentDrawdown = mDrawDowns.Peek
            If Not (CurrentDrawdown Is Nothing) Then
                If CurrentDrawdown.IsDummy Then
                    mDrawDowns.Pop()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Extends the newest runup and drawdown with the bar's equity, which must already include this
    ''' bar's open positions. Dates must not go backwards: the method throws if the bar date is
    ''' earlier than the end date of the newest completed entry. The two flags limit the work to one
    ''' kind, and setting both throws.
    ''' </summary>
    Private Sub UpdateRunupDrawdown(ByVal baridx As Integer, Optional ByVal RunupOnly As Boolean = False, Optional ByVal DrawdownOnly As Boolean = False)
        If RunupOnly And DrawdownOnly Then
            Throw New pcException("Can't call UpdateRunupDrawdown RunupOnly = DrawdownOnly = True")
        End If

        CheckBarIndex(baridx)
        Dim curEq As Double = mEquityBars(baridx - 1).Equity
        Dim curDate As DateTime = mEquityBars(baridx - 1).BarDate
        Dim CurrentDrawdown As RunupDrawdown = Nothing
        Dim CurrentRunup As RunupDrawdown = Nothing
        Dim EndDate As DateTime
        Dim DrawdownEndDate As DateTime

#Region " Load or create latest runup and drawdown. Verify order "
        ' A dummy on top has no end date of its own, so the order check uses the entry beneath it.
        ' With an empty stack, or no earlier entry, EndDate stays DateTime.MinValue and the check
        ' cannot fail.
        If Not DrawdownOnly Then
            If mRunups.Count = 0 Then
                ' On the first bar, a dummy is pushed at this equity; it becomes a real runup only
                ' once a later bar rises above it.
                mRunups.Push(New RunupDrawdown(curDate, curEq, RunupDrawdown.Type.Runup))
            Else
                CurrentRunup = mRunups.Peek
                If CurrentRunup.IsDummy Then
                    CurrentRunup = mRunups.Pop()
                    If mRunups.Count > 0 Then
                        EndDate = CType(mRunups.Peek(), RunupDrawdown).EndDate
                    End If
                    mRunups.Push(CurrentRunup)
                Else
                    EndDate = CType(mRunups.Peek(), RunupDrawdown).EndDate
                End If
            End If
            If EndDate > curDate Then
                Throw New pcException("UpdateRunupDrawdown for runup called in bad order (" _
                    + EndDate.ToShortDateString + " " + EndDate.ToShortTimeString + " > " _
                    + curDate.ToShortDateString + " " + curDate.ToShortTimeString + ")")
            End If
        End If

        If Not RunupOnly Then
            If mDrawDowns.Count = 0 Then
                ' On the first bar, a dummy drawdown is pushed at this equity; it becomes real
                ' only once a later bar falls below it.
                mDrawDowns.Push(New RunupDrawdown(curDate, curEq, RunupDrawdown.Type.Drawdown))
            Else
                CurrentDrawdown = mDrawDowns.Peek
                If CurrentDrawdown.IsDummy Then
                    CurrentDrawdown = mDrawDowns.Pop()
                    If mDrawDowns.Count > 0 Then
                        DrawdownEndDate = CType(mDrawDowns.Peek(), RunupDrawdown).EndDate
                    End If
                    mDrawDowns.Push(CurrentDrawdown)
                Else
                    DrawdownEndDate = CType(mDrawDowns.Peek(), RunupDrawdown).EndDate
                End If
            End If
            If DrawdownEndDate > curDate Then
                Throw New pcException("UpdateRunupDrawdown for drawdown called in bad order (" _
                    + DrawdownEndDate.ToShortDateString + " " + DrawdownEndDate.ToShortTimeString + " > " _
                    + curDate.ToShortDateString + " " + curDate.ToShortTimeString + ")")
            End If
        End If

#End Region
#Region "Update Drawdownn"

        ' update the latest runup and drawdown and add new, if they appear
        If Not RunupOnly Then
            ' A dummy drawdown sits at the latest peak. A lower bar turns it into a real drawdown
            ' ending here, and an equal or higher bar moves the peak to this bar. For equity 100,
            ' 95, 90, 102: the dummy at 100 becomes a drawdown with Low 95 and then 90, ending at
            ' the third bar. At 102 it gets a recovery date, and a new dummy starts at 102.
            CurrentDrawdown = mDrawDowns.Peek
            If CurrentDrawdown.IsDummy Then
                If curEq < CurrentDrawdown.Low Then
                    CurrentDrawdown.Low = curEq
                    CurrentDrawdown.UpdateEndDate(curDate)
                Else
                    CurrentDrawdown.UpdateDummy(curDate, curEq)
                End If
            Else
                ' For a real drawdown, a new low extends it. Only equity above its starting peak
                ' (High) ends it, and values between Low and High change nothing.
                If curEq < CurrentDrawdown.Low Then
                    CurrentDrawdown.Low = curEq
                    CurrentDrawdown.UpdateEndDate(curDate)
                ElseIf curEq > CurrentDrawdown.High Then
                    Dim newdiscoverydate As DateTime = curDate
                    Dim newHigh As Double = curEq
                    ' The finished drawdown keeps its Low and end date, and the next one starts as
                    ' a dummy at this new peak.
                    CurrentDrawdown.UpdateRecoveryDate(curDate)
                    mDrawDowns.Push(New RunupDrawdown(newdiscoverydate, newHigh, RunupDrawdown.Type.Drawdown))
                End If
            End If
        End If

#End Region

#Region "Update Runups"
        ' Mirrors the drawdown logic, with a dummy runup tracking the latest trough. For equity
        ' 100, 104, 108, 98: the dummy at 100 becomes a runup with High 104 and then 108. When 98
        ' falls below its Low of 100, the runup gets a recovery date and a new dummy starts at 98.
        If Not DrawdownOnly Then
            CurrentRunup = mRunups.Peek
            If CurrentRunup.IsDummy Then
                If curEq > CurrentRunup.High Then
                    CurrentRunup.High = curEq
                    CurrentRunup.UpdateEndDate(curDate)
                Else
                    CurrentRunup.UpdateDummy(curDate, curEq)
                End If
            Else
                If curEq > CurrentRunup.High Then
                    CurrentRunup.High = curEq
                    CurrentRunup.UpdateEndDate(curDate)
                ElseIf curEq < CurrentRunup.Low Then
                    Dim newdiscoverydate As DateTime = curDate
                    Dim newLow As Double = curEq
                    CurrentRunup.UpdateRecoveryDate(curDate)
                    mRunups.Push(New RunupDrawdown(newdiscoverydate, newLow, RunupDrawdown.Type.Runup))
                End If
            End If
        End If

#End Region

    End Sub

    Public ReadOnly Property Runups() As RunupDrawdown()
        Get
            ' Stack.CopyTo writes the top entry first, so reversing the array returns the oldest
            ' entry first. An empty stack gives a zero-length array. Call FinalizeEquity first to
            ' leave out the trailing dummy.
            Dim theRunups(mRunups.Count - 1) As RunupDrawdown
            mRunups.CopyTo(theRunups, 0)
            Array.Reverse(theRunups)
            Return theRunups
        End Get
    End Property

    Public ReadOnly Property Drawdowns() As RunupDrawdown()
        Get
            ' Same ordering as Runups: oldest first after the reverse, and a zero-length array
            ' when the stack is empty.
            Dim theDrawdowns(mDrawDowns.Count - 1) As RunupDrawdown
            mDrawDowns.CopyTo(theDrawdowns, 0)
            Array.Reverse(theDrawdowns)
            Return theDrawdowns
        End Get
    End Property

#End Region

#Region " Instrument equity bar support "
    ''' <summary>
    ''' Writes the instrument's streams through the data-set provider and empties the in-memory
    ''' lists; later reads then come back from the provider. Unknown IDs are ignored.
    ''' </summary>
    Public Sub SaveInstrumentEquity(ByVal InstID As Integer)
        If mInstList.ContainsKey(InstID) Then
            Dim instEqIdx = mInstList(InstID)
            mInstEquityBars(instEqIdx).FlushToDisk()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for an instrument ID outside the portfolio's trading list.
    ''' </summary>
    Public Function InstrumentEquityChange(ByVal InstID As Integer) As Double()
        Dim v As Double()
        v = Nothing

        If mInstList.ContainsKey(InstID) Then
            Dim instEqIdx = mInstList(InstID)
            v = mInstEquityBars(instEqIdx).EquityChange
        End If
        Return v
    End Function

    Public Function InstrumentPriceChange(ByVal InstID As Integer) As Double()
        Dim v As Double()
        v = Nothing

        If mInstList.ContainsKey(InstID) Then
            Dim instEqIdx = mInstList(InstID)
            v = mInstEquityBars(instEqIdx).PriceChange
        End If
        Return v
    End Function

    ''' <summary>
    ''' Adds the price change to the bar, then rebuilds the bar's equity change from unrealized plus
    ''' realized; the price change itself does not enter the equity change.
    ''' </summary>
    Private Sub UpdateInstrumentPriceChg(ByVal instID As Integer, ByVal BarIdx As Integer, ByVal dChange As Double)
        If mInstList.ContainsKey(instID) Then
            Dim instEqIdx = mInstList(instID)
            mInstEquityBars(instEqIdx).SetPriceChg(BarIdx, dChange)
            mInstEquityBars(instEqIdx).SetEquityChg(BarIdx)
        End If
    End Sub

    ''' <summary>
    ''' Accumulates, so several trades closed on one bar add up in the same slot.
    ''' </summary>
    Private Sub UpdateInstrumentRealizedEquity(ByVal InstId As Integer, ByVal BarIdx As Integer, ByVal dRealizedEquityChange As Double)
        If mInstList.ContainsKey(InstId) Then
            Dim instEqIdx = mInstList(InstId)
            mInstEquityBars(instEqIdx).AdjustRealizedEquity(BarIdx, dRealizedEquityChange)
        End If
    End Sub

    Private Sub UpdateInstrumentUnrealizedEquity(ByVal InstId As Integer, ByVal BarIdx As Integer, ByVal dUnrealizedEquityChange As Double)
        If mInstList.ContainsKey(InstId) Then
            Dim instEqIdx = mInstList(InstId)
            mInstEquityBars(instEqIdx).AdjustUnrealizedEquity(BarIdx, dUnrealizedEquityChange)
        End If
    End Sub

    ''' <summary>
    ''' Clears the bar's equity, unrealized and price change for one instrument, while its realized
    ''' change stays.
    ''' </summary>
    Private Sub ResetInstrumentEquityAndPriceChange(ByVal InstId As Integer, ByVal BarIdx As Integer)
        If mInstList.ContainsKey(InstId) Then
            Dim instEqIdx = mInstList(InstId)
            mInstEquityBars(instEqIdx).ResetBar(BarIdx)
        End If
    End Sub
#End Region

#Region " Group equity bar support "
    ''' <summary>
    ''' Saves and empties the group's equity change stream; unknown group IDs are ignored.
    ''' </summary>
    Public Sub SaveGroupEquity(ByVal grpID As Integer)
        If mGroupList.ContainsKey(grpID) Then
            Dim grpIdx = mGroupList(grpID)
            mGroupEquityChangeBars(grpIdx).FlushToDisk()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown group; otherwise the values come from memory, or from the
    ''' provider after a save.
    ''' </summary>
    Public Function GroupEquityChange(ByVal grpID As Integer) As Double()
        Dim v As Double()
        v = Nothing
        If mGroupList.ContainsKey(grpID) Then
            Dim grpIdx = mGroupList(grpID)
            v = mGroupEquityChangeBars(grpIdx).EquityChange
        End If
        Return v
    End Function

    ''' <summary>
    ''' Returns the worst peak-to-trough drop as a value of zero or below, such as -200. An unknown
    ''' group or instrument also gives 0.
    ''' </summary>
    Public Function GroupInstrumentMaxDrawdown(ByVal grpID As Integer, ByVal instID As Integer) As Double
        Dim Drawdown As Double = 0.0R
        If mGroupList.ContainsKey(grpID) Then
            Dim grpIdx = mGroupList(grpID)
            Dim tmpDict = mGroupInstrumentDrawdown(grpIdx)
            If tmpDict.ContainsKey(instID) Then
                Drawdown = tmpDict(instID).MaxDrawdown
            End If
        End If

        Return Drawdown
    End Function

    ''' <summary>
    ''' With DateTime.MinValue, only unrealized amounts are cleared. Otherwise, when the last
    ''' processed day-of-year number is smaller than the given date's, the tracker rolls realized
    ''' equity into its base. An equal or larger day-of-year number only clears unrealized amounts.
    ''' A group instrument missing from the dictionary throws KeyNotFoundException.
    ''' </summary>
    Public Sub InitializeGroupInstruments(ByVal dCurrentDate As DateTime)
        For grpIdx As Integer = 0 To mPortfolio.StrategyGroups.Count - 1
            Dim tmpDict = mGroupInstrumentDrawdown(grpIdx)

            For iv As Integer = 0 To mPortfolio.StrategyGroups(grpIdx).TradingInstrumentIDs.Length - 1
                Dim instID As Integer = mPortfolio.StrategyGroups(grpIdx).TradingInstrumentIDs(iv)

                If dCurrentDate = DateTime.MinValue Then
                    tmpDict(instID).InitializeUnrealizedEquityChange()
                Else
                    If tmpDict(instID).PreviousDateProcessed.DayOfYear < dCurrentDate.DayOfYear Then
                        tmpDict(instID).InitializeCurrentDay()
                    Else
                        tmpDict(instID).InitializeUnrealizedEquityChange()
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clears the unrealized amount of every group instrument so the next round of additions starts
    ''' from zero.
    ''' </summary>
    Public Sub InitializeGroupInstrumentsUnrealizedGain()
        For grpIdx As Integer = 0 To mPortfolio.StrategyGroups.Count - 1
            Dim tmpDict = mGroupInstrumentDrawdown(grpIdx)

            For iv As Integer = 0 To mPortfolio.StrategyGroups(grpIdx).TradingInstrumentIDs.Length - 1
                Dim instID As Integer = mPortfolio.StrategyGroups(grpIdx).TradingInstrumentIDs(iv)
                tmpDict(instID).InitializeUnrealizedEquityChange()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clearing runs first, so unrealized amounts added during the positions call start from zero.
    ''' Each tracker then folds base, realized and unrealized into its drawdown for this date.
    ''' </summary>
    Public Sub CalculateGroupInstrumentDrawdown(ByVal pos As pcPositions, ByVal dcurrentDate As DateTime)
        InitializeGroupInstrumentsUnrealizedGain()
        pos.UpdateGroupInstrumentDrawdowns(dcurrentDate)

        For grpIdx As Integer = 0 To mPortfolio.StrategyGroups.Count - 1
            Dim tmpDict = mGroupInstrumentDrawdown(grpIdx)

            For iv As Integer = 0 To mPortfolio.StrategyGroups(grpIdx).TradingInstrumentIDs.Length - 1
                Dim instID As Integer = mPortfolio.StrategyGroups(grpIdx).TradingInstrumentIDs(iv)
                tmpDict(instID).CalcMaxDrawdown(dcurrentDate)
            Next
        Next
    End Sub
    ''' <summary>
    ''' An unknown group is ignored, while an instrument ID outside the portfolio's trading list
    ''' throws KeyNotFoundException from the dictionary.
    ''' </summary>
    Public Sub UpdateGroupInstrumentUnrealizedEquity(ByVal grpID As Integer, ByVal InstId As Integer, ByVal dEquityChange As Double)
        If mGroupList.ContainsKey(grpID) Then
            Dim grpIdx = mGroupList(grpID)
            Dim tmpDict = mGroupInstrumentDrawdown(grpIdx)
            tmpDict(InstId).AddUnrealizedDrawdown(dEquityChange)
        End If
    End Sub

    ''' <summary>
    ''' Adds to the tracker's realized amount, which stays there until InitializeCurrentDay folds it
    ''' into the base.
    ''' </summary>
    Private Sub UpdateGroupInstrumentRealizedEquity(ByVal grpID As Integer, ByVal InstId As Integer, ByVal dEquityChange As Double)
        If mGroupList.ContainsKey(grpID) Then
            Dim grpIdx = mGroupList(grpID)
            Dim tmpDict = mGroupInstrumentDrawdown(grpIdx)
            tmpDict(InstId).AddRealizedEquity(dEquityChange)
        End If
    End Sub

    Private Sub UpdateGroupRealizedEquity(ByVal grpID As Integer, ByVal BarIdx As Integer, ByVal dRealizedEquityChange As Double)
        If mGroupList.ContainsKey(grpID) Then
            Dim grpIdx = mGroupList(grpID)
            mGroupEquityChangeBars(grpIdx).AdjustRealizedEquity(BarIdx, dRealizedEquityChange)
        End If
    End Sub

    Private Sub UpdateGroupUnRealizedEquity(ByVal grpID As Integer, ByVal BarIdx As Integer, ByVal dUnrealizedEquityChange As Double)
        If mGroupList.ContainsKey(grpID) Then
            Dim grpIdx = mGroupList(grpID)
            mGroupEquityChangeBars(grpIdx).AdjustUnrealizedEquity(BarIdx, dUnrealizedEquityChange)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the group's equity change for the bar from the unrealized and realized amounts
    ''' accumulated by the two methods above.
    ''' </summary>
    Private Sub UpdateGroupEquity(ByVal grpID As Integer, ByVal BarIdx As Integer)
        If mGroupList.ContainsKey(grpID) Then
            Dim grpIdx = mGroupList(grpID)
            mGroupEquityChangeBars(grpIdx).SetEquityChg(BarIdx)
        End If
    End Sub

    ''' <summary>
    ''' Clears the group's equity and unrealized change for the bar, but keeps the realized change
    ''' already booked from closed trades.
    ''' </summary>
    Private Sub ResetGroupEquity(ByVal grpID As Integer, ByVal BarIdx As Integer)
        If mGroupList.ContainsKey(grpID) Then
            Dim grpIdx = mGroupList(grpID)
            mGroupEquityChangeBars(grpIdx).ResetBar(BarIdx)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Posts each group instrument's price change for the bar in money, then rebuilds the group's
    ''' equity change. SetPriceChg adds, so an instrument traded in two groups receives both groups'
    ''' changes summed on the same bar.
    ''' </summary>
    Public Sub UpdateInstrumentPriceChg(ByVal portBar As Integer)
        For Each grp As pcGroup In mPortfolio.StrategyGroups
            ' update all equity changes for each group and instrument
            For x As Integer = 0 To grp.TradingInstrumentIDs.Length - 1
                ' This variable holds an instrument ID, used both to key InstrumentPrices and to
                ' find the instrument's stream.
                Dim instIndex As Integer = grp.TradingInstrumentIDs(x)
                Dim dChange As Double = 0.0R

                Dim pobj As pcPrice = grp.InstrumentPrices(instIndex)
                If Not pobj.IsMissing Then
                    ' With a missing price or no previous bar, the change stays 0, but 0 is still
                    ' posted and the equity change is still rebuilt.
                    If portBar >= 1 And pobj.PreviousBarAvailable Then
                        Dim dCurrent As Double = pobj.Close(0)
                        Dim dPrevious As Double = pobj.Close(1)

                        ' A nonzero conversion ID converts the change to portfolio currency.
                        ' DIVISOR converts each close at its own bar's rate, and MULTIPLIER
                        ' converts the raw price difference at the current rate. Any other
                        ' investment type with a conversion ID leaves the change at 0.
                        Dim convRateId As Integer = pobj.Instrument.ConversionRateID
                        If convRateId <> 0 Then
                            Dim dCurrentExchangeRate As Double = grp.Portfolio.ExchangeRates.ExchangeRate(convRateId, grp.IsDaily, 0.0R, False, pobj.BarDate(0))
                            If pobj.Instrument.InvestmentType = pmStruct.pmData.ConversionTypeCode.DIVISOR Then
                                Dim dPreviousExchangeRate As Double = grp.Portfolio.ExchangeRates.ExchangeRate(convRateId, grp.IsDaily, 0.0R, False, pobj.BarDate(1))
                                dChange = dCurrent * dCurrentExchangeRate - dPrevious * dPreviousExchangeRate
                            ElseIf pobj.Instrument.InvestmentType = pmStruct.pmData.ConversionTypeCode.MULTIPLIER Then
                                dChange = (dCurrent - dPrevious) * dCurrentExchangeRate
                            End If
                        Else
                            dChange = dCurrent - dPrevious
                        End If
                        ' Scales the change to money: closes of 101.5 and 100 with no conversion
                        ' and point value 50 give 75.
                        dChange *= pobj.Instrument.PointValue
                    End If
                End If
                ' update the price for this instrument
                UpdateInstrumentPriceChg(instIndex, portBar, dChange)

            Next

            ' update the price for the group
            UpdateGroupEquity(grp.GroupID, portBar)

        Next
    End Sub

#Region " update method "
    ''' <summary>
    ''' Rebuilds a bar's open-position figures from scratch, so repeated calls for the same bar do
    ''' not double count. With updRUDD set, it also posts per-bar unrealized changes, stores each
    ''' position's last profit, extends runups and drawdowns, and records price changes. Unrealized
    ''' changes are reset at the top as well, so a repeated call replaces them rather than adding to
    ''' them.
    ''' </summary>
    Public Sub Update(ByVal theBarIndex As Integer, ByVal thePositionList As pcPositions, ByVal updRUDD As Boolean)
        ' calculate current open positions for the bar
        Dim currentBar As EquityBar = Bar(theBarIndex)
        ' Open totals are cleared on the portfolio bar, each group bar and each change stream,
        ' while realized figures from trades closed on this bar are kept.
        currentBar.ResetOpenPositions()

        For Each grp As pcGroup In mPortfolio.StrategyGroups
            mGroupEquityBars(grp.GroupID)(theBarIndex - 1).ResetOpenPositions()
            ResetGroupEquity(grp.GroupID, theBarIndex)
        Next

        For Each instEq As InstrumentEquityBars In mInstEquityBars
            instEq.ResetBar(theBarIndex)
        Next

        For Each grp As pcGroup In mPortfolio.StrategyGroups
            mGroupEquityBars(grp.GroupID)(theBarIndex - 1).ResetOpenPositions()
        Next

        For x As Integer = 0 To thePositionList.Count - 1
            Dim thisPos As pcPositions.Position = thePositionList.Items(x)
            ' Profit comes from CurrentProfit(False) before any update, and it is stored as
            ' LastProfitAmount whenever updRUDD is set, including for positions not yet entered.
            Dim lastProfit As Double = thisPos.CurrentProfit(False)

            ' Positions whose entry bar comes after this bar add nothing to the open totals.
            If thisPos.EntryGrpPriceBar <= theBarIndex Then   ' if we've entered
                Dim closingprice As Double = thisPos.PriceObj.Open()
                Dim commissionPaid As Double = thisPos.Group.CommissionOneSide(thisPos.Contracts, closingprice)
                Dim slippagepaid As Double = thisPos.Group.SlippageAmount(thisPos.Contracts, thisPos.PriceObj.Instrument.MinMove)
                ' Profit net of one-side commission at the open price and slippage on MinMove:
                ' 1200 profit, 10 commission and 15 slippage give 1175.
                Dim lastprofitadjusted As Double = lastProfit - commissionPaid - slippagepaid
                Dim lastopenamount As Double = thisPos.CurrentOpenAmount(theBarIndex)

                ' update the bar's open gains and amounts
                currentBar.SetOpenPositionEquity(thisPos.Type, lastopenamount, lastprofitadjusted)
                mGroupEquityBars(thisPos.Group.GroupID)(theBarIndex - 1).SetOpenPositionEquity(thisPos.Type, lastopenamount, lastprofitadjusted)

                If updRUDD Then
                    Dim changeInEquity As Double = 0.0R
                    If thisPos.PriceObj.IsMissing Then
                        changeInEquity = 0.0R
                    Else
                        ' A position carried from an earlier date contributes only its change
                        ' against CurrentProfit() with default arguments, net of the same costs. A
                        ' position entered on this bar's date contributes its whole adjusted
                        ' profit, and a missing price contributes 0.
                        If thisPos.EntryDate < currentBar.BarDate Then
                            changeInEquity = lastprofitadjusted - (thisPos.CurrentProfit() - commissionPaid - slippagepaid)
                        Else
                            changeInEquity = lastprofitadjusted
                        End If
                    End If

                    UpdateInstrumentUnrealizedEquity(thisPos.InstrumentId, theBarIndex, changeInEquity)
                    ' A failure in the group update is logged and rethrown after the instrument
                    ' stream has already been updated.
                    Try
                        UpdateGroupUnRealizedEquity(thisPos.Group.GroupID, theBarIndex, changeInEquity)
                    Catch ex As Exception
                        pmError.PexErrorLog.Write("pcEquity.Update - exception while updating equities: " + ex.Message)
                        Throw
                    End Try
                End If

            End If
            If updRUDD Then thisPos.LastProfitAmount = lastProfit
        Next

        ' and calculate the change in equity 
        If updRUDD Then
            ' calculate runups and drawdowns
            UpdateRunupDrawdown(theBarIndex)

            ' Price changes are posted last, so SetEquityChg in that step sums this bar's finished
            ' unrealized and realized amounts.
            UpdateInstrumentPriceChg(theBarIndex)
        End If
    End Sub

    'we need the closed position profit because p.CurrentProfit(false) won't give the correct number when the position is closed before the EOD
    Public Sub AdjustInstrumentRealizedGain(ByVal pos As pcPositions.Position, ByVal baridx As Integer, ByVal closedPositionProfit As Double, ByVal closedPositionQty As Integer)
        ' For a position entered on an earlier date, the realized change is the closed profit
        ' minus CurrentProfit() net of costs on the closed quantity, so closing at 900 against a
        ' prior net of 700 posts 200. For a position entered on this bar's date, the full closed
        ' profit is posted.
        Dim changeInEquity As Double = 0.0R
        If pos.PriceObj.IsMissing Then
            changeInEquity = 0.0R
        Else
            ' BarDate throws BarNotFoundException if baridx is outside the curve.
            If pos.EntryDate < BarDate(baridx) Then
                Dim lastProfit As Double = pos.CurrentProfit()
                Dim commissionPaid As Double = pos.Group.CommissionOneSide(closedPositionQty, lastProfit)
                Dim slippagepaid As Double = pos.Group.SlippageAmount(closedPositionQty, pos.PriceObj.Instrument.MinMove)
                changeInEquity = closedPositionProfit - (lastProfit - commissionPaid - slippagepaid)
            Else
                changeInEquity = closedPositionProfit
            End If
        End If
        ' The instrument stream is updated first. Exceptions from the two group updates are caught
        ' and dropped, which leaves the instrument change in place. The group instrument tracker
        ' receives the whole closed profit, not the change.
        UpdateInstrumentRealizedEquity(pos.InstrumentId, baridx, changeInEquity)
        Try
            UpdateGroupRealizedEquity(pos.Group.GroupID, baridx, changeInEquity)
            UpdateGroupInstrumentRealizedEquity(pos.Group.GroupID, pos.InstrumentId, closedPositionProfit)
        Catch ex As Exception
        End Try

    End Sub

#End Region



#Region " equity adjustments from trades "
    ''' <summary>
    ''' Changes only this bar's cash and its CashOnHandChange. Later bars pick up the new cash only
    ''' if they are added afterwards, since AddEquityBar copies cash when it creates a bar.
    ''' </summary>
    Public Sub AdjustCashOnHand(ByVal baridx As Integer, ByVal cashOnHandAdjustment As Double)
        Bar(baridx).AdjustCashOnHand(cashOnHandAdjustment)
    End Sub

    ''' <summary>
    ''' Books a closed trade on the portfolio bar and, if the group ID is known, on that group's
    ''' bar; the counts and totals carry into bars added later.
    ''' </summary>
    Public Sub AdjustRealizedGain(ByVal baridx As Integer, ByVal closedPositionProfit As Double, ByVal isShortPos As Boolean, ByVal grpID As Integer)
        Bar(baridx).AdjustRealizedGain(closedPositionProfit, isShortPos)
        If mGroupEquityBars.ContainsKey(grpID) Then
            mGroupEquityBars(grpID)(baridx - 1).AdjustRealizedGain(closedPositionProfit, isShortPos)
        End If
    End Sub

#End Region

#Region " live equity calculation and tracking "

    ''' <summary>
    ''' Accumulates across calls without touching any bar.
    ''' </summary>
    Public Sub AdjustLiveCashOnHand(ByVal cashOnHandAdjustment As Double)
        mLiveCashOnHandAdjustment += cashOnHandAdjustment
    End Sub

    Public Sub AdjustLiveRealizedGain(ByVal closedPositionProfit As Double)
        mLiveRealizedGainAdjustment += closedPositionProfit
    End Sub
#End Region

    ''' <summary>
    ''' Call after the last bar and before reading Runups or Drawdowns, so that unfinished dummy
    ''' candidates are dropped.
    ''' </summary>
    Public Sub FinalizeEquity()
        FinalizeRUDD()
    End Sub

    ''' <summary>
    ''' Builds the table once and caches it; bars added or changed later appear only when
    ''' ForceReCreate is True.
    ''' </summary>
    Public Function EquityDataSet(Optional ByVal ForceReCreate As Boolean = False) As DataSet
        If mEquityDataSet Is Nothing OrElse ForceReCreate Then
            mEquityDataSet = CreateEquityDataSet()
        End If
        Return mEquityDataSet
    End Function

    ''' <summary>
    ''' Shares the cache with EquityDataSet and returns its single table.
    ''' </summary>
    Public Function EquityDataTable(Optional ByVal ForceReCreate As Boolean = False) As DataTable
        If mEquityDataSet Is Nothing OrElse ForceReCreate Then
            mEquityDataSet = CreateEquityDataSet()
        End If
        Return mEquityDataSet.Tables(0) ' only one table in dataset
    End Function

    Private Function CreateEquityDataSet() As DataSet
        ' Builds one row per bar with date, equity, cash, change from the previous bar and Pct
        ' Change. Pct Change here is the ratio eq/priorEq, so 110000 after 100000 gives 1.1, which
        ' is PercentChangeFromPrevBar plus 1. The first row has a change of 0 and a ratio of 1.0.
        Dim ds As DataSet = New DataSet("Equity")
        Dim dt As DataTable = ds.Tables.Add("Equity")
        With dt
            .Columns.Add("Date", GetType(DateTime))
            .Columns.Add("Equity", GetType(Double))
            .Columns.Add("Cash", GetType(Double))
            .Columns.Add("Change", GetType(Double))
            .Columns.Add("Pct Change", GetType(Double))


            For baridx As Integer = 1 To Me.EquityBarCount
                Dim eq As Double = Equity(baridx)
                Dim eqChg As Double
                Dim pctChg As Double

                If baridx > 1 Then
                    Dim priorEq As Double = Equity(baridx - 1)
                    eqChg = eq - priorEq
                    If priorEq = 0 Then
                        If eq > 0 Then
                            pctChg = Double.PositiveInfinity
                        ElseIf eq < 0 Then
                            pctChg = Double.NegativeInfinity
                        Else
                            pctChg = Double.NaN
                        End If
                    Else
                        pctChg = eq / priorEq
                    End If
                Else
                    eqChg = 0.0R
                    pctChg = 1.0R
                End If
                Dim barvals() As Object = {BarDate(baridx), eq, CashOnHand(baridx), eqChg, pctChg}
                .Rows.Add(barvals)
            Next

        End With

        Return ds
    End Function

#Region "Equity Log Debug"

    ''' <summary>
    ''' Logs a header naming each instrument, then one line per bar with equity, realized gain, open
    ''' profit, cash and each instrument's equity change. Streams already saved are read back
    ''' through EquityChange, and every stream must supply at least EquityBarCount values.
    ''' </summary>
    Public Sub WriteEquityCurveLog()
        Dim instcount As Integer = mInstEquityBars.Length - 1
        Dim instEqChg As Double(,) = Nothing ' pointer to the price change array
        ' Rows are instrument slots and columns are bars. With no bars the column bound is -1, and
        ' only the header is logged.
        ReDim instEqChg(instcount, Me.EquityBarCount - 1)

        Dim i As Integer
        Dim t() As Double = Nothing ' next entire array of instrument values
        Dim line As String = "Bar, Date, Equity, Realized Gain, Unrealized Gain, Cash On Hand"

        ' first, build the instrument array of equity change, one per instrument
        i = 0
        For Each grp As InstrumentEquityBars In mInstEquityBars
            line += "," & grp.Symbol
            t = grp.EquityChange
            For x As Integer = 0 To Me.EquityBarCount - 1
                instEqChg(i, x) = t(x)
            Next
            i += 1
        Next
        ' now output each equity bar. The final value should be obvious

        pmError.PexErrorLog.Write(line)

        For barIdx As Integer = 1 To Me.EquityBarCount
            Dim theBar As EquityBar = Me.Bar(barIdx)

            line = barIdx.ToString + ", " + theBar.BarDate.ToString("MM/dd/yyyy HH:mm") + ", " + theBar.Equity.ToString + "," + theBar.RealizedGain.ToString + "," + theBar.OpenProfit.ToString + "," + theBar.CashOnHand.ToString
            For v As Integer = 0 To instcount
                line = line & "," & instEqChg(v, barIdx - 1)
            Next

            pmError.PexErrorLog.Write(line)
        Next

    End Sub
#End Region

#Region " local classes "
    ''' <summary>
    ''' Message is built on every read from a resource format string and the bar index, which is 0
    ''' when the parameterless constructor is used.
    ''' </summary>
    <Serializable()> _
    Public Class BarNotFoundException
        Inherits Exception

        Private mBar As Integer = 0

        Public Sub New()
            Me.mBar = 0
        End Sub

        Public Sub New(ByVal baridx As Integer)
            Me.mBar = baridx
        End Sub

        Public Overrides ReadOnly Property Message() As String
            Get
                Return String.Format(pmResources.Properties.Resources.ERROR_EQUITY_BAR_DOES_NOT_EXIST, Me.mBar)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds one bar's snapshot. Realized totals and trade counts are cumulative: they are copied
    ''' from the previous bar at creation and increased by AdjustRealizedGain. Open-position fields
    ''' hold only this bar's positions and are rebuilt by Update.
    ''' </summary>
    Public Class EquityBar
        Private mDate As DateTime

        Private mEquity As Double = 0.0
        Private mCashOnHand As Double = 0.0
        Private mOpenAmt As Double = 0.0
        Private mOpenLong As Double = 0.0
        Private mOpenShort As Double = 0.0
        Private mOpenGross As Double = 0.0
        Private mOpenProfit As Double = 0.0
        Private mOpenLongProfit As Double = 0.0
        Private mOpenShortProfit As Double = 0.0
        Private mRealizedGain As Double = 0.0
        Private mRealizedLongGain As Double = 0.0
        Private mRealizedShortGain As Double = 0.0
        Private mRealizedGrossProfit As Double = 0.0
        Private mRealizedLongGrossProfit As Double = 0.0
        Private mRealizedShortGrossProfit As Double = 0.0
        Private mRealizedGrossLoss As Double = 0.0
        Private mRealizedLongGrossLoss As Double = 0.0
        Private mRealizedShortGrossLoss As Double = 0.0
        Private mNumTrades As Integer = 0
        Private mNumWinTrades As Integer = 0
        Private mNumLossTrades As Integer = 0
        Private mNumLongTrades As Integer = 0
        Private mNumLongWinTrades As Integer = 0
        Private mNumLongLossTrades As Integer = 0
        Private mNumShortTrades As Integer = 0
        Private mNumShortWinTrades As Integer = 0
        Private mNumShortLossTrades As Integer = 0
        Private mInitialEquity As Double = 0.0
        Private mCashOnHandChange As Double = 0.0
        ''' <summary>
        ''' Chooses how Equity is derived: cash on hand plus open amount when True, and initial
        ''' equity plus open profit plus realized gain when False, its starting value.
        ''' </summary>
        Private bEquityThroughCashAdj As Boolean = False

        ' equity properties
        Public ReadOnly Property BarDate() As DateTime
            Get
                Return Me.mDate
            End Get
        End Property

        Public ReadOnly Property Equity() As Double
            Get
                ' Recomputes on every read and stores the result in mEquity, so a value set by the
                ' constructor, Reset or Adjust is replaced at the next read. In the default mode,
                ' initial 100000, open profit 2500 and realized gain -1000 give 101500.
                If bEquityThroughCashAdj Then
                    Me.mEquity = Me.mOpenAmt + Me.mCashOnHand
                    Return Me.mEquity
                Else
                    Me.mEquity = Me.mInitialEquity + Me.mOpenProfit + Me.mRealizedGain
                    Return Me.mEquity
                End If
            End Get
        End Property

        Public ReadOnly Property OpenPositionEquity() As Double
            Get
                If bEquityThroughCashAdj Then
                    Return Me.mOpenAmt
                Else
                    Return Me.mOpenProfit
                End If
            End Get
        End Property

        Public ReadOnly Property RealizedEquity() As Double
            Get
                If bEquityThroughCashAdj Then
                    Return Me.mCashOnHand
                Else
                    Return Me.mInitialEquity + Me.mRealizedGain
                End If
            End Get
        End Property

        Public ReadOnly Property CashOnHand() As Double
            Get
                Return Me.mCashOnHand
            End Get
        End Property

        Public ReadOnly Property OpenAmt() As Double
            Get
                Return Me.mOpenAmt
            End Get
        End Property

        Public ReadOnly Property OpenLong() As Double
            Get
                Return Me.mOpenLong
            End Get
        End Property

        Public ReadOnly Property OpenShort() As Double
            Get
                Return Me.mOpenShort
            End Get
        End Property

        Public ReadOnly Property OpenGross() As Double
            Get
                Return Me.mOpenGross
            End Get
        End Property

        Public ReadOnly Property OpenProfit() As Double
            Get
                Return Me.mOpenProfit
            End Get
        End Property

        Public ReadOnly Property OpenLongProfit() As Double
            Get
                Return Me.mOpenLongProfit
            End Get
        End Property

        Public ReadOnly Property OpenShortProfit() As Double
            Get
                Return Me.mOpenShortProfit
            End Get
        End Property

        Public ReadOnly Property RealizedGain() As Double
            Get
                Return Me.mRealizedGain
            End Get
        End Property

        Public ReadOnly Property RealizedLongGain() As Double
            Get
                Return Me.mRealizedLongGain
            End Get
        End Property

        Public ReadOnly Property RealizedShortGain() As Double
            Get
                Return Me.mRealizedShortGain
            End Get
        End Property

        Public ReadOnly Property RealizedGrossProfit() As Double
            Get
                Return Me.mRealizedGrossProfit
            End Get
        End Property

        Public ReadOnly Property RealizedLongGrossProfit() As Double
            Get
                Return Me.mRealizedLongGrossProfit
            End Get
        End Property

        Public ReadOnly Property RealizedShortGrossProfit() As Double
            Get
                Return Me.mRealizedShortGrossProfit
            End Get
        End Property

        Public ReadOnly Property RealizedGrossLoss() As Double
            Get
                Return Me.mRealizedGrossLoss
            End Get
        End Property

        Public ReadOnly Property RealizedLongGrossLoss() As Double
            Get
                Return Me.mRealizedLongGrossLoss
            End Get
        End Property

        Public ReadOnly Property RealizedShortGrossLoss() As Double
            Get
                Return Me.mRealizedShortGrossLoss
            End Get
        End Property

        Public ReadOnly Property NumTrades() As Integer
            Get
                Return Me.mNumTrades
            End Get
        End Property

        Public ReadOnly Property NumLongTrades() As Integer
            Get
                Return Me.mNumLongTrades
            End Get
        End Property

        Public ReadOnly Property NumShortTrades() As Integer
            Get
                Return Me.mNumShortTrades
            End Get
        End Property

        Public ReadOnly Property NumWinTrades() As Integer
            Get
                Return Me.mNumWinTrades
            End Get
        End Property

        Public ReadOnly Property NumLongWinTrades() As Integer
            Get
                Return Me.mNumLongWinTrades
            End Get
        End Property

        Public ReadOnly Property NumShortWinTrades() As Integer
            Get
                Return Me.mNumShortWinTrades
            End Get
        End Property

        Public ReadOnly Property NumLossTrades() As Integer
            Get
                Return Me.mNumLossTrades
            End Get
        End Property

        Public ReadOnly Property NumLongLossTrades() As Integer
            Get
                Return Me.mNumLongLossTrades
            End Get
        End Property

        Public ReadOnly Property NumShortLossTrades() As Integer
            Get
                Return Me.mNumShortLossTrades
            End Get
        End Property

        Public ReadOnly Property InitialEquity() As Double
            Get
                Return Me.mInitialEquity
            End Get
        End Property

        ''' <summary>
        ''' Sum of the AdjustCashOnHand calls on this bar only; it is not copied from the previous
        ''' bar.
        ''' </summary>
        Public ReadOnly Property CashOnHandChange() As Double
            Get
                Return mCashOnHandChange
            End Get
        End Property

        ' equity constructor
        Public Sub New(ByVal eqDate As DateTime, ByVal initialEq As Double, ByVal eq As Double, ByVal cash As Double, ByVal prevBar As EquityBar)
            ' eq and cash seed the bar, and initialEq anchors the default Equity formula. Open
            ' positions and the cash change start at zero even when prevBar is given.
            Me.mDate = eqDate
            mInitialEquity = initialEq
            Me.mEquity = eq
            Me.mCashOnHand = cash
            If Not prevBar Is Nothing Then
                Me.mRealizedGain = prevBar.mRealizedGain
                Me.mRealizedLongGain = prevBar.mRealizedLongGain
                Me.mRealizedShortGain = prevBar.mRealizedShortGain

                Me.mRealizedGrossProfit = prevBar.mRealizedGrossProfit
                Me.mRealizedLongGrossProfit = prevBar.mRealizedLongGrossProfit
                Me.mRealizedShortGrossProfit = prevBar.mRealizedShortGrossProfit

                Me.mRealizedGrossLoss = prevBar.mRealizedGrossLoss
                Me.mRealizedLongGrossLoss = prevBar.mRealizedLongGrossLoss
                Me.mRealizedShortGrossLoss = prevBar.mRealizedShortGrossLoss

                Me.mNumTrades = prevBar.mNumTrades
                Me.mNumWinTrades = prevBar.mNumWinTrades
                Me.mNumLossTrades = prevBar.mNumLossTrades

                Me.mNumLongTrades = prevBar.mNumLongTrades
                Me.mNumLongWinTrades = prevBar.mNumLongWinTrades
                Me.mNumLongLossTrades = prevBar.mNumLongLossTrades

                Me.mNumShortTrades = prevBar.mNumShortTrades
                Me.mNumShortWinTrades = prevBar.mNumShortWinTrades
                Me.mNumShortLossTrades = prevBar.mNumShortLossTrades
            End If
        End Sub

        ' equity Methods
        Public Sub Reset(ByVal eq As Double, ByVal cash As Double)
            ' Keeps realized totals and counts; only equity, cash and open positions change.
            Me.mEquity = eq
            Me.mCashOnHand = cash
            Me.ResetOpenPositions()
        End Sub

        ''' <summary>
        ''' Shifts the stored equity and cash; the stored equity is replaced whenever Equity is
        ''' read.
        ''' </summary>
        Public Sub Adjust(Optional ByVal eq As Double = 0.0R, Optional ByVal cash As Double = 0.0R)
            Me.mEquity += eq
            Me.mCashOnHand += cash
        End Sub

        Public Sub AdjustCashOnHand(ByVal cashadj As Double)
            mCashOnHandChange += cashadj
            mCashOnHand += cashadj
        End Sub

        Public Sub ResetOpenPositions()
            Me.mOpenAmt = 0.0R
            Me.mOpenLong = 0.0R
            Me.mOpenShort = 0.0R
            Me.mOpenGross = 0.0R
            Me.mOpenProfit = 0.0R
            Me.mOpenLongProfit = 0.0R
            Me.mOpenShortProfit = 0.0R
        End Sub

        ' updates the open position data - the open amount, the open equity
        Public Sub SetOpenPositionEquity(ByVal thePositionType As pmStruct.pmData.PositionType, ByVal amt As Double, ByVal pft As Double)
            ' Accumulates per position. Long amounts raise OpenGross and short amounts lower it,
            ' while OpenAmt adds both, so long 5000 and short 3000 give OpenAmt 8000 and OpenGross
            ' 2000.
            mOpenProfit += pft
            mOpenAmt += amt

            If thePositionType = pmStruct.pmData.PositionType.SHORT Then
                ' short position
                mOpenShortProfit += pft
                mOpenShort += amt
                mOpenGross -= amt
            Else
                ' long position
                mOpenLongProfit += pft
                mOpenLong += amt
                mOpenGross += amt
            End If
        End Sub

        ''' <summary>
        ''' Every call counts one trade. A gain of exactly 0 falls into the else branch and counts
        ''' as a losing trade adding 0 to gross loss, so gross loss totals are sums of zero or
        ''' negative gains.
        ''' </summary>
        Public Sub AdjustRealizedGain(ByVal gainAdj As Double, ByVal isShortPos As Boolean)
            mRealizedGain += gainAdj

            ' number of trades
            mNumTrades += 1

            ' number of long/short trades
            If isShortPos Then
                mNumShortTrades += 1
                mRealizedShortGain += gainAdj
            Else
                mNumLongTrades += 1
                mRealizedLongGain += gainAdj
            End If

            ' number of win/loss trades
            If gainAdj > 0 Then
                mRealizedGrossProfit += gainAdj
                mNumWinTrades += 1
                If isShortPos Then
                    mNumShortWinTrades += 1
                    mRealizedShortGrossProfit += gainAdj
                Else
                    mNumLongWinTrades += 1
                    mRealizedLongGrossProfit += gainAdj
                End If
            Else
                mRealizedGrossLoss += gainAdj
                mNumLossTrades += 1
                If isShortPos Then
                    mNumShortLossTrades += 1
                    mRealizedShortGrossLoss += gainAdj
                Else
                    mNumLongLossTrades += 1
                    mRealizedLongGrossLoss += gainAdj
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            ' Shows mEquity as it was last stored, which is the value from the latest Equity read
            ' or from the constructor.
            Return String.Format(pmResources.Properties.Resources.DISPLAY_EQUITY_BAR_STRING, mDate.ToShortDateString(), _
                        mEquity, mInitialEquity, mOpenAmt, mOpenGross, mOpenProfit, _
                        mRealizedGain)
        End Function

    End Class

    ' declare a local class to hold open equity and equity change for each instrument regardless of if the instrument is traded in outright group or spread
    Public Class InstrumentEquityBars
        ''' <summary>
        ''' Per-bar change streams for one instrument or one group, depending on mStreamType; for a
        ''' group stream, mInstrumentID holds the group ID.
        ''' </summary>
        Private mInstrumentID As Integer = 0
        Private mSymbol As String = String.Empty
        Private mBarCount As Integer = 0
        Private mdspA As dspAnalysis = Nothing
        Private mEquityChg As List(Of Double) = Nothing
        Private mUnrealizedEquityChg As List(Of Double) = Nothing
        Private mRealizedEquityChg As List(Of Double) = Nothing
        Private mPriceChg As List(Of Double) = Nothing
        ''' <summary>
        ''' Offset subtracted from every bar index; nothing in this class changes it from 0, so bar
        ''' n maps to list position n-1.
        ''' </summary>
        Private mFirstBarIdxInMemory As Integer = 0
        Private mMaxBarsInMemory As Integer = 1000

        Private mStreamType As Integer = 0
        Private mUsePriceChange As Boolean = False

        ''' <summary>
        ''' The stream type selects the provider's save and load calls. Any other value makes
        ''' FlushToDisk do nothing and EquityChange return Nothing.
        ''' </summary>
        Friend Const STREAM_DAILY_GROUP_EQUITY As Integer = 1
        Friend Const STREAM_DAILY_INSTRUMENT_EQUITY As Integer = 3

        Public Sub New(ByVal dspA As dspAnalysis, ByVal InstID As Integer, ByVal symbol As String, ByVal equityStreamType As Integer, Optional ByVal usePriceChg As Boolean = False)
            mdspA = dspA
            mInstrumentID = InstID
            mSymbol = symbol
            mUsePriceChange = usePriceChg
            mStreamType = equityStreamType
            mEquityChg = New List(Of Double)
            mUnrealizedEquityChg = New List(Of Double)
            mRealizedEquityChg = New List(Of Double)
            If mUsePriceChange Then
                mPriceChg = New List(Of Double)
            End If
        End Sub

        ''' <summary>
        ''' Starts new empty lists and a zero bar count, so the next AddEquityBar becomes bar 1.
        ''' </summary>
        Public Sub ResetBars()
            mEquityChg = New List(Of Double)
            mUnrealizedEquityChg = New List(Of Double)
            mRealizedEquityChg = New List(Of Double)

            If mUsePriceChange Then
                mPriceChg = New List(Of Double)
            End If
            mBarCount = 0
        End Sub

        ' add a bar to the list
        Public Sub AddEquityBar()
            ' Keeps the three lists, and the price list when enabled, at the same length as
            ' mBarCount; a failure is logged with the symbol and ID, then rethrown.
            Try
                mBarCount += 1
                mEquityChg.Add(0.0R)
                mUnrealizedEquityChg.Add(0.0R)
                mRealizedEquityChg.Add(0.0R)
                If mUsePriceChange Then
                    mPriceChg.Add(0.0R)
                End If

            Catch ex As Exception
                pmError.PexErrorLog.Write("Error in AddEquityBar using list for " + mSymbol + " (" + mInstrumentID.ToString + ") - " + ex.Message)
                pmError.PexErrorLog.Write(ex.StackTrace)
                Throw
            End Try
        End Sub

        ' flush the list to disk
        Public Sub FlushToDisk()
            ' Nothing is saved when no bars are in memory. After a save the equity and price lists
            ' are emptied, so EquityChange and PriceChange read back from the provider.
            If mEquityChg.Count = 0 Then Exit Sub

            Select Case mStreamType
                Case STREAM_DAILY_GROUP_EQUITY
                    mdspA.SaveGroupEquityCurve(mInstrumentID, mEquityChg.ToArray)
                Case STREAM_DAILY_INSTRUMENT_EQUITY
                    mdspA.SaveInstrumentEquityCurve(mInstrumentID, mEquityChg.ToArray)
                    If mUsePriceChange Then
                        mdspA.SaveInstrumentPriceChanges(mInstrumentID, mPriceChg.ToArray)
                    End If
                Case Else
                    Exit Sub
            End Select

            mEquityChg.Clear()
            If mUsePriceChange Then mPriceChg.Clear()

        End Sub

        Public ReadOnly Property InstrumentID() As Integer
            Get
                Return mInstrumentID
            End Get
        End Property

        Public ReadOnly Property Symbol() As String
            Get
                Return mSymbol
            End Get
        End Property

        ' gets the entire equity curve or reads it from disk
        Public ReadOnly Property EquityChange() As Double()
            Get
                ' In-memory values take priority whenever any exist. An empty list means either no
                ' bars yet or a completed save, and both cases load from the provider.
                If mEquityChg.Count > 0 Then
                    Return mEquityChg.ToArray
                Else
                    Select Case mStreamType
                        Case STREAM_DAILY_GROUP_EQUITY
                            Return mdspA.LoadGroupEquityCurve(mInstrumentID)
                        Case STREAM_DAILY_INSTRUMENT_EQUITY
                            Return mdspA.LoadInstrumentEquityCurve(mInstrumentID)
                    End Select
                End If
                ' if we haven't found anything, return nothing
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property PriceChange() As Double()
            Get
                Dim pc As Double()
                ' gets the entire equity curve or reads it from disk
                If mEquityChg.Count > 0 Then
                    ' While the equity list has values, price changes come from mPriceChg.
                    ' Otherwise they load only for instrument streams built with usePriceChg, and
                    ' every other stream returns Nothing.
                    pc = mPriceChg.ToArray

                Else
                    Dim okReturn As Boolean = False
                    Select Case mStreamType
                        Case STREAM_DAILY_INSTRUMENT_EQUITY
                            If mUsePriceChange Then
                                pc = mdspA.LoadInstrumentPriceChanges(mInstrumentID)
                                okReturn = True
                            End If
                    End Select
                    If Not okReturn Then Return Nothing
                End If
                ' if we have been in memory, return the value
                Return pc
            End Get
        End Property

        ' if you use a bar function method below, you must flush the array to disk before reading the array or call the single read method
        ' these are zero based bar index relative to mfirstbaridx (0 = first bar). bar index is 1-based.
        Public Sub SetPriceChg(ByVal BarIdx As Integer, ByVal chg As Double)
            ' Only streams created with usePriceChg keep price changes, and other streams ignore
            ' this call. The value is added, so repeated calls for the same bar sum.
            If Not mPriceChg Is Nothing Then
                Dim barid As Integer = BarIdx - mFirstBarIdxInMemory - 1
                ' Bar 1 maps to position 0, and indexes outside 0 to mBarCount-1 are skipped
                ' without error; the methods below apply the same mapping and bound.
                If barid >= 0 And barid < mBarCount Then
                    mPriceChg(barid) += chg
                End If
            End If
        End Sub

        ''' <summary>
        ''' Equity change is unrealized plus realized for the bar, so -300 unrealized and 500
        ''' realized give 200. It must be rerun after either part changes.
        ''' </summary>
        Public Sub SetEquityChg(ByVal BarIdx As Integer)
            Dim barid As Integer = BarIdx - mFirstBarIdxInMemory - 1
            If barid >= 0 And barid < mBarCount Then
                mEquityChg(barid) = mUnrealizedEquityChg(barid) + mRealizedEquityChg(barid)
            End If
        End Sub

        Public Sub AdjustRealizedEquity(ByVal BarIdx As Integer, ByVal dRealizedGain As Double)
            Dim barid As Integer = BarIdx - mFirstBarIdxInMemory - 1
            If barid >= 0 AndAlso barid < mBarCount Then
                mRealizedEquityChg(barid) += dRealizedGain
            End If
        End Sub

        Public Sub AdjustUnrealizedEquity(ByVal BarIdx As Integer, ByVal dUnrealizedGain As Double)
            Dim barid As Integer = BarIdx - mFirstBarIdxInMemory - 1
            If barid >= 0 AndAlso barid < mBarCount Then
                mUnrealizedEquityChg(barid) += dUnrealizedGain
            End If
        End Sub

        ''' <summary>
        ''' Keeps the realized change, so trades closed on this bar survive Update resetting and
        ''' rebuilding the bar.
        ''' </summary>
        Public Sub ResetBar(ByVal BarIdx As Integer)
            Dim barid As Integer = BarIdx - mFirstBarIdxInMemory - 1
            If barid >= 0 AndAlso barid < mBarCount Then
                mEquityChg(barid) = 0.0R
                mUnrealizedEquityChg(barid) = 0.0R
                If Not (mPriceChg Is Nothing) Then
                    mPriceChg(barid) = 0.0R
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes recent bars' equity, unrealized and realized changes to the backtest log, newest
        ''' first, only when mBarCount equals the fixed count in the guard.
        ''' </summary>
        Public Sub DumpLast3()
            If mBarCount <> 1818 Then Exit Sub
            For b As Integer = mBarCount - 1 To mBarCount - 20 Step -1
                pmError.PexErrorLog.WriteBTLog("Recent Instrument Equity - " + (b + 1).ToString + "," + mEquityChg(b).ToString + "," + mUnrealizedEquityChg(b).ToString + "," + mRealizedEquityChg(b).ToString, Nothing)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Running equity of one instrument within one group, built from a base carried from earlier
    ''' days plus realized and unrealized amounts, with a high-water mark and the worst drop below
    ''' it.
    ''' </summary>
    Public Class InstrumentDrawdown
        Private mInstrumentID As Integer = 0
        Private mSymbol As String = ""
        ''' <summary>
        ''' Stays DateTime.MinValue until CalcMaxDrawdown runs with a real date.
        ''' </summary>
        Private mPreviousDateProcessed As DateTime = DateTime.MinValue
        Private mEquityHigh As Double = 0.0
        Private mEquityPreviousDay As Double = 0.0
        Private mEquityCurrentDay As Double = 0.0
        Private mMaxDrawdown As Double = 0.0
        Private mRealizedEquity As Double = 0.0
        Private mUnrealizedEquity As Double = 0.0

        Public Sub New(ByVal InstID As Integer, ByVal symbol As String)
            mInstrumentID = InstID
            mSymbol = symbol
        End Sub

        Public Sub Reset()
            mPreviousDateProcessed = DateTime.MinValue
            mEquityHigh = 0.0
            mEquityPreviousDay = 0.0
            mEquityCurrentDay = 0.0
            mMaxDrawdown = 0.0
            mRealizedEquity = 0.0
            mUnrealizedEquity = 0.0
        End Sub

        Public ReadOnly Property InstrumentID() As Integer
            Get
                Return mInstrumentID
            End Get
        End Property

        Public ReadOnly Property Symbol() As String
            Get
                Return mSymbol
            End Get
        End Property

        Public ReadOnly Property MaxDrawdown() As Double
            Get
                Return mMaxDrawdown
            End Get
        End Property

        Public ReadOnly Property PreviousDateProcessed() As DateTime
            Get
                Return mPreviousDateProcessed
            End Get
        End Property

        ''' <summary>
        ''' Folds the realized amount into the base and zeroes both running amounts. Unrealized is
        ''' not folded in, so the base carries realized equity only: base 1000 with 250 realized
        ''' becomes base 1250.
        ''' </summary>
        Public Sub InitializeCurrentDay()
            mEquityCurrentDay = mEquityPreviousDay + mRealizedEquity
            mEquityPreviousDay = mEquityCurrentDay
            mRealizedEquity = 0.0
            mUnrealizedEquity = 0.0
        End Sub

        Public Sub InitializeUnrealizedEquityChange()
            mUnrealizedEquity = 0.0
        End Sub

        Public Sub AddUnrealizedDrawdown(ByVal dUnrealizedEquity As Double)
            mUnrealizedEquity += dUnrealizedEquity
        End Sub

        Public Sub AddRealizedEquity(ByVal dRealizedEquity As Double)
            mRealizedEquity += dRealizedEquity
        End Sub

        Public Sub CalcMaxDrawdown(ByVal dCurrentDate As DateTime)
            ' Current equity is base plus realized plus unrealized. The high starts at 0, so an
            ' early loss already counts: base 0 and unrealized -150 give MaxDrawdown -150. After a
            ' later high of 400, a value of 100 makes it -300.
            mEquityCurrentDay = mEquityPreviousDay + mRealizedEquity + mUnrealizedEquity
            If mEquityCurrentDay > mEquityHigh Then mEquityHigh = mEquityCurrentDay
            Dim dsd As Double = mEquityCurrentDay - mEquityHigh
            If dsd < mMaxDrawdown Then mMaxDrawdown = dsd

            ' DateTime.MinValue leaves the last processed date unchanged, so
            ' InitializeGroupInstruments keeps comparing against the last real date.
            If dCurrentDate > DateTime.MinValue Then
                mPreviousDateProcessed = dCurrentDate
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One runup or drawdown spanning High and Low, created as a dummy at a single equity value.
    ''' Setting High or Low through the properties makes it real, while UpdateDummy moves it without
    ''' doing so.
    ''' </summary>
    Public Class RunupDrawdown
        Private Shared mInitialCapital As Double
        Private mStartDate As DateTime
        Private mEndDate As DateTime
        Private mRecoveryDate As DateTime
        Private mHigh As Double
        Private mLow As Double
        Private mType As Type
        Private mDummyFlag As Boolean

        '----- properties and methods -----
        Public ReadOnly Property StartDate() As DateTime
            Get
                Return mStartDate
            End Get
        End Property

        Public ReadOnly Property EndDate() As DateTime
            Get
                Return mEndDate
            End Get
        End Property

        Public ReadOnly Property RecoveryDate() As Date
            Get
                Return Me.mRecoveryDate
            End Get
        End Property

        ''' <summary>
        ''' Time from the end point to recovery; the span is zero while the entry is unrecovered.
        ''' </summary>
        Public ReadOnly Property TimeToRecovery() As TimeSpan
            Get
                If RecoveryDate = DateTime.MinValue Then
                    Return New TimeSpan
                Else
                    Return RecoveryDate.Subtract(EndDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Time from start to recovery, covering the whole episode; the span is zero while the
        ''' entry is unrecovered.
        ''' </summary>
        Public ReadOnly Property TimeToNewPeak() As TimeSpan
            Get
                If RecoveryDate = DateTime.MinValue Then
                    Return New TimeSpan
                Else
                    Return RecoveryDate.Subtract(StartDate)
                End If
            End Get
        End Property

        Public ReadOnly Property Amount() As Double
            Get
                Return Me.mHigh - Me.mLow
            End Get
        End Property

        Public ReadOnly Property PctChange() As Double
            Get
                ' Runups are measured against their Low and drawdowns against their High, so a
                ' drawdown from 100 to 90 gives 10/100 = 0.1. A zero base gives NaN.
                Select Case mType
                    Case Type.Runup
                        If Low = 0 Then
                            Return Double.NaN
                        Else
                            Return Amount / Low
                        End If
                    Case Type.Drawdown
                        If High = 0 Then
                            Return Double.NaN
                        Else
                            Return Amount / High
                        End If
                    Case Else
                        Throw New ArgumentOutOfRangeException("Equity type is of unknown type :" + Convert.ToString(CInt(mType)))
                End Select
            End Get
        End Property

        ' accessor to set initial capital for rate of returns for all rudds. Only call one time upon portfolio creation
        Public Shared Sub SetInfo(ByVal mInitCap As Double)
            mInitialCapital = mInitCap
        End Sub

        Public Sub New(ByVal stDate As DateTime, ByVal equity As Double, ByVal typ As RunupDrawdown.Type)
            ' End and recovery dates start at DateTime.MinValue, which the order check in
            ' UpdateRunupDrawdown and the TimeTo properties rely on.
            mStartDate = stDate
            Me.mHigh = equity
            Me.mLow = equity
            mDummyFlag = True
            mType = typ
        End Sub

        Public ReadOnly Property IsDummy() As Boolean
            Get
                Return Me.mDummyFlag
            End Get
        End Property

        Public Property High() As Double
            Get
                Return Me.mHigh
            End Get
            Set(ByVal value As Double)
                Me.mHigh = value
                mDummyFlag = False
            End Set
        End Property

        Public Property Low() As Double
            Get
                Return Me.mLow
            End Get
            Set(ByVal value As Double)
                Me.mLow = value
                mDummyFlag = False
            End Set
        End Property

        Public Sub UpdateEndDate(ByVal barDate As Date)
            Me.mEndDate = barDate
        End Sub

        ''' <summary>
        ''' Moves the start and both bounds to a new bar while keeping the dummy flag, so the
        ''' candidate follows the latest peak or trough.
        ''' </summary>
        Public Sub UpdateDummy(ByVal bardate As DateTime, ByVal eq As Double)
            mStartDate = bardate
            Me.mHigh = eq
            Me.mLow = eq
        End Sub

        Public Sub UpdateRecoveryDate(ByVal dt As Date)
            Me.mRecoveryDate = dt
        End Sub

        Public Shared ReadOnly Property RUDDAmountComparer() As AmountComparerDesc
            Get
                Return New AmountComparerDesc
            End Get
        End Property

        Public Shared ReadOnly Property RUDDPercentComparer() As PercentComparerDesc
            Get
                Return New PercentComparerDesc
            End Get
        End Property

        ''' <summary>
        ''' Sorts the largest Amount first by negating the sign of r1 minus r2, so amounts 50 and 20
        ''' compare as -1.
        ''' </summary>
        Public Class AmountComparerDesc
            Implements IComparer

            Public Sub New()
                ' an instance constructor
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Dim r1 As RunupDrawdown = CType(x, RunupDrawdown)
                Dim r2 As RunupDrawdown = CType(y, RunupDrawdown)
                Dim dComparer As Double = r1.Amount - r2.Amount

                Return 0 - Math.Sign(dComparer)
            End Function
        End Class

        Public Class PercentComparerDesc
            Implements IComparer

            Public Sub New()
                ' an instance constructor
            End Sub

            ''' <summary>
            ''' Sorts the largest PctChange first. An exception from PctChange is caught, and that
            ''' pair then compares as equal.
            ''' </summary>
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Dim ru1 As RunupDrawdown = CType(x, RunupDrawdown)
                Dim ru2 As RunupDrawdown = CType(y, RunupDrawdown)

                Dim percentComp As Double = 0.0R
                Try
                    percentComp = ru1.PctChange - ru2.PctChange
                Catch

                End Try

                Return 0 - Math.Sign(percentComp)
            End Function
        End Class

        ''' <summary>
        ''' The type also selects which bound PctChange divides by.
        ''' </summary>
        Public Enum Type
            Runup = 0
            Drawdown = 1
        End Enum

    End Class
#End Region
End Class
