Imports System.IO
Imports System.IO.MemoryMappedFiles
Imports pmInterface.pmExData

''' <summary>
''' Read-only view of a price cache file (.pb) through a memory-mapped file. The file holds
''' 56-byte records in ascending date order: the bar date as DateTime.ToBinary (Int64), then open,
''' high, low, close, volume and open interest as Doubles. A missing or empty file gives Count 0.
''' </summary>
Public Class mmfData
    Private Const RECORD_SIZE As Integer = 56

    Private mFileName As String
    Private mBarsRequired As Integer
    Private mCount As Integer = 0
    Private mMap As MemoryMappedFile = Nothing
    Private mView As MemoryMappedViewAccessor = Nothing

    ''' <param name="dataType">Kind of data mapped ("PRICE").</param>
    ''' <param name="fileName">The price cache file.</param>
    ''' <param name="mapName">Name of the map (security ID, "LIB" prefixed for look-inside-bar
    ''' data). Maps are opened unnamed, as named maps exist on Windows only.</param>
    ''' <param name="barsRequired">Bars of history GetPriceBarList returns by default.</param>
    Public Sub New(ByVal dataType As String, ByVal fileName As String, ByVal mapName As String, ByVal barsRequired As Integer)
        mFileName = fileName
        mBarsRequired = barsRequired
        Dim fi As New FileInfo(fileName)
        If fi.Exists AndAlso fi.Length >= RECORD_SIZE Then
            mCount = CInt(fi.Length \ RECORD_SIZE)
            mMap = MemoryMappedFile.CreateFromFile(New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                                                   Nothing, 0, MemoryMappedFileAccess.Read, HandleInheritability.None, False)
            mView = mMap.CreateViewAccessor(0, CLng(mCount) * RECORD_SIZE, MemoryMappedFileAccess.Read)
        End If
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mCount
        End Get
    End Property

    Public ReadOnly Property FileName As String
        Get
            Return mFileName
        End Get
    End Property

    Private Function Field(ByVal idx As Integer, ByVal n As Integer) As Double
        If idx < 0 OrElse idx >= mCount Then Return 0
        Return mView.ReadDouble(CLng(idx) * RECORD_SIZE + 8 * n)
    End Function

    ''' <summary>Date.MaxValue for an index outside the file.</summary>
    Public Function GetPriceBarDate(ByVal idx As Integer) As Date
        If idx < 0 OrElse idx >= mCount Then Return Date.MaxValue
        Return Date.FromBinary(mView.ReadInt64(CLng(idx) * RECORD_SIZE))
    End Function

    Public Function GetPriceBarOpen(ByVal idx As Integer) As Double
        Return Field(idx, 1)
    End Function

    Public Function GetPriceBarHigh(ByVal idx As Integer) As Double
        Return Field(idx, 2)
    End Function

    Public Function GetPriceBarLow(ByVal idx As Integer) As Double
        Return Field(idx, 3)
    End Function

    Public Function GetPriceBarClose(ByVal idx As Integer) As Double
        Return Field(idx, 4)
    End Function

    Public Function GetPriceBarVolume(ByVal idx As Integer) As Double
        Return Field(idx, 5)
    End Function

    Public Function GetPriceBarOpenInterest(ByVal idx As Integer) As Double
        Return Field(idx, 6)
    End Function

    Public Function GetPriceBar(ByVal idx As Integer) As exPriceBarRecord
        Dim pbar As exPriceBarRecord
        pbar.PriceDate = GetPriceBarDate(idx)
        pbar.openPrice = GetPriceBarOpen(idx)
        pbar.highPrice = GetPriceBarHigh(idx)
        pbar.lowPrice = GetPriceBarLow(idx)
        pbar.closePrice = GetPriceBarClose(idx)
        pbar.vol = GetPriceBarVolume(idx)
        pbar.openInterest = GetPriceBarOpenInterest(idx)
        Return pbar
    End Function

    ''' <summary>
    ''' Bars iBarIdx - barCount through iBarIdx (barCount -1 takes the bars required). When fewer
    ''' bars precede, requireAllBars gives Nothing; otherwise the list starts at bar 0.
    ''' </summary>
    Public Function GetPriceBarList(ByVal iBarIdx As Integer, ByVal requireAllBars As Boolean, ByVal barCount As Integer) As List(Of exPriceBarRecord)
        If mCount = 0 Then Return Nothing
        If barCount = -1 Then barCount = mBarsRequired
        Dim iStart As Integer = iBarIdx - barCount
        If iStart < 0 Then
            If requireAllBars Then Return Nothing
            iStart = 0
        End If
        Dim bars As New List(Of exPriceBarRecord)(iBarIdx - iStart + 1)
        For i As Integer = iStart To iBarIdx
            bars.Add(GetPriceBar(i))
        Next
        Return bars
    End Function

    ''' <summary>
    ''' The effective bar for inDate: the last bar dated on or before it (before it, with
    ''' previousBarsOnly), or -1 when there is none or matchExactDate finds no bar dated inDate.
    ''' barDateFound gets that bar's date (Date.MinValue when -1).
    ''' </summary>
    Public Function GetEffectiveBarForDate(ByVal inDate As Date, ByVal matchExactDate As Boolean, ByVal previousBarsOnly As Boolean, ByRef barDateFound As Date) As Integer
        barDateFound = Date.MinValue
        ' Binary search for the first bar dated after inDate (on or after, with previousBarsOnly).
        Dim lo As Integer = 0, hi As Integer = mCount
        While lo < hi
            Dim mid As Integer = (lo + hi) \ 2
            Dim d As Date = GetPriceBarDate(mid)
            If d < inDate OrElse (d = inDate AndAlso Not previousBarsOnly) Then lo = mid + 1 Else hi = mid
        End While
        Dim idx As Integer = lo - 1
        If idx < 0 Then Return -1
        If matchExactDate AndAlso GetPriceBarDate(idx) <> inDate Then Return -1
        barDateFound = GetPriceBarDate(idx)
        Return idx
    End Function

    Public Sub CloseMMF()
        If mView IsNot Nothing Then mView.Dispose()
        If mMap IsNot Nothing Then mMap.Dispose()
        mView = Nothing
        mMap = Nothing
        mCount = 0
    End Sub

End Class
