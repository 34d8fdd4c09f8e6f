Imports System.Data
Imports System.Globalization
Imports System.IO

Namespace pmDataSetProviders

 ''' <summary>Currency conversion: the legs of each pair (table exchange_rates) and the effective rates per
 ''' date (table exchange_rate_values, filled by dspExecution.PrepareExchangeRates).</summary>
 Public Class dspCurrency

  Private mRateId As Integer
  Private mDaily As Boolean
  Private mDates As Date() = New Date() {}
  Private mWinningRates As Double() = New Double() {}
  Private mLosingRates As Double() = New Double() {}
  Private mWinning As Double = 1
  Private mLosing As Double = 1

  ''' <summary>The ID of the conversion from one currency to another; throws when none is defined.</summary>
  Public Function GetExchangeRateID(ByVal fromCurrency As String, ByVal toCurrency As String) As Integer
   Dim loValue As Object = dspDatabase.Scalar("SELECT exchange_rate_id FROM exchange_rates WHERE from_currency = @p0 AND to_currency = @p1", fromCurrency, toCurrency)
   If loValue Is Nothing Then Throw New Exception(String.Format("No exchange rate is defined from {0} to {1}.", fromCurrency, toCurrency))
   Return CInt(loValue)
  End Function

  ''' <summary>The two conversion legs as "[!]SYMBOL,source" ("!" = use the inverse price; without the
  ''' ",source" part when withSource is False); the second is empty for a one-leg conversion.
  ''' Nothing when the pair is not defined.</summary>
  Public Function ExchangeRateSymbols(ByVal fromCurrency As String, ByVal toCurrency As String, ByVal withSource As Boolean) As String()
   Dim loTable As DataTable = dspDatabase.Query("SELECT symbol1, source1, inverse1, symbol2, source2, inverse2 FROM exchange_rates WHERE from_currency = @p0 AND to_currency = @p1", fromCurrency, toCurrency)
   If loTable.Rows.Count = 0 Then Return Nothing
   Dim loRow As DataRow = loTable.Rows(0)
   Return New String() {Leg(loRow("symbol1"), loRow("source1"), loRow("inverse1"), withSource), Leg(loRow("symbol2"), loRow("source2"), loRow("inverse2"), withSource)}
  End Function

  Private Shared Function Leg(ByVal symbol As Object, ByVal source As Object, ByVal inverse As Object, ByVal withSource As Boolean) As String
   If IsDBNull(symbol) OrElse CStr(symbol) = String.Empty Then Return String.Empty
   Dim lsLeg As String = If(CLng(inverse) <> 0, "!", String.Empty) & CStr(symbol)
   If withSource Then lsLeg &= "," & If(IsDBNull(source), "0", CStr(source))
   Return lsLeg
  End Function

  ''' <summary>Loads the daily or intraday rates of the range, with the last rate before it.</summary>
  Public Sub InitializeExchangeRate(ByVal exchangeRateId As Integer, ByVal isDailyRate As Boolean, ByVal startDate As Date, ByVal endDate As Date)
   mRateId = exchangeRateId
   mDaily = isDailyRate
   Dim loTable As DataTable = dspDatabase.Query(
    "SELECT rate_date, winning_rate, losing_rate FROM exchange_rate_values WHERE exchange_rate_id = @p0 AND is_daily = @p1 AND rate_date < @p3 AND rate_date >= " &
    "COALESCE((SELECT MAX(rate_date) FROM exchange_rate_values WHERE exchange_rate_id = @p0 AND is_daily = @p1 AND rate_date <= @p2), @p2) ORDER BY rate_date",
    exchangeRateId, isDailyRate, startDate, endDate.Date.AddDays(1))
   ReDim mDates(loTable.Rows.Count - 1)
   ReDim mWinningRates(loTable.Rows.Count - 1)
   ReDim mLosingRates(loTable.Rows.Count - 1)
   For i As Integer = 0 To loTable.Rows.Count - 1
    mDates(i) = dspDatabase.ToDate(loTable.Rows(i)("rate_date"))
    mWinningRates(i) = CDbl(loTable.Rows(i)("winning_rate"))
    mLosingRates(i) = CDbl(loTable.Rows(i)("losing_rate"))
   Next
  End Sub

  ''' <summary>Makes the latest loaded rates at or before the date effective (the first ones before
  ''' the first date; 1 when none are loaded).</summary>
  Public Sub GetEffectiveRatesForDate(ByVal rateDate As Date)
   If mDates.Length = 0 Then
    mWinning = 1
    mLosing = 1
    Return
   End If
   Dim n As Integer = Array.BinarySearch(mDates, rateDate)
   If n < 0 Then n = Math.Max(0, (Not n) - 1)
   mWinning = mWinningRates(n)
   mLosing = mLosingRates(n)
  End Sub

  Public ReadOnly Property WinningExchangeRate As Double
   Get
    Return mWinning
   End Get
  End Property

  Public ReadOnly Property LosingExchangeRate As Double
   Get
    Return mLosing
   End Get
  End Property

  ''' <summary>Writes the loaded rates to ExchangeRate_{id}_{Daily|Intraday}.log in the log folder.</summary>
  Public Sub LogExchangeRates()
   Dim loLines As New List(Of String)
   For i As Integer = 0 To mDates.Length - 1
    loLines.Add(String.Format(CultureInfo.InvariantCulture, "{0:yyyy-MM-dd HH:mm:ss}{1}{2}{1}{3}", mDates(i), vbTab, mWinningRates(i), mLosingRates(i)))
   Next
   File.WriteAllLines(Path.Combine(dspDirectoryMapper.Instance().LogDir, String.Format("ExchangeRate_{0}_{1}.log", mRateId, If(mDaily, "Daily", "Intraday"))), loLines)
  End Sub

 End Class

End Namespace
