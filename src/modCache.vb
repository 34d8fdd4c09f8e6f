' Caches a security's price-bar files and trading-session lists on disk in the results data
' directory. Cache.GetPriceBar first looks for an existing price file whose ".md" metadata sidecar
' covers the group's backtest dates and compression. On a miss, PriceSeries fetches the stream
' from its data provider into a new file, the price object is pointed at that file, and fresh
' metadata is written. Session lists are binary-serialized to one ".tss" file per security and
' rebuilt from a supplied function when missing. PMDataCollection views a file as a run of
' same-sized records of T, with TimeTracker timing runs.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports rentevik.DataStructures
Imports rentevik.DataManagement
Imports pmInterface.pmExData
Imports System.Runtime.Serialization.Formatters.Binary
Imports TSEngineWrapper
Imports pmDataSetProviders
Imports pmStruct
Imports pmError

''' <summary>
''' Only Count, IsReadOnly, Seek and the Reader/Writer pair do real work; the other list members
''' throw NotSupportedException. Initialize or InitializeReadOnly must run before Seek, Reader or
''' Writer are used.
''' </summary>
Public Class PMDataCollection(Of T)
    Implements IList(Of T)

#Region "Class var"
    Protected mFName As String
    Protected mRecSize As Integer
    Protected mTotalRecs As Long = 0

    Protected mFS As FileStream = Nothing
    Protected mRdr As BinaryReader = Nothing
    Protected mWrt As BinaryWriter = Nothing

    Protected mReadOnly As Boolean = True
#End Region

    Public Sub New(ByRef sFileName As String)
        mFName = sFileName
        ' Record size is the unmanaged marshaled size of T, so a record's offset in the file is
        ' its index times this size.
        mRecSize = Marshal.SizeOf(GetType(T))
        mTotalRecs = 0
    End Sub

    Public Sub Initialize()
        Dim nFI As New FileInfo(mFName)

        ' The missing directory is created first so that opening the stream below does not fail on
        ' the path.
        If Not nFI.Directory.Exists Then
            nFI.Directory.Create()
        End If

        ' OpenOrCreate with default read/write access. The reader and writer wrap this one stream,
        ' so they share a single position that Seek sets.
        mFS = New FileStream(mFName, FileMode.OpenOrCreate)
        mWrt = New BinaryWriter(mFS)
        mRdr = New BinaryReader(mFS)


        If nFI.Exists Then
            Dim nLength As Long = nFI.Length
            ' Record count is file length over record size, e.g. 4,800 bytes of 48-byte records
            ' gives 100.
            mTotalRecs = CInt(nLength / mRecSize)
        Else
            mTotalRecs = 0
        End If

        mReadOnly = False

    End Sub

    Public Sub InitializeReadOnly()

        Dim nFI As New FileInfo(mFName)

        ' When the file is missing, no stream is opened and Count stays 0, so Seek returns False
        ' for every index.
        If nFI.Exists Then
            mFS = New FileStream(mFName, FileMode.Open, FileAccess.Read, FileShare.Read)
            mRdr = New BinaryReader(mFS)
            Dim nLength As Long = nFI.Length
            mTotalRecs = CInt(nLength / mRecSize)

        Else
            mTotalRecs = 0
            mRdr = Nothing
        End If

        mWrt = Nothing
        mReadOnly = True
    End Sub


    Public Sub Add(ByVal item As T) Implements System.Collections.Generic.ICollection(Of T).Add
        Throw New NotSupportedException
    End Sub

    ''' <summary>
    ''' Closes the reader, writer and stream and zeroes Count without touching the file's contents;
    ''' Initialize can open it again.
    ''' </summary>
    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
        If Not mRdr Is Nothing Then
            mRdr.Close()
            mRdr.Dispose()
        End If

        If Not mWrt Is Nothing Then
            mWrt.Close()
            mWrt.Dispose()
        End If

        If Not mFS Is Nothing Then
            mFS.Close()
            mFS.Dispose()
        End If

        mTotalRecs = 0
    End Sub

    Public Function Contains(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
        Throw New NotSupportedException
    End Function

    Public Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
        Throw New NotSupportedException
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of T).Count
        Get
            Return mTotalRecs
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
        Get
            Return mReadOnly
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return mFName
        End Get
    End Property

    Public ReadOnly Property Writer() As BinaryWriter
        Get
            Return mWrt
        End Get
    End Property

    Public ReadOnly Property Reader() As BinaryReader
        Get
            Return mRdr
        End Get
    End Property

    Public Function Remove(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
        Throw New NotSupportedException
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        Throw New NotSupportedException
    End Function

    Public Function IndexOf(ByVal item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
        Throw New NotSupportedException
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As T) Implements System.Collections.Generic.IList(Of T).Insert
        Throw New NotSupportedException
    End Sub

    Public Function Seek(ByVal index As Integer) As Boolean
        ' Accepts only 0 <= index < Count, then positions the shared stream at index * record
        ' size, e.g. index 3 with 48-byte records gives byte 144. Callers then read or write
        ' through Reader or Writer.
        If index >= mTotalRecs Or index < 0 Then
            Return False
        Else
            mFS.Position = index * mRecSize
            Return True
        End If
    End Function

    Default Public Property Item(ByVal index As Integer) As T Implements System.Collections.Generic.IList(Of T).Item
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As T)
            Throw New NotSupportedException
        End Set
    End Property

    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt
        Throw New NotSupportedException
    End Sub

    Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New MyListEnumerator(Me)
    End Function

    Private Class MyListEnumerator
        Implements IEnumerator(Of T)

        Private _Parent As PMDataCollection(Of T)
        Private Const BEFORE_FIRST As Integer = -1
        Private _Index As Integer = BEFORE_FIRST

        Friend Sub New(ByVal parent As PMDataCollection(Of T))
            _Parent = parent
        End Sub

        Public ReadOnly Property Current() As T Implements System.Collections.Generic.IEnumerator(Of T).Current
            Get
                If _Index = BEFORE_FIRST Then Throw New InvalidOperationException
                Return _Parent.Item(_Index)
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' Moves through indexes 0 to Count - 1, and returns False at once for an empty
            ' collection. Current reads through the parent's Item.
            If _Index < _Parent.Count - 1 Then
                _Index += 1
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Index = BEFORE_FIRST
        End Sub

        Public Sub Dispose() Implements System.IDisposable.Dispose
        End Sub
    End Class
End Class

''' <summary>
''' Serialized by BinaryFormatter as a price file's sidecar. The Group dates are the backtest range
''' the file was fetched for, and StartDate/EndDate are the price object's first and last dates.
''' </summary>
<Serializable()>
Public Class PriceBarMetadata
    Public GroupStartDate As Date
    Public GroupLastDate As Date
    Public StartDate As Date
    Public EndDate As Date
    Public Interval As pmData.enumCompressionTypes
End Class


Public Class Cache

    Dim _sessionCache As New Dictionary(Of Int32, List(Of Tuple(Of Integer, Integer, Boolean)))

    ''' <summary>
    ''' Returns the full path of the first matching file whose metadata covers the group, or an
    ''' empty string when none does. The pattern matches any execution id, so a file written by
    ''' another run can be reused.
    ''' </summary>
    Private Function FindFileInCache(
                                    ByVal priceSeriesObj As PriceSeries,
                                    ByVal reqType As rentevik.RequestType,
                                    ByVal group As pcGroup) As String

        Dim sFileName = String.Empty

        Dim dirInfo As DirectoryInfo = New DirectoryInfo(dspDirectoryMapper.Instance.DatabaseResultsPDataDir)
        Dim fInfo As FileInfo
        ' Only LookingInsideBar selects the "pm-LIB-" pattern; every other request type,
        ' AdditionalData included, searches the primary files.
        For Each fInfo In dirInfo.GetFiles(priceSeriesObj.GetPriceFilePattern(reqType = RequestType.LookingInsideBar))
            If FindPricebarRangeInFile(fInfo.FullName, group) Then
                sFileName = fInfo.FullName
                Exit For
            End If
        Next fInfo

        Return sFileName
    End Function

    ''' <summary>
    ''' A file qualifies only if both it and its sidecar exist and the sidecar's group range
    ''' contains the requested backtest range at the same compression, e.g. cached 2010–2020 serves
    ''' a 2012–2018 request but not 2009–2018.
    ''' </summary>
    Private Function FindPricebarRangeInFile(ByVal prcFile As String, ByVal group As pcGroup) As Boolean

        Dim result As Boolean = True

        ' The sidecar shares the price file's path with an ".md" extension: pm-42-7.pb pairs with
        ' pm-42-7.md.
        Dim metadataFile As String = IO.Path.ChangeExtension(prcFile, "md")


        Dim fFI As New FileInfo(prcFile)
        Dim mdFI As New FileInfo(metadataFile)

        If fFI.Exists AndAlso mdFI.Exists Then
            Dim priceBarMDValue As PriceBarMetadata = ReadObject(Of PriceBarMetadata)(metadataFile)
            If Not IsNothing(priceBarMDValue) And (group.BacktestStartDate < priceBarMDValue.GroupStartDate OrElse
                group.BacktestEndDate > priceBarMDValue.GroupLastDate OrElse
                priceBarMDValue.Interval <> group.DataCompression) Then

                result = False
            End If
        Else
            result = False
        End If
        Return result
    End Function


    ''' <summary>
    ''' Any old sidecar is deleted first, then rewritten. GetPriceBar calls this only after the
    ''' price object has been given the file.
    ''' </summary>
    Private Sub CreatePriceBarMetadata(ByVal prcFile As String, ByVal price As pcPrice, ByVal group As pcGroup)

        Dim metadataFile As String = IO.Path.ChangeExtension(prcFile, "md")

        Dim mdFI As New FileInfo(metadataFile)

        If mdFI.Exists Then mdFI.Delete()

        Dim priceBarMDValue = New PriceBarMetadata With {.GroupStartDate = group.BacktestStartDate,
                .GroupLastDate = group.BacktestEndDate,
                .StartDate = price.FirstDate,
                .EndDate = price.LastDate,
                .Interval = group.DataCompression}

        WriteObject(metadataFile, priceBarMDValue)


    End Sub


    Public Sub GetPriceBar(ByVal priceSeriesObj As PriceSeries, ByVal group As pcGroup,
                      ByRef price As pcPrice,
                      ByVal requestType As RequestType)
        Dim prcFileName = FindFileInCache(priceSeriesObj, requestType, group)
        ' An empty name from the search means a cache miss.
        Dim add2Cache As Boolean = String.IsNullOrEmpty(prcFileName)
        If (add2Cache) Then
            ' This execution's own file path is cleared first; the fetch below writes to the same
            ' path, because both fetch methods name their file through GetPriceFileName.
            prcFileName = priceSeriesObj.GetPriceFileName(IIf(requestType = RequestType.LookingInsideBar, True, False))

            Dim fi As New IO.FileInfo(prcFileName)

            If fi.Exists Then
                fi.Delete()
            End If

            ' The look-inside-bar path copies records through SavePriceStream and updates the
            ' series' first and last dates; the primary path has the provider write straight into
            ' the file.
            If (requestType = RequestType.LookingInsideBar) Then
                prcFileName = priceSeriesObj.GetLIBPriceMMF
            Else
                prcFileName = priceSeriesObj.GetPrimaryPriceFS
            End If

        End If

        ' On a hit, the price object gets the cached file, which may come from another execution.
        Select Case requestType
            Case RequestType.LookingInsideBar
                price.SetLookInsideBarFS(prcFileName)
            Case RequestType.AdditionalData
                price.SetRankingPriceBarFS(prcFileName)
            Case Else
                price.SetPriceBarFS(prcFileName)
        End Select

        ' Metadata is written only on a miss, so a reused file keeps its original sidecar.
        If add2Cache Then
            CreatePriceBarMetadata(prcFileName, price, group)
        End If

    End Sub


    ''' <summary>
    ''' A list read from the file wins. When the file is absent or deserializes to Nothing, the
    ''' provider is called, and a non-Nothing result is saved for next time. A Nothing from the
    ''' provider is returned as is and nothing is written.
    ''' </summary>
    Public Function GetSession(sessionProvider As Func(Of List(Of Tuple(Of Int32, Int32, Boolean))), securityId As SecurityID) As List(Of Tuple(Of Int32, Int32, Boolean))
        Dim sessionList As List(Of Tuple(Of Int32, Int32, Boolean)) = Nothing
        Dim sessionFileName As String = GetSessionFileName(securityId)
        Dim sessionFI As New FileInfo(sessionFileName)

        If sessionFI.Exists Then
            sessionList = ReadObject(Of List(Of Tuple(Of Int32, Int32, Boolean)))(sessionFileName)
        End If

        If IsNothing(sessionList) Then
            sessionList = sessionProvider()
            sessionFileName = GetSessionFileName(securityId)
            If Not IsNothing(sessionList) Then
                WriteObject(Of List(Of Tuple(Of Int32, Int32, Boolean)))(sessionFileName, sessionList)
            End If
        End If

        Return sessionList
    End Function

    Private Function GetSessionFileName(ByVal securityId As SecurityID) As String
        Dim directoryPath As String = dspDirectoryMapper.Instance.DatabaseResultsPDataDir
        ' One file per security, not per execution: security 42 maps to "pm-42.tss".
        Dim result As String = "pm-" + securityId.Value.ToString + ".tss"
        Return Path.Combine(directoryPath, result)
    End Function

    ''' <summary>
    ''' Returns the default of T when the file is missing. Deserialize returns Object, converted to
    ''' T by implicit conversion, and deserialization errors are not caught here.
    ''' </summary>
    Private Function ReadObject(Of T)(fileName As String) As T
        Dim objectR As T = Nothing
        If File.Exists(fileName) Then
            Dim serializer As BinaryFormatter = New BinaryFormatter()
            Using reader As FileStream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Try
                    objectR = serializer.Deserialize(reader)
                Finally
                    reader.Close()
                End Try
            End Using
        End If
        Return objectR
    End Function

    ''' <summary>
    ''' Every exception is swallowed, so a failed write leaves no file at all if the old one was
    ''' already deleted, and the caller is not told. GetSession then just calls its provider again
    ''' next time.
    ''' </summary>
    Private Sub WriteObject(Of T)(fileName As String, objectW As T)
        Try

            If File.Exists(fileName) = True Then
                File.Delete(fileName)
            End If

            Using writer As FileStream = New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None)

                Dim serializer As BinaryFormatter = New BinaryFormatter()
                Try
                    serializer.Serialize(writer, objectW)
                Finally
                    writer.Close()
                End Try
            End Using


        Catch ex As Exception

        End Try
    End Sub


End Class

Namespace DataManagement
    ''' <summary>
    ''' Fetches one security's price streams for one execution id from an IDataAccess, either into
    ''' in-memory lists or into files named by GetPriceFileName. LoadPriceStream and SavePriceStream
    ''' also set FirstDateTime and LastDateTime as a side effect.
    ''' </summary>
    Public Class PriceSeries

        Private m_DataProvider As IDataAccess
        Private m_SecurityID As SecurityID
        Private m_ExecutionID As Int32
        Private m_FirstDate As Date
        Private m_LastDate As Date


        Public Sub New(ByVal theSecurityID As SecurityID, ByVal theDataProvider As IDataAccess, ByVal theExecutionID As Integer)
            m_DataProvider = theDataProvider
            m_SecurityID = theSecurityID
            m_ExecutionID = theExecutionID
        End Sub

        Public Function GetPrimaryPriceBars() As List(Of exPriceBarRecord)
            Using reader = m_DataProvider.GetPriceInfo(m_SecurityID, PriceStreamTypeEnum.PriceBar)
                Return LoadPriceStream(reader)
            End Using
        End Function

        Public Function GetPrimaryPriceMMF() As String
            Using reader = m_DataProvider.GetPriceInfo(m_SecurityID, PriceStreamTypeEnum.PriceBar)
                Return SavePriceStream(reader, False)
            End Using
        End Function


        ''' <summary>
        ''' The provider writes straight into the file, so FirstDateTime and LastDateTime are not
        ''' updated on this path.
        ''' </summary>
        Public Function GetPrimaryPriceFS() As String
            Dim prcFileName As String = GetPriceFileName(False)
            Using reader As Stream = New FileStream(prcFileName, FileMode.Create)
                m_DataProvider.GetPriceInfo(m_SecurityID, PriceStreamTypeEnum.PriceBar, reader)
            End Using
            Return prcFileName
        End Function

        Public Function GetLIBPriceBars() As List(Of exPriceBarRecord)
            Using reader = m_DataProvider.GetPriceInfo(m_SecurityID, PriceStreamTypeEnum.LookInsideBar)
                Return LoadPriceStream(reader)
            End Using
        End Function

        Public Function GetLIBPriceMMF() As String
            Using reader = m_DataProvider.GetPriceInfo(m_SecurityID, PriceStreamTypeEnum.LookInsideBar)
                Return SavePriceStream(reader, True)
            End Using
        End Function

        Public Function GetLIBPriceFS() As String
            Dim prcFileName As String = GetPriceFileName(True)
            Using writer As Stream = New FileStream(prcFileName, FileMode.Create)
                m_DataProvider.GetPriceInfo(m_SecurityID, PriceStreamTypeEnum.LookInsideBar, writer)
                writer.Close()
                writer.Dispose()
            End Using
            Return prcFileName
        End Function

        ''' <summary>
        ''' Builds "pm-&lt;id&gt;-&lt;execution&gt;.pb" or "pm-LIB-&lt;id&gt;-&lt;execution&gt;.pb" in
        ''' the results directory. It creates the directory as a side effect, so
        ''' callers can open the file directly.
        ''' </summary>
        Public Function GetPriceFileName(LIBprices As Boolean) As String
            Dim result As String = String.Empty
            If LIBprices = False Then
                result = Path.Combine(dspDirectoryMapper.Instance().DatabaseResultsPDataDir, $"pm-{m_SecurityID.Value.ToString()}-{m_ExecutionID}.pb")
            Else
                result = Path.Combine(dspDirectoryMapper.Instance().DatabaseResultsPDataDir, $"pm-LIB-{m_SecurityID.Value.ToString()}-{m_ExecutionID}.pb")
            End If

            Dim fi As New FileInfo(result)
            If Not fi.Directory.Exists Then
                fi.Directory.Create()
            End If

            Return result
        End Function

        ''' <summary>
        ''' The "*" stands for the execution id. "pm-42-*.pb" cannot match "pm-LIB-42-…" files,
        ''' since "LIB" sits where the id must appear.
        ''' </summary>
        Public Function GetPriceFilePattern(LIBprices As Boolean) As String
            Dim result As String = String.Empty
            If LIBprices = False Then
                result = $"pm-{m_SecurityID.Value.ToString()}-*.pb"
            Else
                result = $"pm-LIB-{m_SecurityID.Value.ToString()}-*.pb"
            End If

            Return result
        End Function



        Public Function GetSessions() As List(Of Tuple(Of Integer, Integer, Boolean))
            Dim results As List(Of Tuple(Of Integer, Integer, Boolean))
            Try
                results = New List(Of Tuple(Of Integer, Integer, Boolean))

                Dim sessions As IList(Of TradingSession) = m_DataProvider.GetTradingSessions(m_SecurityID)
                Dim sessionStart As Integer = 0
                Dim sessionEnd As Integer = 0

                If Not sessions Is Nothing Then
                    For Each ts In sessions
                        ' Packs day of week, hour and minute into one integer as DHHMM: Monday
                        ' 09:30 gives 1*10000 + 9*100 + 30 = 10930, and Sunday 18:00 gives 1800.
                        ' The session's Reset flag is kept as the tuple's third item.
                        sessionStart = CInt(ts.Start.DayOfWeek) * 10000 + ts.Start.Hour * 100 + ts.Start.Minute
                        sessionEnd = CInt(ts.End.DayOfWeek) * 10000 + ts.End.Hour * 100 + ts.End.Minute
                        results.Add(New Tuple(Of Integer, Integer, Boolean)(sessionStart, sessionEnd, ts.Reset))
                    Next
                End If

                ' No sessions from the provider gives an empty list; an exception is logged and
                ' gives Nothing.
                Return results

            Catch ex As Exception

                PexErrorLog.Write("PriceSeries.GetSessions() - Exception retrieving session info: " & ex.Message)
                PexErrorLog.Write(ex)
                Return Nothing

            End Try
        End Function

        ''' <summary>Returns the first date for which pricing data was actually found. No default value.</summary>
        ''' <remarks>Only available after pricing data has been loaded</remarks>
        Public ReadOnly Property FirstDateTime() As Date
            Get
                Return m_FirstDate
            End Get
        End Property

        ''' <summary>Returns the last date for which pricing data was actually found. No default value.</summary>
        ''' <remarks>Only available after pricing data has been loaded</remarks>
        Public ReadOnly Property LastDateTime() As Date
            Get
                Return m_LastDate
            End Get
        End Property


        ''' <summary>
        ''' Writes one tab-separated line per bar with date as "yyyyMMdd HHmm", then open, high, low
        ''' and close; volume and open interest are left out. Any exception ends the logging
        ''' silently.
        ''' </summary>
        Public Shared Sub DebugLogPriceBars(ByVal thePriceBars As List(Of exPriceBarRecord), _
                                              ByVal thePriceLogFilePathname As String)
            Try
                Dim strList As List(Of String) = New List(Of String)()
                For Each recordEx In thePriceBars

                    strList.Add(recordEx.PriceDate.ToString("yyyyMMdd HHmm"))
                    strList.Add(recordEx.openPrice.ToString)
                    strList.Add(recordEx.highPrice.ToString)
                    strList.Add(recordEx.lowPrice.ToString)
                    strList.Add(recordEx.closePrice.ToString)

                    PexErrorLog.WriteTabbedData(strList, thePriceLogFilePathname)
                    strList.Clear()

                Next

            Catch ex As Exception
            End Try
        End Sub


        ''' <summary>
        ''' Each record is an Int64 date in DateTime binary form followed by six doubles, 56 bytes
        ''' in all. Reading stops on EndOfStreamException, and a truncated last record is dropped
        ''' because the exception fires before it is added.
        ''' </summary>
        Private Function LoadPriceStream(prices As Stream) As List(Of exPriceBarRecord)

            Dim results = New List(Of exPriceBarRecord)
            Dim rec As exPriceBarRecord

            Dim rdr As BinaryReader = New BinaryReader(prices)

            ' The extreme starting values let the first record set both dates. An empty stream
            ' leaves them at MaxValue and MinValue.
            m_FirstDate = DateTime.MaxValue
            m_LastDate = DateTime.MinValue

            Try
                Do While True

                    rec.PriceDate = DateTime.FromBinary(rdr.ReadInt64())
                    rec.openPrice = rdr.ReadDouble()
                    rec.highPrice = rdr.ReadDouble()
                    rec.lowPrice = rdr.ReadDouble()
                    rec.closePrice = rdr.ReadDouble()
                    rec.vol = rdr.ReadDouble()
                    rec.openInterest = rdr.ReadDouble()

                    results.Add(rec)

                    If rec.PriceDate < m_FirstDate Then
                        m_FirstDate = rec.PriceDate
                    End If

                    If rec.PriceDate > m_LastDate Then
                        m_LastDate = rec.PriceDate
                    End If

                Loop
            Catch eofe As EndOfStreamException
                'Ignore
            End Try

            Return results

        End Function

        ''' <summary>
        ''' Copies the same 56-byte record layout from the provider stream into this execution's
        ''' price file, tracking the first and last dates on the way. The end of the input is
        ''' detected by EndOfStreamException. The file name is returned whether or not any records
        ''' were copied.
        ''' </summary>
        Private Function SavePriceStream(prices As Stream, LIBprices As Boolean) As String

            Dim rec As exPriceBarRecord

            Dim rdr As BinaryReader = New BinaryReader(prices)

            Dim prcFileName As String = ""
            Dim writer As FileStream = Nothing
            Dim bw As BinaryWriter = Nothing

            m_FirstDate = DateTime.MaxValue
            m_LastDate = DateTime.MinValue

            Try
                prcFileName = GetPriceFileName(LIBprices)
                writer = New FileStream(prcFileName, FileMode.Create)
                bw = New BinaryWriter(writer, System.Text.Encoding.UTF8)
                Using bw
                    Do While True

                        rec.PriceDate = DateTime.FromBinary(rdr.ReadInt64())
                        rec.openPrice = rdr.ReadDouble()
                        rec.highPrice = rdr.ReadDouble()
                        rec.lowPrice = rdr.ReadDouble()
                        rec.closePrice = rdr.ReadDouble()
                        rec.vol = rdr.ReadDouble()
                        rec.openInterest = rdr.ReadDouble()

                        If rec.PriceDate < m_FirstDate Then
                            m_FirstDate = rec.PriceDate
                        End If

                        If rec.PriceDate > m_LastDate Then
                            m_LastDate = rec.PriceDate
                        End If

                        bw.Write(rec.PriceDate.ToBinary())
                        bw.Write(rec.openPrice)
                        bw.Write(rec.highPrice)
                        bw.Write(rec.lowPrice)
                        bw.Write(rec.closePrice)
                        bw.Write(rec.vol)
                        bw.Write(rec.openInterest)

                    Loop
                End Using

            Catch eofe As EndOfStreamException
                'Ignore 
            Finally
                If bw Is Nothing = False Then
                    bw.Close()
                    bw.Dispose()
                End If
                If writer Is Nothing = False Then
                    writer.Close()
                    writer.Dispose()
                End If
            End Try

            ' With an empty stream this logs the MaxValue and MinValue dates.
            PexErrorLog.Write(" -- Price Dates: " & m_FirstDate.ToShortDateString & " - " & m_LastDate.ToShortDateString)

            Return prcFileName
        End Function


    End Class

    ''' <summary>
    ''' Times runs with a Stopwatch and keeps a running average in milliseconds; StartRun and
    ''' StopRun are meant to be called in pairs.
    ''' </summary>
    Public NotInheritable Class TimeTracker
        Private mSW As New System.Diagnostics.Stopwatch
        Private mAverage As Long = 0
        Private mRunCount As Long = 0
        Private mLastRunMilliseconds As Long = 0

        Public Sub New()
        End Sub

        Public Sub StartRun()
            mSW.Restart()
        End Sub

        Public Sub StopRun()
            If IsNothing(mSW) Then Return

            mSW.Stop()
            mLastRunMilliseconds = mSW.ElapsedMilliseconds
            ' The first run is left out of the average: at count 0 neither branch runs. Runs 2 to
            ' 11 give a plain mean, e.g. 100 then 200 gives 150. From the 12th run on, each run
            ' weighs 10%: an average of 100 and a new run of 200 give (900 + 200) / 10 = 110. Each
            ' result is rounded to a whole millisecond.
            If mRunCount > 10 Then
                mAverage = ((mAverage * 9) + mLastRunMilliseconds) / 10
            ElseIf mRunCount > 0 Then
                mAverage = ((mAverage * (mRunCount - 1)) + mLastRunMilliseconds) / mRunCount
            End If
            mRunCount += 1
        End Sub

        Public Function GetAverageRunTimeMilliseconds() As Long
            Return mAverage
        End Function

        Public Function GetAverageRunTimeSeconds() As Long
            ' Rounded to the nearest whole second, so 1,600 ms gives 2.
            Return mAverage / 1000
        End Function

        Public ReadOnly Property RunCount() As Long
            Get
                Return mRunCount
            End Get
        End Property

        Public ReadOnly Property LastRunMilliseconds() As Long
            Get
                Return mLastRunMilliseconds
            End Get
        End Property
    End Class

End Namespace
