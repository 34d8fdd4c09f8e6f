Imports System.Data
Imports Microsoft.Data.Sqlite
Imports pmStruct.pmData

Namespace pmDataSetProviders

 ''' <summary>Price variables (table price_variables): one instrument at one compression, bar interval
 ''' and volume type. Lookups give ID 0 when there is none.</summary>
 Public Class dspPrice

  ''' <summary>The arguments tuned the original's server connection; each call here opens its own.</summary>
  Public Sub New(ByVal persistent As Boolean, Optional ByVal commandTimeout As Integer = 0, Optional ByVal batchSize As Integer = 0)
  End Sub

  ''' <summary>Nothing to open: every lookup uses its own connection.</summary>
  Public Sub OpenPersistentConnection()
  End Sub

  Public Sub ClosePersistentConnection()
  End Sub

  Public Function PriceIdByCompressionQuick(ByVal instrumentId As Integer, ByVal compression As enumCompression, ByVal interval As Integer, ByVal volumeType As Integer) As PriceRecord
   Return Find(instrumentId, CInt(compression), interval, volumeType)
  End Function

  Public Function PriceIdByCompressionID(ByVal instrumentId As Integer, ByVal compressionId As Integer, ByVal interval As Integer, ByVal volumeType As Integer,
                                         Optional ByVal usePersistentConnection As Boolean = False) As PriceRecord
   Return Find(instrumentId, compressionId, interval, volumeType)
  End Function

  Public Function GetPriceID(ByVal instrumentId As Integer, ByVal compressionId As Integer, ByVal interval As Integer, ByVal volumeType As Integer,
                             ByVal usePersistentConnection As Boolean) As Integer
   Return Find(instrumentId, compressionId, interval, volumeType).ID
  End Function

  ''' <summary>Creates the price variable and returns its ID.</summary>
  Public Function AddPriceQuick(ByVal instrumentId As Integer, ByVal symbol As String, ByVal compression As enumCompression, ByVal compressionName As String,
                                ByVal interval As Integer, ByVal volumeType As Integer) As Integer
   Return dspDatabase.Insert("INSERT INTO price_variables (instrument_id, symbol, compression, compression_name, interval, volume_type) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                             instrumentId, symbol, CInt(compression), compressionName, interval, volumeType)
  End Function

  Private Shared Function Find(ByVal instrumentId As Integer, ByVal compressionId As Integer, ByVal interval As Integer, ByVal volumeType As Integer) As PriceRecord
   Dim lcRecord As New PriceRecord
   Dim loValue As Object = dspDatabase.Scalar("SELECT price_id FROM price_variables WHERE instrument_id = @p0 AND compression = @p1 AND interval = @p2 AND volume_type = @p3 ORDER BY price_id LIMIT 1",
                                              instrumentId, compressionId, interval, volumeType)
   lcRecord.ID = If(loValue Is Nothing, 0, CInt(loValue))
   Return lcRecord
  End Function

 End Class

 ''' <summary>The bars of one price variable (table price_bars).</summary>
 Public Class PriceBar

  Private mPriceId As Integer

  Public Sub New()
  End Sub

  Public Sub New(ByVal priceId As Integer)
   mPriceId = priceId
  End Sub

  ''' <summary>The bars from startDate up to, not including, endDate, ascending by date, preceded by up to
  ''' barsBefore bars dated before startDate (warm-up); at most maxBars bars in all (-1: no limit).</summary>
  Public Function GetBarsForDateRange(ByVal startDate As Date, ByVal endDate As Date, ByVal maxBars As Integer, ByVal barsBefore As Integer) As PriceBarRecord()
   Const COLUMNS As String = "bar_date, open, high, low, close, volume, open_interest"
   Dim loTable As DataTable = dspDatabase.Query(
    "SELECT * FROM (SELECT " & COLUMNS & " FROM price_bars WHERE price_id = @p0 AND bar_date < @p1 ORDER BY bar_date DESC LIMIT @p3) " &
    "UNION ALL SELECT " & COLUMNS & " FROM price_bars WHERE price_id = @p0 AND bar_date >= @p1 AND bar_date < @p2 ORDER BY bar_date LIMIT @p4",
    mPriceId, startDate, endDate, Math.Max(0, barsBefore), maxBars)
   Dim laBars(loTable.Rows.Count - 1) As PriceBarRecord
   For i As Integer = 0 To loTable.Rows.Count - 1
    Dim loRow As DataRow = loTable.Rows(i)
    laBars(i).PriceDate = dspDatabase.ToDate(loRow("bar_date"))
    laBars(i).openPrice = CDbl(loRow("open"))
    laBars(i).highPrice = CDbl(loRow("high"))
    laBars(i).lowPrice = CDbl(loRow("low"))
    laBars(i).closePrice = CDbl(loRow("close"))
    laBars(i).vol = CDbl(loRow("volume"))
    laBars(i).openInterest = CDbl(loRow("open_interest"))
   Next
   Return laBars
  End Function

 End Class

 Public Class dspPriceManager

  ''' <summary>A database file to work on; empty keeps dspDatabase.FilePath.</summary>
  Public Sub New(ByVal databaseFile As String)
   If Not String.IsNullOrEmpty(databaseFile) Then dspDatabase.FilePath = databaseFile
  End Sub

  ''' <summary>Fills the days of the range that have no roll rate: one row per day at midnight, ascending,
  ''' each carrying the rates of the latest earlier day (0 when there is none).</summary>
  Public Sub executeRollRateRequest(ByVal request As RollRateRequest, ByVal startDate As Date, ByVal endDate As Date)
   Dim loKnown As New Dictionary(Of Date, DataRow)
   Dim ldLong, ldShort As Double
   Dim loPrior As DataTable = dspDatabase.Query("SELECT long_rate, short_rate FROM roll_rates WHERE instrument_id = @p0 AND rate_date < @p1 ORDER BY rate_date DESC LIMIT 1", request.rrID, startDate.Date)
   If loPrior.Rows.Count > 0 Then
    ldLong = CDbl(loPrior.Rows(0)("long_rate"))
    ldShort = CDbl(loPrior.Rows(0)("short_rate"))
   End If
   For Each loRow As DataRow In dspDatabase.Query("SELECT rate_date, long_rate, short_rate FROM roll_rates WHERE instrument_id = @p0 AND rate_date >= @p1 AND rate_date <= @p2", request.rrID, startDate.Date, endDate.Date).Rows
    loKnown(dspDatabase.ToDate(loRow("rate_date")).Date) = loRow
   Next

   Using loConn As SqliteConnection = dspDatabase.Open()
    Using loTrans As SqliteTransaction = loConn.BeginTransaction()
     Dim loCmd As SqliteCommand = loConn.CreateCommand()
     loCmd.Transaction = loTrans
     loCmd.CommandText = "INSERT OR IGNORE INTO roll_rates (instrument_id, rate_date, long_rate, short_rate) VALUES (@p0, @p1, @p2, @p3)"
     Dim ldDay As Date = startDate.Date
     While ldDay <= endDate.Date
      Dim loRow As DataRow = Nothing
      If loKnown.TryGetValue(ldDay, loRow) Then
       ldLong = CDbl(loRow("long_rate"))
       ldShort = CDbl(loRow("short_rate"))
      Else
       loCmd.Parameters.Clear()
       loCmd.Parameters.AddWithValue("@p0", request.rrID)
       loCmd.Parameters.AddWithValue("@p1", ldDay.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
       loCmd.Parameters.AddWithValue("@p2", ldLong)
       loCmd.Parameters.AddWithValue("@p3", ldShort)
       loCmd.ExecuteNonQuery()
      End If
      ldDay = ldDay.AddDays(1)
     End While
     loTrans.Commit()
    End Using
   End Using
  End Sub

 End Class

End Namespace
