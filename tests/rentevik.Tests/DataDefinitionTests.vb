Imports System.IO
Imports pmDataSetProviders
Imports pmStruct.pmData
Imports Xunit

Public Class DataDefinitionTests

 ''' <summary>
 ''' xUnit builds a new instance for each test, so each test points dspDatabase at its own file
 ''' under the temp folder. The tests insert rows and never clear them, so they rely on starting
 ''' from a file no other test has used.
 ''' </summary>
 Public Sub New()
  dspDatabase.FilePath = Path.Combine(Path.GetTempPath(), "dsp-def-" & Guid.NewGuid().ToString("N") & ".db")
 End Sub

 <Fact>
 Public Sub MissingRollRatesAreFilledOncePerDay()
  ' Only 2 March has a stored rate for instrument 7, so four of the five days from 1 to 5 March
  ' have no row.
  dspDatabase.Execute("INSERT INTO roll_rates (instrument_id, rate_date, long_rate, short_rate) VALUES (7, @p0, 0.5, -0.25)", New Date(2024, 3, 2))
  Dim loRequest As New RollRateRequest
  loRequest.rrID = 7
  Dim loFactors As New RollRateFactors(7)
  ' The range is expected to count as incomplete while only one of its five days has a row.
  Assert.False(loFactors.RollDataExistsForDateRange(7, New Date(2024, 3, 1), New Date(2024, 3, 5)))

  Dim loManager As New dspPriceManager(String.Empty)
  loManager.executeRollRateRequest(loRequest, New Date(2024, 3, 1), New Date(2024, 3, 5))
  ' The same request runs twice. The later check of exactly five records shows that the second run
  ' adds no second row for a day already filled.
  loManager.executeRollRateRequest(loRequest, New Date(2024, 3, 1), New Date(2024, 3, 5))

  Assert.True(loFactors.RollDataExistsForDateRange(7, New Date(2024, 3, 1), New Date(2024, 3, 5)))
  Dim laRates As RollRateRecord() = loFactors.GetRollRatesForDateRange(New Date(2024, 3, 1), New Date(2024, 3, 5))
  ' There is one record per calendar day, 1 to 5 March, in ascending date order.
  Assert.Equal(5, laRates.Length)
  For i As Integer = 0 To 4
   Assert.Equal(New Date(2024, 3, 1 + i), laRates(i).RateDate)
  Next
  ' The 1 March record comes before the only stored rate and is expected at 0. The 5 March record
  ' is expected to carry the 2 March rates (0.5 and -0.25) forward.
  Assert.Equal(0.0, laRates(0).LongRate)
  Assert.Equal(0.5, laRates(4).LongRate)
  Assert.Equal(-0.25, laRates(4).ShortRate)
 End Sub

 <Fact>
 Public Sub PriceVariableIsCreatedOnDemandAndFoundAgain()
  Dim loPrices As New dspPrice(True, 400, 250)
  ' Before anything is added, the lookup for instrument 3 with minute compression and 5 gives ID
  ' 0, which stands for no match here.
  Assert.Equal(0, loPrices.PriceIdByCompressionQuick(3, enumCompression.Minute, 5, 1).ID)

  Dim lnId As Integer = loPrices.AddPriceQuick(3, "ABC", enumCompression.Minute, "Minutes", 5, 1)

  Assert.True(lnId > 0)
  Assert.Equal(lnId, loPrices.PriceIdByCompressionQuick(3, enumCompression.Minute, 5, 1).ID)
  ' Passing the compression as its integer value finds the same row.
  Assert.Equal(lnId, loPrices.GetPriceID(3, CInt(enumCompression.Minute), 5, 1, True))
  ' With 15 in place of 5, the lookup matches no row and gives 0.
  Assert.Equal(0, loPrices.PriceIdByCompressionQuick(3, enumCompression.Minute, 15, 1).ID)
 End Sub

 <Fact>
 Public Sub ExchangeRateSymbolsGiveInverseMarkAndSource()
  ' The JPY to EUR row has two legs, USDJPY and EURUSD, both from source 3 and both marked
  ' inverse. The EUR to USD row has one leg that is not inverse.
  Dim lnId As Integer = dspDatabase.Insert("INSERT INTO exchange_rates (from_currency, to_currency, symbol1, source1, inverse1, symbol2, source2, inverse2) VALUES ('JPY', 'EUR', 'USDJPY', 3, 1, 'EURUSD', 3, 1)")
  dspDatabase.Execute("INSERT INTO exchange_rates (from_currency, to_currency, symbol1, source1, inverse1) VALUES ('EUR', 'USD', 'EURUSD', 2, 0)")
  Dim loCurrency As New dspCurrency

  Assert.Equal(lnId, loCurrency.GetExchangeRateID("JPY", "EUR"))
  ' Each leg is expected as its symbol and source joined by a comma, with "!" in front when its
  ' inverse flag is 1: ('USDJPY', 3, 1) gives "!USDJPY,3".
  Assert.Equal(New String() {"!USDJPY,3", "!EURUSD,3"}, loCurrency.ExchangeRateSymbols("JPY", "EUR", True))
  ' A row with no second leg gives an empty second entry.
  Assert.Equal(New String() {"EURUSD,2", ""}, loCurrency.ExchangeRateSymbols("EUR", "USD", True))
  ' No row exists for USD to CHF, so the lookup is expected to throw rather than return an ID.
  Assert.ThrowsAny(Of Exception)(Function() loCurrency.GetExchangeRateID("USD", "CHF"))
 End Sub

 <Fact>
 Public Sub EffectiveExchangeRateIsTheLatestAtOrBeforeTheDate()
  For Each lcRow In {New With {.Day = 1, .Win = 1.1, .Loss = 1.2}, New With {.Day = 4, .Win = 1.3, .Loss = 1.4}}
   dspDatabase.Execute("INSERT INTO exchange_rate_values (exchange_rate_id, is_daily, rate_date, winning_rate, losing_rate) VALUES (1, 1, @p0, @p1, @p2)", New Date(2024, 5, lcRow.Day), lcRow.Win, lcRow.Loss)
  Next
  Dim loCurrency As New dspCurrency
  ' The window starts on 2 May, after the 1 May row. The 1.1 expected on 3 May shows that the
  ' latest rate before the window is loaded too.
  loCurrency.InitializeExchangeRate(1, True, New Date(2024, 5, 2), New Date(2024, 5, 6))

  ' 15:00 on 3 May lies between the two rows, so the 1 May rate applies.
  loCurrency.GetEffectiveRatesForDate(New Date(2024, 5, 3, 15, 0, 0))
  Assert.Equal(1.1, loCurrency.WinningExchangeRate)
  ' On 5 May the latest row at or before the date is the one of 4 May, which gives both 1.3 and
  ' 1.4.
  loCurrency.GetEffectiveRatesForDate(New Date(2024, 5, 5))
  Assert.Equal(1.3, loCurrency.WinningExchangeRate)
  Assert.Equal(1.4, loCurrency.LosingExchangeRate)
 End Sub

 <Fact>
 Public Sub BarsForDateRangeAreAscendingWithWarmUpAndExclusiveEnd()
  For lnDay As Integer = 1 To 6
   ' Price 9 has one bar for each day from 1 to 6 January, with every price equal to the day
   ' number, so a close tells which bar it came from.
   dspDatabase.Execute("INSERT INTO price_bars (price_id, bar_date, open, high, low, close, volume, open_interest) VALUES (9, @p0, @p1, @p1, @p1, @p1, 0, 0)", New Date(2024, 1, lnDay), CDbl(lnDay))
  Next

  ' With 0 as the last argument, the range 3 to 5 January gives closes 3 and 4: the start day is
  ' included and the end day is not.
  Dim laBars As PriceBarRecord() = New PriceBar(9).GetBarsForDateRange(New Date(2024, 1, 3), New Date(2024, 1, 5), -1, 0)
  Assert.Equal(New Double() {3, 4}, laBars.Select(Function(b) b.closePrice).ToArray())

  ' With 2 as the last argument, the two bars before the start (days 1 and 2) are added. The end
  ' on 6 January is excluded, so the result is 1 to 5 in ascending order.
  laBars = New PriceBar(9).GetBarsForDateRange(New Date(2024, 1, 3), New Date(2024, 1, 6), -1, 2)
  Assert.Equal(New Double() {1, 2, 3, 4, 5}, laBars.Select(Function(b) b.closePrice).ToArray())
 End Sub

End Class
