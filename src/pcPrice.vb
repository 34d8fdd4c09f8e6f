' Serves the bars of one security's price series from one of two sources: an mmfData object, or a
' PMDataCollection file whose records are read field by field through its binary reader. USE_MMF
' picks the source; each Set... loader fills it and resets the bar cursors. InitializeCurrentBar
' moves three cursors by date: the next bar, the current bar and the ranking bar. The offset
' accessors (Open, High, Close, PriceBars and so on) then read relative to those cursors through
' CheckHistory. An optional look-inside-bar series is mapped to each price bar through mLIBIdx, so
' trade dates and intrabar highs and lows can be found. A price loader must run before
' SetLookInsideBar... or any accessor, and ClosePrices releases whichever source is active.
Imports pmInterface.pmExData
Imports pmDataSetProviders
Imports pmStruct
Imports System.IO

Public Class pcPrice
    ''' <summary>
    ''' A value of 1 routes every read to mmfPrice and mmfLIBPrice; any other value routes reads to
    ''' m_PriceData and m_LIBPriceData. Each loader sets it, and it starts at 1, so reads made
    ''' before any loader runs go to mmfPrice.
    ''' </summary>
    Private USE_MMF As Integer = 1
    ''' <summary>
    ''' This is the index of the bar after the one matched by InitializeCurrentBar. It is -1 once
    ''' the cursor has passed mLastBarIdx.
    ''' </summary>
    Private mNextBarIDX As Integer = -1
    ''' <summary>
    ''' This holds the index of the bar whose date exactly matched the last positioning date, or -1.
    ''' CheckHistory measures offsets back from it.
    ''' </summary>
    Private mCurrentBarIDX As Integer = -1
    ''' <summary>
    ''' The loaders set this to mBarsRequired, so SetBarNumber counts bar 1 from the first bar that
    ''' has a full history window behind it.
    ''' </summary>
    Private mFirstBarIDX As Integer = -1
    Private mLastBarIdx As Integer = -1
    ''' <summary>
    ''' This is the end index of the window returned by GetRankingBars. It is -1 when no ranking bar
    ''' applies.
    ''' </summary>
    Private mRankingBarIdx As Integer = -1
    ''' <summary>
    ''' This is True when the last positioning date had no exact bar, or when no bar is positioned
    ''' yet. PriceBars and PreviousBarAvailable then work from mNextBarIDX instead of
    ''' mCurrentBarIDX.
    ''' </summary>
    Private mBarMissing As Boolean = True
    Private mGroup As pcGroup = Nothing
    Private mPriceID As Integer = -1
    Private mInstrument As pcInstrument = Nothing
    Private mStartDate As Date = Date.MinValue
    Private mEndDate As Date = Date.MinValue
    Private mBarsRequired As Integer = 50
    Private mPB As PriceBar = Nothing
    Private mPriceBarCnt As Integer = 0
    Private mPriceBars() As pmData.PriceBarRecord = Nothing
    Private mBarNumber As Integer = 0 'will be wrong if multiple "bar-ranking cycles" are processed by the PMS...indicates the number of bars processed during the current pass
    Private mELBarNumberAdj As Integer = -1 'save the adjustment that was made during the last ExecutionList_ProcessNextBar "trigger price calc." and adjust PriceBars when the request w/current bar is received/made
    Private mFirstBarDate As Date = Date.MinValue
    Private mLastBarDate As Date = Date.MinValue
    Private mIncludeStartDateHistory As Boolean = False
    Private mSymbol As String = ""
    Private mPriceIdx As Integer = -1
    Private mIntraday As Boolean = False
    Private mFirstSessionBarTime As Integer = -1
    Private mSessions As List(Of Tuple(Of Integer, Integer, Boolean))

    Private mmfPrice As mmfData
    Private mmfLIBPrice As mmfData

    ''' <summary>
    ''' This maps each price-bar index to the index of the last look-inside bar dated at or before
    ''' that price bar. The value is -1 when no look-inside bar precedes it. It is filled by
    ''' SetLookInsideBarFS or SetLookInsideBarMMF.
    ''' </summary>
    Private mLIBIdx As Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' The series is flagged intraday when two consecutive bars among the first eleven share a
    ''' DayOfYear. The flag is only ever set to True here, so a True passed to the constructor is
    ''' never cleared. Series with fewer than two bars are left as they are.
    ''' </summary>
    Private Sub SetIntradayIndicatorTS()
        If USE_MMF = 1 Then
            If mmfPrice Is Nothing Then Return

            Dim dt As Integer
            Dim newDt As Integer
            If mmfPrice.Count < 2 Then Return

            dt = mmfPrice.GetPriceBarDate(0).DayOfYear
            For i As Integer = 1 To mmfPrice.Count - 1
                newDt = mmfPrice.GetPriceBarDate(i).DayOfYear

                If dt = newDt Then
                    mIntraday = True
                    Exit Sub
                End If

                dt = newDt
                ' The loop exits after comparing bar 10, so at most ten pairs of neighbouring bars
                ' are checked.
                If i > 9 Then
                    Exit For
                End If
            Next
        Else
            Dim dt As Integer
            Dim newDt As Integer
            If m_PriceData Is Nothing Then Return

            If m_PriceData.Count < 2 Then Return

            dt = GetPriceBarDateFS(0).DayOfYear
            For i As Integer = 1 To m_PriceData.Count - 1
                newDt = GetPriceBarDateFS(i).DayOfYear

                If dt = newDt Then
                    mIntraday = True
                    Exit Sub
                End If

                dt = newDt
                If i > 9 Then
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The list reference is stored, not its contents, so the caller's later changes to the list
    ''' show through the Sessions property.
    ''' </summary>
    Public Sub SetSession(ByRef sessions As List(Of Tuple(Of Integer, Integer, Boolean)))

        mSessions = sessions
    End Sub

    'this initializes the market data in the mmfPrice
    Public Sub SetPriceBarMMF(ByRef mmfFileName As String, securityID As UInt32)

        mmfPrice = New mmfData("PRICE", mmfFileName, securityID.ToString(), mBarsRequired)
        ' Bars below index mBarsRequired act only as history for the first processed bar.
        mFirstBarIDX = mBarsRequired
        mLastBarIdx = mmfPrice.Count - 1
        ' The cursors are reset so that the first InitializeCurrentBar call searches from the
        ' start of the new series.
        mNextBarIDX = 0
        mCurrentBarIDX = -1
        mRankingBarIdx = 0
        USE_MMF = 1
        ' This must follow loading, because it reads bars from the source just selected.
        SetIntradayIndicatorTS()
    End Sub

    'this initializes the market data in the m_PriceData
    Public Sub SetPriceBarFS(ByRef sFileName As String)

        m_PriceData = New PMDataCollection(Of exPriceBarRecord)(sFileName)
        m_PriceData.InitializeReadOnly()
        ' Invalidates the single-bar cache, since it refers to the collection being replaced.
        m_PriceBarIdx = -1
        mFirstBarIDX = mBarsRequired
        mLastBarIdx = m_PriceData.Count - 1
        mNextBarIDX = 0
        mCurrentBarIDX = -1
        mRankingBarIdx = 0
        USE_MMF = 0
        SetIntradayIndicatorTS()

        ' FirstDate and LastDate are filled only by this loader; the ranking and memory-mapped
        ' loaders leave them unchanged.
        m_FirstDate = GetPriceBarDateFS(0)
        m_LastDate = GetPriceBarDateFS(mLastBarIdx)
        Dim finfo As FileInfo = New FileInfo(sFileName)
        ' FileName keeps only the file name without its directory; PriceFileNamePath returns the
        ' collection's Name instead.
        m_PriceFileName = finfo.Name
    End Sub

    'this initializes the market data in the m_PriceData for rankings
    Public Sub SetRankingPriceBarFS(ByRef sFileName As String)

        ' Unlike SetPriceBarFS, this resets only the ranking cursor and leaves the next and
        ' current cursors, the dates and the intraday flag untouched.
        m_PriceData = New PMDataCollection(Of exPriceBarRecord)(sFileName)
        m_PriceData.InitializeReadOnly()
        m_PriceBarIdx = -1
        mFirstBarIDX = mBarsRequired
        mLastBarIdx = m_PriceData.Count - 1
        mRankingBarIdx = 0
        USE_MMF = 0
        Dim finfo As FileInfo = New FileInfo(sFileName)
        m_PriceFileName = finfo.Name
    End Sub

    'this initializes the Look-Inside-Bar market data in the m_LIBPriceData
    Public Sub SetLookInsideBarFS(ByRef sFileName As String)
        ' m_PriceData must already be loaded, because the mapping loop walks every price bar.
        m_LIBPriceData = New PMDataCollection(Of exPriceBarRecord)(sFileName)
        m_LIBPriceData.InitializeReadOnly()

        ' Worked example: price bars are dated 10:00 and 11:00, and look-inside bars are dated
        ' 09:30, 10:00, 10:30 and 11:00. For price bar 0 the scan stops at 10:30 (index 2), so 0
        ' maps to 1. For price bar 1 no later bar exists, so 1 maps to 3.
        mLIBIdx = New Dictionary(Of Integer, Integer)
        'Pre-calculate last LIB bar index corresponding to price bar index to improve performance
        Dim iStart As Integer = 0   'start of current period
        Dim iEnd As Integer = -1  'end of current period
        Dim pBarDate As Date
        Dim pBar As exPriceBarRecord

        For idx As Integer = 0 To m_PriceData.Count - 1
            ' A value of -2 marks that no look-inside bar dated after this price bar was found
            ' during the scan.
            iEnd = -2

            pBarDate = GetPriceBarDateFS(idx)
            For ind As Integer = iStart To m_LIBPriceData.Count - 1

                ' Look-inside records that fail to read are skipped, not treated as the boundary.
                If GetPriceBarFS(m_LIBPriceData, pBar, ind) Then
                    If pBar.PriceDate > pBarDate Then
                        iEnd = ind - 1
                        mLIBIdx.Add(idx, iEnd)
                        Exit For
                    End If
                End If
            Next

            ' All remaining look-inside bars belong to this price bar. Every later price bar then
            ' also maps to the last look-inside index, because the inner loop no longer runs.
            If iEnd = -2 Then
                mLIBIdx.Add(idx, m_LIBPriceData.Count - 1)
                iStart = m_LIBPriceData.Count
            ElseIf iEnd > 0 Then
                ' The next price bar's scan resumes after the bars already assigned. When iEnd is
                ' 0 or -1, the start stays where it was.
                iStart = iEnd + 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' This is a one-bar cache for the Get... accessors. m_PriceBarIdx names the index it holds, or
    ''' -1 when it holds nothing.
    ''' </summary>
    Private m_PriceBar As exPriceBarRecord
    Private m_PriceBarIdx As Integer = -1
    Private m_PriceData As PMDataCollection(Of exPriceBarRecord)
    Private m_LIBPriceData As PMDataCollection(Of exPriceBarRecord)
    Private m_FirstDate As Date = Date.MinValue
    Private m_LastDate As Date = Date.MaxValue
    Private m_PriceFileName As String = String.Empty
    Public ReadOnly Property FirstDate() As Date
        Get
            Return m_FirstDate
        End Get
    End Property
    Public ReadOnly Property LastDate() As Date
        Get
            Return m_LastDate
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return m_PriceFileName
        End Get
    End Property


    ''' <summary>
    ''' The bar is re-read only when a different index is requested. A failed read sets the index to
    ''' -1, so the accessors return their default values.
    ''' </summary>
    Private Sub GetPriceBar(ByVal idx As Integer)
        If m_PriceBarIdx <> idx Then
            If GetPriceBarFS(m_PriceData, m_PriceBar, idx) Then
                m_PriceBarIdx = idx
            Else
                m_PriceBarIdx = -1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Seeks to the record, then decodes it with LoadBar. Returns False, with pbar set to Nothing,
    ''' when the seek fails or the read throws.
    ''' </summary>
    Private Function GetPriceBarFS(ByRef p As PMDataCollection(Of exPriceBarRecord), ByRef pbar As exPriceBarRecord, ByVal idx As Integer) As Boolean
        GetPriceBarFS = False
        Try
            If p.Seek(idx) Then
                LoadBar(p, pbar)
                GetPriceBarFS = True
            Else
                pbar = Nothing
            End If
        Catch ex As Exception
            pbar = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns bars istart through iBarIdx inclusive, so a full window holds lbc + 1 bars. Example:
    ''' iBarIdx 60 with mBarsRequired 50 gives bars 10 to 60, which is 51 bars. With iBarIdx 30, a
    ''' requireAllBars call returns Nothing, and otherwise returns bars 0 to 30.
    ''' </summary>
    Private Function GetPriceBarListFS(ByVal iBarIdx As Integer, ByVal requireAllBars As Boolean, Optional ByVal barCount As Integer = -1) As List(Of exPriceBarRecord)
        If m_PriceData Is Nothing Then Return Nothing
        Dim lBars As New List(Of exPriceBarRecord)
        Dim lbc As Integer = barCount
        If lbc = -1 Then lbc = mBarsRequired

        Dim istart As Integer = iBarIdx - lbc
        If istart < 0 Then
            If requireAllBars Then
                Return Nothing
            End If
            istart = 0
        End If
        ' The collection is sought once; each LoadBar call then continues from where the reader
        ' stopped, reading records one after another.
        m_PriceData.Seek(istart)
        Dim pbar As exPriceBarRecord
        For ind As Integer = istart To iBarIdx

            LoadBar(m_PriceData, pbar)
            lBars.Add(pbar)
        Next

        Return lBars
    End Function
    ''' <summary>
    ''' The read order must match the record layout: an Int64 in DateTime.ToBinary form, then open,
    ''' high, low, close, volume and open interest as doubles.
    ''' </summary>
    Private Sub LoadBar(ByRef p As PMDataCollection(Of exPriceBarRecord), ByRef pbar As exPriceBarRecord)
        pbar.PriceDate = System.DateTime.FromBinary(p.Reader.ReadInt64())
        pbar.openPrice = p.Reader.ReadDouble()
        pbar.highPrice = p.Reader.ReadDouble()
        pbar.lowPrice = p.Reader.ReadDouble()
        pbar.closePrice = p.Reader.ReadDouble()
        pbar.vol = p.Reader.ReadDouble()
        pbar.openInterest = p.Reader.ReadDouble()
    End Sub
    ''' <summary>
    ''' This reads through GetPriceBarFS directly, so the one-bar cache is left unchanged. It
    ''' returns Date.MaxValue when the bar cannot be read.
    ''' </summary>
    Public Function GetPriceBarDateFS(ByVal iBarIdx As Integer) As Date
        Dim pbar As exPriceBarRecord

        If GetPriceBarFS(m_PriceData, pbar, iBarIdx) Then
            Return pbar.PriceDate
        End If
        Return Date.MaxValue
    End Function
    ''' <summary>
    ''' This accessor and the ones below share the one-bar cache. An unreadable index yields
    ''' Date.MaxValue for the date and 0 for each price.
    ''' </summary>
    Public Function GetPriceBarDate(ByVal iBarIdx As Integer) As Date
        GetPriceBar(iBarIdx)
        If m_PriceBarIdx >= 0 Then
            Return m_PriceBar.PriceDate
        End If
        Return Date.MaxValue
    End Function
    Public Function GetPriceBarOpen(ByVal iBarIdx As Integer) As Double
        GetPriceBar(iBarIdx)
        If m_PriceBarIdx >= 0 Then
            Return m_PriceBar.openPrice
        End If
        Return 0
    End Function

    Public Function GetPriceBarHigh(ByVal iBarIdx As Integer) As Double
        GetPriceBar(iBarIdx)
        If m_PriceBarIdx >= 0 Then
            Return m_PriceBar.highPrice
        End If
        Return 0
    End Function
    Public Function GetPriceBarLow(ByVal iBarIdx As Integer) As Double
        GetPriceBar(iBarIdx)
        If m_PriceBarIdx >= 0 Then
            Return m_PriceBar.lowPrice
        End If
        Return 0
    End Function
    Public Function GetPriceBarClose(ByVal iBarIdx As Integer) As Double
        GetPriceBar(iBarIdx)
        If m_PriceBarIdx >= 0 Then
            Return m_PriceBar.closePrice
        End If
        Return 0
    End Function

    Public Function GetPriceBarVolume(ByVal iBarIdx As Integer) As Double
        GetPriceBar(iBarIdx)
        If m_PriceBarIdx >= 0 Then
            Return m_PriceBar.vol
        End If
        Return 0
    End Function
    Public Function GetPriceBarOpenInterest(ByVal iBarIdx As Integer) As Double
        GetPriceBar(iBarIdx)
        If m_PriceBarIdx >= 0 Then
            Return m_PriceBar.openInterest
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The search starts from the cached bar, or else from the current or first bar, and estimates
    ''' where inDate lies. It then walks backward or forward until it reaches the latest bar dated
    ''' at or before inDate. matchExactDate turns a near miss into -1. previousBarsOnly returns the
    ''' bar before an exact hit instead of the hit itself.
    ''' </summary>
    Public Function GetEffectiveBarForDate(ByVal inDate As Date, ByVal matchExactDate As Boolean, ByVal previousBarsOnly As Boolean, ByRef barDateFound As Date) As Integer
        '::  this function determines effective bar (0-based array index or -1 if not found) for the given date (permid)
        '::  by "effective bar" I mean the bar with the greatest date less than or equal too the input "inDate"
        Dim rsltIdx As Integer
        Const EST_VARIANCE As Integer = 0
        Dim iEstIdx As Integer = -1
        barDateFound = Date.MinValue
        ' When the cache is empty, the anchor bar is loaded from the current cursor, or from
        ' mFirstBarIDX if there is no current bar.
        If m_PriceBarIdx < 0 Then

            If Me.mCurrentBarIDX < 0 Then
                GetPriceBar(mFirstBarIDX)

            Else
                GetPriceBar(mCurrentBarIDX)
            End If
        End If
        ' n.b. that "mCurrentBarIdx" might not be accurate...it is THE BAR
        ' that gets set the last time a method of this class is called
        ' that specifies a positional bar, or uses a relative "offset", or the
        ' "InitializeCurrentBar()"

        If m_PriceBar.PriceDate = inDate Then
            If previousBarsOnly Then
                If m_PriceBarIdx = 0 Then
                    Return -1
                Else
                    barDateFound = GetPriceBarDateFS(m_PriceBarIdx - 1)
                    Return (m_PriceBarIdx - 1)
                End If
            Else
                '	Exceptional "hit" on the current PriceBar barsback=0)
                barDateFound = m_PriceBar.PriceDate
                Return m_PriceBarIdx
            End If

        ElseIf m_PriceBar.PriceDate > inDate Then
            If m_PriceBarIdx = 0 Then
                Return -1
            Else	'look backwards
                ' The estimate scales the anchor index by the ratio of minutes from mFirstBarDate
                ' to inDate over minutes from mFirstBarDate to the anchor's date. For example, if
                ' inDate is halfway between them and the anchor is bar 100, the estimate is 50.
                iEstIdx = CInt((DateDiff(DateInterval.Minute, mFirstBarDate, inDate) / DateDiff(DateInterval.Minute, mFirstBarDate, m_PriceBar.PriceDate)) * m_PriceBarIdx)
            End If
        ElseIf m_PriceBarIdx = (m_PriceData.Count - 1) Then
            If matchExactDate Then
                Return -1
            Else
                barDateFound = m_PriceBar.PriceDate
                Return m_PriceBarIdx
            End If
        Else
            iEstIdx = m_PriceBarIdx
            If m_PriceBarIdx > 0 Then iEstIdx = CInt((DateDiff(DateInterval.Minute, mFirstBarDate, inDate) / DateDiff(DateInterval.Minute, mFirstBarDate, m_PriceBar.PriceDate)) * m_PriceBarIdx)
            ' Because EST_VARIANCE is 0, a forward estimate never starts before the anchor bar.
            If iEstIdx < m_PriceBarIdx + EST_VARIANCE Then iEstIdx = m_PriceBarIdx
            ' The estimate is clamped to the last index so the probe read stays within the series.
            If iEstIdx > (m_PriceData.Count - 1) Then iEstIdx = m_PriceData.Count - 1
        End If
        Dim pbar As exPriceBarRecord
        ' The probe uses a local record, so the cached anchor bar stays as it was for the next
        ' call.
        GetPriceBarFS(m_PriceData, pbar, iEstIdx)
        Dim pbDate As Date = pbar.PriceDate
        If pbDate = inDate Then
            If previousBarsOnly Then
                If m_PriceBarIdx = 0 Then
                    rsltIdx = -1
                Else
                    barDateFound = GetPriceBarDateFS(iEstIdx - 1)
                    rsltIdx = iEstIdx - 1
                End If
            Else
                barDateFound = pbDate
                rsltIdx = iEstIdx
            End If
        ElseIf pbDate > inDate Then
            ' Walks back from the bar before the estimate to the first bar dated at or before
            ' inDate. If it runs past index 0, control falls through to return -1.
            For i As Integer = iEstIdx - 1 To 0 Step -1
                GetPriceBarFS(m_PriceData, pbar, i)
                If pbar.PriceDate <= inDate Then
                    If pbar.PriceDate < inDate Then
                        If matchExactDate Then
                            rsltIdx = -1
                        Else
                            barDateFound = pbar.PriceDate
                            rsltIdx = i
                        End If
                    Else
                        If previousBarsOnly Then
                            iEstIdx = i - 1
                            If iEstIdx < 0 Then
                                rsltIdx = -1
                            Else
                                barDateFound = GetPriceBarDateFS(iEstIdx)
                                rsltIdx = iEstIdx
                            End If
                        Else
                            barDateFound = pbar.PriceDate
                            rsltIdx = i
                        End If
                    End If
                    Return rsltIdx
                End If
            Next
        Else
            Dim prevPBDate As Date = pbDate
            ' Walks forward; prevPBDate holds the date of bar i - 1. Example: bars dated day 1 to
            ' day 5 sit at indexes 0 to 4, and inDate is midday of day 3. Starting at index 2, bar
            ' 3 is later than inDate, so the result is 2 with day 3 found.
            For i As Integer = iEstIdx + 1 To m_PriceData.Count - 1
                GetPriceBarFS(m_PriceData, pbar, i)
                If pbar.PriceDate >= inDate Then
                    If pbar.PriceDate > inDate Then
                        If matchExactDate Then
                            rsltIdx = -1
                        Else
                            barDateFound = prevPBDate
                            rsltIdx = i - 1
                        End If
                    Else
                        If previousBarsOnly Then
                            iEstIdx = i - 1
                            If iEstIdx < 0 Then
                                rsltIdx = -1
                            Else
                                barDateFound = prevPBDate
                                rsltIdx = iEstIdx
                            End If
                        Else
                            barDateFound = pbar.PriceDate
                            rsltIdx = i
                        End If
                    End If
                    Return rsltIdx
                End If
                prevPBDate = pbar.PriceDate
            Next
            ' Every later bar was still before inDate, so the last bar is the effective one.
            If Not matchExactDate Then
                barDateFound = prevPBDate
                Return m_PriceData.Count - 1
            End If
        End If

        ' Reached when a scan runs off the start of the series, or off the end when an exact
        ' match is required.
        Return -1

    End Function
    ''' <summary>
    ''' Rewinds the iteration and ranking cursors without reloading data.
    ''' </summary>
    Public Sub ResetPriceBars()
        mNextBarIDX = 0
        mCurrentBarIDX = -1
        mRankingBarIdx = 0
    End Sub

    'this initializes the market data in the mmfPrice for rankings
    Public Sub SetRankingPriceBarMMF(ByRef mmfFileName As String, securityID As UInt32)

        ' As with the file-backed ranking loader, this resets only the ranking cursor and leaves
        ' the iteration cursors and intraday flag as they are.
        mmfPrice = New mmfData("PRICE", mmfFileName, securityID.ToString(), mBarsRequired)
        mFirstBarIDX = mBarsRequired
        mLastBarIdx = mmfPrice.Count - 1
        mRankingBarIdx = 0
        USE_MMF = 1
    End Sub

    'this initializes the Look-Inside-Bar market data in the mmfLIBPrice
    Public Sub SetLookInsideBarMMF(ByRef mmfFileName As String, securityID As UInt32)
        Dim iStart As Integer, iEnd As Integer
        Dim mmfNamePrefix As String = "LIB"

        mmfLIBPrice = New mmfData("PRICE", mmfFileName, mmfNamePrefix & securityID.ToString(), mBarsRequired)
        mLIBIdx = New Dictionary(Of Integer, Integer)
        'Precalculate last LIB bar index corresponding to price bar index to improve peformance
        iStart = 0  'start of current period
        iEnd = -1   'end of current period

        For idx As Integer = 0 To mmfPrice.Count - 1
            iEnd = -2

            For ind As Integer = iStart To mmfLIBPrice.Count - 1

                If mmfLIBPrice.GetPriceBarDate(ind) > mmfPrice.GetPriceBarDate(idx) Then
                    iEnd = ind - 1
                    mLIBIdx.Add(idx, iEnd)
                    Exit For
                End If
            Next

            If iEnd = -2 Then
                mLIBIdx.Add(idx, mmfLIBPrice.Count - 1)
                iStart = mmfLIBPrice.Count
            ElseIf iEnd > 0 Then
                iStart = iEnd + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends to prcProcessed the highest and then the lowest price assumed to be traded on the
    ''' current bar, walking its look-inside bars through mmfLIBPrice. The walk runs from the entry
    ''' price, when one is given, to the exit price, when one is given. Double.MinValue marks a
    ''' missing entry or exit. The method requires SetLookInsideBarMMF to have built mLIBIdx.
    ''' </summary>
    Public Sub AddLIBPricesProcessed(ByRef dEntryPrice As Double, ByRef dExitPrice As Double, ByRef prcProcessed As List(Of Double), ByRef dBarDate As Date)

        Dim iStart As Integer = 0   'start of current period
        Dim iEnd As Integer = -1  'end of current period
        Dim pbar As exPriceBarRecord
        Dim dLIBHigh As Double = Double.MinValue
        Dim dLIBLow As Double = Double.MaxValue

        pbar = Nothing

        ' Nothing is added unless a current bar is positioned. The look-inside range runs from
        ' just after the previous price bar's last look-inside bar up to this bar's last one. If
        ' the previous bar has no mapping, the range starts at 0.
        If mCurrentBarIDX >= 0 Then
            If mLIBIdx.ContainsKey(mCurrentBarIDX) Then
                iEnd = mLIBIdx(mCurrentBarIDX)
                If mLIBIdx.ContainsKey(mCurrentBarIDX - 1) Then
                    iStart = mLIBIdx(mCurrentBarIDX - 1) + 1
                    If iStart < 0 Then iStart = 0
                End If
            End If

            ' Example: entry 100 in a look-inside bar with O=101, H=103, L=99.5. Open minus low
            ' (1.5) is less than high minus open (2), so the path is taken as low first, then
            ' high. Because entry is below the open, both 99.5 and 103 widen the range.
            If dEntryPrice > Double.MinValue Then

                dLIBHigh = dEntryPrice
                dLIBLow = dEntryPrice

                For i As Integer = iStart To iEnd
                    pbar = mmfLIBPrice.GetPriceBar(i)
                    If pbar.lowPrice <= dEntryPrice And pbar.highPrice >= dEntryPrice Then
                        If pbar.openPrice - pbar.lowPrice < pbar.highPrice - pbar.openPrice Then
                            'assume intra-bar path L > entry > H
                            If dEntryPrice < pbar.openPrice Then
                                ResetHighLow(pbar.lowPrice, dLIBHigh, dLIBLow)
                            End If
                            ResetHighLow(pbar.highPrice, dLIBHigh, dLIBLow)
                        Else
                            'assume intra-bar path H > entry > L
                            If dEntryPrice > pbar.openPrice Then
                                ResetHighLow(pbar.highPrice, dLIBHigh, dLIBLow)
                            End If
                            ResetHighLow(pbar.lowPrice, dLIBHigh, dLIBLow)
                        End If
                        ' Scanning for the exit resumes after the bar that contained the entry.
                        iStart = i + 1
                        Exit For
                    End If
                Next
            End If

            ' The exit price always joins the range. Bars passed before the one containing the
            ' exit add both extremes. Inside the exit bar, only the extreme assumed to be visited
            ' before the exit is added.
            If dExitPrice > Double.MinValue Then
                ResetHighLow(dExitPrice, dLIBHigh, dLIBLow)
                'there is not a look inside bar for the current bar
                'process the LIB bars checking for exit price
                For i As Integer = iStart To iEnd

                    pbar = mmfLIBPrice.GetPriceBar(i)
                    If pbar.lowPrice <= dExitPrice And pbar.highPrice >= dExitPrice Then
                        If pbar.openPrice - pbar.lowPrice < pbar.highPrice - pbar.openPrice Then
                            'assume intra-bar path L > Exit > H
                            If dExitPrice > pbar.openPrice Then
                                ResetHighLow(pbar.lowPrice, dLIBHigh, dLIBLow)

                            End If
                        Else
                            'assume intra-bar path H > Exit > L
                            If dExitPrice < pbar.openPrice Then
                                ResetHighLow(pbar.highPrice, dLIBHigh, dLIBLow)
                            End If
                        End If
                        iEnd = i - 1
                        Exit For
                    Else
                        ResetHighLow(pbar.lowPrice, dLIBHigh, dLIBLow)
                        ResetHighLow(pbar.highPrice, dLIBHigh, dLIBLow)
                    End If
                Next
            Else
                'there is not a look inside bar for the current bar
                'process the LIB bars
                For i As Integer = iStart To iEnd
                    pbar = mmfLIBPrice.GetPriceBar(i)
                    ResetHighLow(pbar.lowPrice, dLIBHigh, dLIBLow)
                    ResetHighLow(pbar.highPrice, dLIBHigh, dLIBLow)
                Next
            End If
            ' The sentinels survive only when no entry, no exit and no look-inside bar
            ' contributed, and in that case nothing is appended.
            If dLIBHigh > Double.MinValue Then
                prcProcessed.Add(dLIBHigh)
            End If
            If dLIBLow < Double.MaxValue Then
                prcProcessed.Add(dLIBLow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets dCurrentTradeDate to the date of the first look-inside bar in the current price bar
    ''' whose range, rounded to 6 decimals, contains dTradePrice. It leaves the date unchanged when
    ''' no bar matches. It reads m_LIBPriceData, so SetLookInsideBarFS must run first.
    ''' </summary>
    Public Sub GetLIBTradePriceDate(ByRef dCurrentTradeDate As Date, ByRef dTradePrice As Double, Optional ByRef dPreviousTradePrice As Double = 0, Optional ByRef bExitOnEntryBar As Boolean = False)
        'this method is called from ChannelBreakOutStep to set the actual trade date based on the look-inside bar information
        Dim iStart As Integer = 0   'start of current period
        Dim iEnd As Integer = -1  'end of current period
        Dim pbar As exPriceBarRecord

        pbar = Nothing

        If mCurrentBarIDX >= 0 Then
            If mLIBIdx.ContainsKey(mCurrentBarIDX) Then
                iEnd = mLIBIdx(mCurrentBarIDX)
                If mLIBIdx.ContainsKey(mCurrentBarIDX - 1) Then
                    iStart = mLIBIdx(mCurrentBarIDX - 1) + 1
                    If iStart < 0 Then iStart = 0
                End If
            End If

            ' This is where the trade-price search starts. It moves past the entry's look-inside
            ' bar when the exit must follow the entry within the same price bar.
            Dim iLIBIdx = iStart

            ' The method looks for the first look-inside bar containing the previous (entry)
            ' price. If that same bar also contains dTradePrice, its date is used at once.
            ' Otherwise the search resumes at the next bar.
            If bExitOnEntryBar Then
                For i As Integer = iStart To iEnd
                    If GetPriceBarFS(m_LIBPriceData, pbar, i) Then
                        If Math.Round(pbar.lowPrice, 6) <= dPreviousTradePrice And Math.Round(pbar.highPrice, 6) >= dPreviousTradePrice Then
                            If Math.Round(pbar.lowPrice, 6) <= dTradePrice And Math.Round(pbar.highPrice, 6) >= dTradePrice Then
                                dCurrentTradeDate = pbar.PriceDate
                                Return
                            Else
                                iLIBIdx = i + 1
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

            For i As Integer = iLIBIdx To iEnd

                If GetPriceBarFS(m_LIBPriceData, pbar, i) Then
                    If Math.Round(pbar.lowPrice, 6) <= dTradePrice And Math.Round(pbar.highPrice, 6) >= dTradePrice Then
                        'found trade price bar
                        dCurrentTradeDate = pbar.PriceDate
                        Return
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only the source selected by USE_MMF is released. Later reads on that path fail until a
    ''' loader runs again, and mLIBIdx is kept.
    ''' </summary>
    Public Sub ClosePrices()
        If USE_MMF = 1 Then
            If mmfPrice IsNot Nothing Then
                mmfPrice.CloseMMF()
                mmfPrice = Nothing
            End If

            If mmfLIBPrice IsNot Nothing Then
                mmfLIBPrice.CloseMMF()
                mmfLIBPrice = Nothing
            End If
        Else

            If m_PriceData IsNot Nothing Then
                m_PriceData.Clear()
                m_PriceData = Nothing
            End If

            If m_LIBPriceData IsNot Nothing Then
                m_LIBPriceData.Clear()
                m_LIBPriceData = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Widens the running high and low to take in dPrice; dPrice itself is not changed.
    ''' </summary>
    Private Sub ResetHighLow(ByRef dPrice As Double, ByRef dHigh As Double, ByRef dLow As Double)

        If dPrice > dHigh Then
            dHigh = dPrice
        End If
        If dPrice < dLow Then
            dLow = dPrice
        End If
    End Sub

    ''' <summary>
    ''' This constructor sets only the ID. Group, instrument and sessions stay Nothing, so
    ''' InstrumentRecord and InstrumentID cannot be used with it.
    ''' </summary>
    Public Sub New(ByVal pID As Integer)
        mPriceID = pID
    End Sub
    Public Sub New(ByVal pID As Integer, ByVal grp As pcGroup, ByVal startdate As Date, ByVal enddate As Date, ByRef historicalbars As Integer, ByVal pcInst As pcInstrument, ByVal IncludeStartDateHistory As Boolean, ByVal bIntraday As Boolean)
        mPriceID = pID
        mGroup = grp
        mInstrument = pcInst
        mStartDate = startdate
        mEndDate = enddate
        mBarsRequired = historicalbars

        'added 07/27/2010
        mPB = New PriceBar(pID)
        mIncludeStartDateHistory = IncludeStartDateHistory
        mIntraday = bIntraday
    End Sub

    ''' <summary>
    ''' pcInst must not be Nothing, because its Symbol is read here. An empty session list is
    ''' created so that Sessions is never Nothing with this constructor.
    ''' </summary>
    Public Sub New(ByRef pID As Integer, ByVal grp As pcGroup, ByRef pcInst As pcInstrument, ByRef startdate As Date, ByRef enddate As Date, ByRef historicalbars As Integer)
        mPriceID = pID
        mGroup = grp
        mInstrument = pcInst
        mSymbol = pcInst.Symbol
        mStartDate = startdate
        mEndDate = enddate
        mBarsRequired = historicalbars
        mSessions = New List(Of Tuple(Of Integer, Integer, Boolean))

        m_PriceBarIdx = -1
    End Sub
    Public Sub SetSymbolInfo(ByVal sSymbol As String, ByVal idx As Integer)
        mSymbol = sSymbol
        mPriceIdx = idx
    End Sub
    Public ReadOnly Property Sessions() As List(Of Tuple(Of Integer, Integer, Boolean))
        Get
            Return mSessions
        End Get
    End Property
    Public ReadOnly Property IsIntraday() As Boolean
        Get
            Return mIntraday
        End Get
    End Property
    ''' <summary>
    ''' Each call builds a new PriceBar for this price ID and returns its bars for the given period.
    ''' </summary>
    Public Function GetPricesForDateRange(ByVal dPeriodStart As Date, ByVal dNextPeriodStart As Date) As pmStruct.pmData.PriceBarRecord()
        Dim pb As New PriceBar(mPriceID)
        Return pb.GetBarsForDateRange(dPeriodStart, dNextPeriodStart, -1, 0)
    End Function
    Public Property BarsRequired() As Integer
        Get
            Return mBarsRequired
        End Get
        Set(ByVal Value As Integer)
            mBarsRequired = Value
        End Set
    End Property
    ''' <summary>
    ''' Positions the cursors on the latest bar dated at or before CurrentBarDate, and returns the
    ''' next bar's date, or Date.MaxValue when there is none. Example: bars dated days 1 to 5 sit at
    ''' indexes 0 to 4. Day 3 gives current 2 and next 3, and returns day 4. Midday of day 3 marks
    ''' the bar missing, sets next to 3, and leaves mCurrentBarIDX unchanged. Day 5 pushes next past
    ''' the last index, so the method returns Date.MaxValue.
    ''' </summary>
    Public Function InitializeCurrentBar(ByVal CurrentBarDate As Date) As Date
        'triggered by SetPriceData request with permID equal to Me.mPriceID

        Dim nextBarDate As Date
        If USE_MMF = 1 Then
            If mmfPrice Is Nothing Then
                mBarMissing = True
                mCurrentBarIDX = -1
                nextBarDate = Date.MaxValue
                Return nextBarDate
            End If
            ' Once the series has been passed (next index -1), later dates are not searched again
            ' and every bar is reported missing.
            If mNextBarIDX < 0 Then
                mBarMissing = True
                mCurrentBarIDX = -1
                SetBarNumber()
                nextBarDate = Date.MaxValue
                Return nextBarDate
            End If
            Dim effdate As New Date
            Dim iEfrBarIndx As Integer = mmfPrice.GetEffectiveBarForDate(CurrentBarDate, False, False, effdate)

            ' The date precedes every bar, so nothing is positioned.
            If iEfrBarIndx = -1 Then
                mBarMissing = True
                mCurrentBarIDX = -1
                nextBarDate = Date.MaxValue
                Return nextBarDate
            Else
                If effdate = CurrentBarDate Then
                    mCurrentBarIDX = iEfrBarIndx
                    mBarMissing = False
                Else
                    mBarMissing = True
                End If
                ' The next cursor always advances past the effective bar, whether or not its date
                ' matched exactly.
                mNextBarIDX = iEfrBarIndx + 1
            End If

            'is this the last bar
            If IsThisTheLastBar() Then
                mNextBarIDX = -1
            End If
            SetBarNumber()
            '(the BarDate.IsNullDateInstance applies to the effective Bar)
            If mNextBarIDX < 0 Then
                nextBarDate = Date.MaxValue
            Else
                nextBarDate = mmfPrice.GetPriceBarDate(mNextBarIDX)
            End If
        Else
            If m_PriceData Is Nothing Then
                mBarMissing = True
                mCurrentBarIDX = -1
                nextBarDate = Date.MaxValue
                Return nextBarDate
            End If
            If mNextBarIDX < 0 Then
                mBarMissing = True
                SetBarNumber()
                nextBarDate = Date.MaxValue
                Return nextBarDate
            End If
            Dim effdate As New Date
            ' This four-argument call resolves to the interpolating search over m_PriceData, not
            ' to the three-argument overload.
            Dim iEfrBarIndx As Integer = GetEffectiveBarForDate(CurrentBarDate, False, False, effdate)

            If iEfrBarIndx = -1 Then
                mBarMissing = True
                'this is true if the currentbardate cannot be found within the prices (and it is the first iteration - at least)!
                mCurrentBarIDX = -1
                nextBarDate = Date.MaxValue
                Return nextBarDate
            Else

                If effdate = CurrentBarDate Then
                    mCurrentBarIDX = iEfrBarIndx
                    mBarMissing = False
                Else
                    mBarMissing = True
                End If
                mNextBarIDX = iEfrBarIndx + 1
            End If

            'is this the last bar
            If IsThisTheLastBar() Then
                mNextBarIDX = -1
            End If
            SetBarNumber()
            '(the BarDate.IsNullDateInstance applies to the effective Bar)
            If mNextBarIDX < 0 Then
                nextBarDate = Date.MaxValue
            Else
                nextBarDate = GetPriceBarDateFS(mNextBarIDX)
            End If
        End If
        Return nextBarDate
    End Function
    ''' <summary>
    ''' The result is True once the next index is past mLastBarIdx, which happens after the final
    ''' bar has been matched.
    ''' </summary>
    Private Function IsThisTheLastBar() As Boolean
        If mNextBarIDX > mLastBarIdx Then 'this will return true when the currentbardate is > the lastbardate
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Positions on CurrentBarDate, then steps back one bar, so the matched bar becomes the next
    ''' bar and the bar before it becomes current. Example: a match at index 7 leaves next 7 and
    ''' current 6.
    ''' </summary>
    Public Sub PositionNextBar(ByVal CurrentBarDate As Date)
        InitializeCurrentBar(CurrentBarDate)
        If mCurrentBarIDX <> -1 Then
            mNextBarIDX = mCurrentBarIDX
            mCurrentBarIDX -= 1
            SetBarNumber()
        End If
    End Sub
    ''' <summary>
    ''' Returns the index of the latest bar dated before CurrentBarDate. An exact match is skipped
    ''' in favour of the bar before it. Example: with bars dated days 1 to 5 and day 3 requested,
    ''' the result is index 1. For midday of day 3 it is 2. A final ranking, or a cursor already at
    ''' the end, pins the result to the last index.
    ''' </summary>
    Public Function GetCurrentRankingBar(ByVal CurrentBarDate As Date, ByVal bFinalRanking As Boolean) As Integer

        ' CurrentBarDate is the permid currently being processed --> iterated
        'mRankingBarIdx is set to lastbarIdx ONLY_WHEN bFinalRanking is True

        If USE_MMF = 1 Then
            If mmfPrice Is Nothing Then
                mRankingBarIdx = -1
                Return -1
            ElseIf bFinalRanking Then
                mRankingBarIdx = mmfPrice.Count - 1
                Return mRankingBarIdx
            ElseIf mRankingBarIdx >= mmfPrice.Count - 1 Then
                mRankingBarIdx = mmfPrice.Count - 1
                Return mRankingBarIdx
            End If

            Dim effdate As New Date

            mRankingBarIdx = mmfPrice.GetEffectiveBarForDate(CurrentBarDate, False, True, effdate)
        Else
            If m_PriceData Is Nothing Then
                mRankingBarIdx = -1
                Return -1
            ElseIf bFinalRanking Then
                mRankingBarIdx = m_PriceData.Count - 1
                Return mRankingBarIdx
            ElseIf mRankingBarIdx >= m_PriceData.Count - 1 Then
                mRankingBarIdx = m_PriceData.Count - 1
                Return mRankingBarIdx
            End If

            Dim effdate As New Date

            mRankingBarIdx = GetEffectiveBarForDate(CurrentBarDate, False, True, effdate)

        End If
        Return mRankingBarIdx
    End Function

    ''' <summary>
    ''' Example: with mFirstBarIDX 50, current index 50 gives bar number 1 and index 60 gives 11.
    ''' Any index at or below 49 gives 0.
    ''' </summary>
    Private Sub SetBarNumber()
        'mCurrentBarIDX represents the 0-Based ArrayIDX
        'Therefore, mCurrentBarIDX = 0 for the first bar
        'The BarNumber needs to be equal to 1 because during the
        'second ExecutionList_ProcessNextBar trigger of ChannelBreakOut.TriggerPrice,
        'PriceBars(1) needs <= 1 bar
        Dim currentBar As Integer = mCurrentBarIDX

        If currentBar < 0 Then
            mBarNumber = 0
        Else
            mBarNumber = (currentBar - mFirstBarIDX) + 1
            If mBarNumber < 0 Then
                mBarNumber = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the history window ending at the current bar. When the current bar is missing, the
    ''' window ends at the bar before the next cursor, or at the last bar once the series is passed.
    ''' Because the list is built with requireAllBars, it is Nothing when fewer than BarsRequired
    ''' bars precede that end.
    ''' </summary>
    Public ReadOnly Property PriceBars() As List(Of exPriceBarRecord)
        Get
            Dim prcBars As List(Of exPriceBarRecord)
            If USE_MMF = 1 Then
                Dim barsback As Integer = 0

                If IsMissing = True Then
                    If mNextBarIDX < 0 Then
                        barsback = mmfPrice.Count - 1
                    Else
                        barsback = mNextBarIDX - 1
                    End If
                Else
                    barsback = mCurrentBarIDX
                End If

                prcBars = mmfPrice.GetPriceBarList(barsback, True, -1)
            Else
                Dim barsback As Integer = 0

                If IsMissing = True Then
                    If mNextBarIDX < 0 Then
                        barsback = m_PriceData.Count - 1
                    Else
                        barsback = mNextBarIDX - 1
                    End If
                Else
                    barsback = mCurrentBarIDX
                End If

                prcBars = GetPriceBarListFS(barsback, True)
            End If
            Return prcBars
        End Get
    End Property
    ''' <summary>
    ''' Returns barsrequired bars before mRankingBarIdx plus that bar, or Nothing when no ranking
    ''' bar is set or the history is too short.
    ''' </summary>
    Public Function GetRankingBars(ByVal barsrequired As Integer) As List(Of exPriceBarRecord)
        If mRankingBarIdx < 0 Then Return Nothing
        If USE_MMF = 1 Then
            Return mmfPrice.GetPriceBarList(mRankingBarIdx, True, barsrequired)
        End If

        Return GetPriceBarListFS(mRankingBarIdx, True, barsrequired)
    End Function

    ''' <summary>
    ''' Unlike FileName, this reads the name from whichever source is active, so that source must
    ''' still be loaded.
    ''' </summary>
    Public ReadOnly Property PriceFileNamePath() As String
        Get
            Dim mmfFileNamePath As String
            If USE_MMF = 1 Then
                mmfFileNamePath = mmfPrice.FileName
            Else
                mmfFileNamePath = m_PriceData.Name
            End If
            Return mmfFileNamePath
        End Get
    End Property
    Public Sub ClearMemory()
        CompleteBarProcessing()
    End Sub
    ''' <summary>
    ''' Returns the cursors to the state that precedes positioning. The bar is marked missing, so
    ''' later cursor reads work from mNextBarIDX.
    ''' </summary>
    Public Sub CompleteBarProcessing()
        ClosePrices()
        mNextBarIDX = mFirstBarIDX  'reset to first bar in preparation for subsequent (noniterated) phases - 5 (runpostlud), 6 (FINAL THREE), 7 (reporting)
        mCurrentBarIDX = -1
        mBarMissing = True

    End Sub
    Public ReadOnly Property PriceID() As Integer
        Get
            PriceID = mPriceID
        End Get
    End Property
    Public ReadOnly Property Instrument() As pcInstrument
        Get
            Instrument = mInstrument
        End Get
    End Property
    Public ReadOnly Property InstrumentID() As Integer
        Get
            InstrumentID = mInstrument.InstrumentID
        End Get
    End Property
    ''' <summary>
    ''' Takes the instrument's record and sets Compression and BarInterval from the group's
    ''' settings. This requires a constructor that set both the group and the instrument.
    ''' </summary>
    Public ReadOnly Property InstrumentRecord() As exInstrumentRecord
        Get
            Dim pr As exInstrumentRecord = Instrument.exInstrument
            pr.Compression = mGroup.DataCompression
            pr.BarInterval = mGroup.IntradayMinutes
            Return pr
        End Get
    End Property

    Public ReadOnly Property IsMissing() As Boolean
        Get
            IsMissing = mBarMissing
        End Get
    End Property
    ''' <summary>
    ''' An exact date is never required here; previousBarsOnly still steps back from an exact hit.
    ''' </summary>
    Public Function GetEffectiveBarForDate(ByVal dDate As Date, ByVal previousBarsOnly As Boolean, ByRef dDateFound As Date) As Integer
        'returns the effective Bar for the date; null if not available
        If USE_MMF = 1 Then
            GetEffectiveBarForDate = mmfPrice.GetEffectiveBarForDate(dDate, False, previousBarsOnly, dDateFound)
        Else
            GetEffectiveBarForDate = GetEffectiveBarForDate(dDate, False, previousBarsOnly, dDateFound)
        End If

    End Function
    ''' <summary>
    ''' Returns the open of the bar dated exactly dDate, otherwise the close of the latest earlier
    ''' bar, and 0 when no bar is dated at or before dDate. Example: with daily bars and a date
    ''' between two bars, the earlier bar's close is returned.
    ''' </summary>
    Public Function GetEffectiveOpenPriceForDate(ByVal dDate As Date) As Double
        'returns the effective open Price  for the date
        If USE_MMF = 1 Then
            Dim effdate As New Date
            Dim iEfrBarIndx As Integer = mmfPrice.GetEffectiveBarForDate(dDate, False, False, effdate)
            If iEfrBarIndx < 0 Then
                Return 0.0
            Else
                If dDate = effdate Then
                    Return mmfPrice.GetPriceBarOpen(iEfrBarIndx)
                Else
                    Return mmfPrice.GetPriceBarClose(iEfrBarIndx)
                End If
            End If
        Else
            Dim effdate As New Date
            Dim iEfrBarIndx As Integer = GetEffectiveBarForDate(dDate, False, False, effdate)
            If iEfrBarIndx < 0 Then
                Return 0.0
            Else
                Dim pbar As exPriceBarRecord
                If GetPriceBarFS(m_PriceData, pbar, iEfrBarIndx) Then
                    If dDate = effdate Then
                        Return pbar.openPrice
                    End If
                    Return pbar.closePrice
                End If
                Return 0.0
            End If
        End If
    End Function
    ''' <summary>
    ''' Setting this moves the current cursor directly, without updating mBarMissing or the bar
    ''' number.
    ''' </summary>
    Public Property BarIDX() As Integer
        Get
            Return mCurrentBarIDX
        End Get
        Set(ByVal value As Integer)
            mCurrentBarIDX = value
        End Set
    End Property
    ''' <summary>
    ''' Offsets count back from the current bar: 0 is the current bar and 1 is the bar before it,
    ''' mapped through CheckHistory.
    ''' </summary>
    Public Function BarDate(Optional ByVal offset As Integer = 0) As Date
        Dim MapOffset As Integer = CheckHistory(offset)

        If USE_MMF = 1 Then
            Return mmfPrice.GetPriceBarDate(MapOffset)
        Else
            Return GetPriceBarDate(MapOffset)
        End If
    End Function
    Public Function Open(Optional ByVal offset As Integer = 0) As Double
        Dim MapOffset As Integer = CheckHistory(offset)

        If USE_MMF = 1 Then
            Return mmfPrice.GetPriceBarOpen(MapOffset)
        Else
            Return GetPriceBarOpen(MapOffset)
        End If

    End Function
    '::    this function is the "equivalent" of referring to an individual bar Object (as was done in old VB6 code base)
    ReadOnly Property OpenNextBar() As Double
        Get
            If mNextBarIDX < 0 Then Return 0

            If USE_MMF = 1 Then
                Return mmfPrice.GetPriceBarOpen(BarIDX)
            Else
                Return GetPriceBarOpen(BarIDX)
            End If
        End Get
    End Property
    ReadOnly Property HighNextBar() As Double
        Get
            If mNextBarIDX < 0 Then Return 0
            If USE_MMF = 1 Then
                Return mmfPrice.GetPriceBarHigh(Me.BarIDX)
            Else
                Return GetPriceBarHigh(BarIDX)
            End If
        End Get
    End Property
    ReadOnly Property LowNextBar() As Double
        Get
            If mNextBarIDX < 0 Then Return 0
            If USE_MMF = 1 Then
                Return mmfPrice.GetPriceBarLow(Me.BarIDX)
            Else
                Return GetPriceBarLow(BarIDX)
            End If
        End Get
    End Property
    ReadOnly Property CloseNextBar() As Double
        Get
            If mNextBarIDX < 0 Then Return 0
            If USE_MMF = 1 Then
                Return mmfPrice.GetPriceBarClose(Me.BarIDX)
            Else
                Return GetPriceBarClose(BarIDX)
            End If
        End Get
    End Property
    Public Function High(Optional ByVal offset As Integer = 0) As Double
        Dim MapOffset As Integer = CheckHistory(offset)

        If USE_MMF = 1 Then
            Return mmfPrice.GetPriceBarHigh(MapOffset)
        Else
            Return GetPriceBarHigh(MapOffset)
        End If

    End Function
    Public Function Low(Optional ByVal offset As Integer = 0) As Double
        Dim MapOffset As Integer = CheckHistory(offset)

        If USE_MMF = 1 Then
            Return mmfPrice.GetPriceBarLow(MapOffset)
        Else
            Return GetPriceBarLow(MapOffset)
        End If

    End Function
    '::    this function is the "equivalent" of referring to an individual bar Object (as was done in old VB6 code base)
    Public Function Close(Optional ByVal offset As Integer = 0) As Double
        Dim MapOffset As Integer = CheckHistory(offset)

        If USE_MMF = 1 Then
            Return mmfPrice.GetPriceBarClose(MapOffset)
        Else
            Return GetPriceBarClose(MapOffset)
        End If

    End Function
    Public Function Volume(ByVal offset As Integer) As Double
        Dim MapOffset As Integer = CheckHistory(offset)

        If USE_MMF = 1 Then
            Return mmfPrice.GetPriceBarVolume(MapOffset)
        Else
            Return GetPriceBarVolume(MapOffset)
        End If

    End Function
    Public Function OpenInterest(ByVal offset As Integer) As Double
        Dim MapOffset As Integer = CheckHistory(offset)

        If USE_MMF = 1 Then
            Return mmfPrice.GetPriceBarOpenInterest(MapOffset)
        Else
            Return GetPriceBarOpenInterest(MapOffset)
        End If

    End Function

    ''' <summary>
    ''' Returns False when the rounded distance from open to low is at most the distance from high
    ''' to open; bIsShort does not change the comparison. Example: O=100, H=103, L=99 gives 3
    ''' against 1, so False. O=100, H=101, L=97 gives 1 against 3, so True. A tie gives False.
    ''' </summary>
    Public Function ProcessOHLC(ByVal offset As Integer, ByVal bIsShort As Boolean) As Boolean
        '::    this function checks the OHLC order (isOHLC: short: Low-Open-High-Close; else long: High-Open-Low-Close)
        '::        RETURN value IS TRUE IF THE VALUE, or (High-Open) when order(OHLC), => (Open-Low),  IS GREATER THAN or EQUAL TO (Open-Low)
        '::        RETURN value is true (256 = AdjustQty)
        '::        RETURN of false (0 = NoAdjustQty)
        Dim MapOffset As Integer = CheckHistory(offset)

        Dim bResult As Boolean = True
        Dim dFirstPrice As Double = 0
        Dim dSecondPrice As Double = 0

        If USE_MMF = 1 Then
            ' Adding 1e-8 before rounding to 6 decimals keeps float noise in the differences from
            ' deciding the comparison.
            dFirstPrice = Math.Round(mmfPrice.GetPriceBarHigh(MapOffset) - mmfPrice.GetPriceBarOpen(MapOffset) + 0.00000001, 6)
            dSecondPrice = Math.Round(mmfPrice.GetPriceBarOpen(MapOffset) - mmfPrice.GetPriceBarLow(MapOffset) + 0.00000001, 6)
        Else
            dFirstPrice = Math.Round(GetPriceBarHigh(MapOffset) - GetPriceBarOpen(MapOffset) + 0.00000001, 6)
            dSecondPrice = Math.Round(GetPriceBarOpen(MapOffset) - GetPriceBarLow(MapOffset) + 0.00000001, 6)
        End If

        If dSecondPrice <= dFirstPrice Then
            bResult = False
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' Applies the same open-to-high versus open-to-low comparison to prices supplied by the
    ''' caller, without reading any bar.
    ''' </summary>
    Public Function ProcessOHLC(ByVal o As Double, ByVal h As Double, ByVal l As Double, ByVal bIsShort As Boolean) As Boolean
        '::    this function checks the OHLC order (isOHLC: short: Low-Open-High-Close; else long: High-Open-Low-Close)
        '::        RETURN value IS TRUE IF THE VALUE, or (High-Open) when order(OHLC), => (Open-Low),  IS GREATER THAN or EQUAL TO (Open-Low)
        '::        RETURN value is true (256 = AdjustQty)
        '::        RETURN of false (0 = NoAdjustQty)
        Dim bResult As Boolean = True
        Dim dFirstPrice As Double = 0
        Dim dSecondPrice As Double = 0

        dFirstPrice = Math.Round(h - o + 0.00000001, 6)
        dSecondPrice = Math.Round(o - l + 0.00000001, 6)
        If dSecondPrice <= dFirstPrice Then
            bResult = False
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' When the bar is missing, a previous bar exists if the next cursor is past index 0. Otherwise
    ''' one exists if the current index is above 0.
    ''' </summary>
    Public ReadOnly Property PreviousBarAvailable() As Boolean
        Get
            If mBarMissing = True Then
                If (mNextBarIDX - 1) >= 0 Then
                    Return True
                End If
            Else
                If mCurrentBarIDX > 0 Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The base index is the current bar, or the bar before the next cursor when no current bar is
    ''' set. Example: current -1, next 10 and offset 3 give index 6. Current 2 with offset 5 goes
    ''' below 0, so PMMissingHistoryException is thrown.
    ''' </summary>
    Private Function CheckHistory(ByVal Offset As Integer) As Integer

        Dim MapOffSet As Integer = mCurrentBarIDX
        If MapOffSet < 0 Then
            MapOffSet = mNextBarIDX - 1
        End If
        MapOffSet -= Offset

        If MapOffSet < 0 Then
            Throw New PMMissingHistoryException(Offset, mBarsRequired)
        End If
        Return MapOffSet
    End Function

End Class
