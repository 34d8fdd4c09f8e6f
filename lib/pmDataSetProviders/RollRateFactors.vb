Imports System.Data
Imports pmDataSetProviders

Namespace pmStruct.pmData

 ''' <summary>The daily roll rates of one currency instrument (table roll_rates).</summary>
 Public Class RollRateFactors

  Private mInstrumentId As Integer

  Public Sub New(ByVal instrumentId As Integer)
   mInstrumentId = instrumentId
  End Sub

  ''' <summary>True when every day of the range has a roll rate.</summary>
  Public Function RollDataExistsForDateRange(ByVal instrumentId As Integer, ByVal startDate As Date, ByVal endDate As Date) As Boolean
   Dim lnDays As Long = CLng((endDate.Date - startDate.Date).TotalDays) + 1
   Dim lnFound As Long = CLng(dspDatabase.Scalar("SELECT COUNT(*) FROM roll_rates WHERE instrument_id = @p0 AND rate_date >= @p1 AND rate_date <= @p2", instrumentId, startDate.Date, endDate.Date))
   Return lnFound >= lnDays
  End Function

  ''' <summary>The roll rates of the range's days, ascending; Nothing when there are none.</summary>
  Public Function GetRollRatesForDateRange(ByVal startDate As Date, ByVal endDate As Date) As RollRateRecord()
   Dim loTable As DataTable = dspDatabase.Query("SELECT rate_date, long_rate, short_rate FROM roll_rates WHERE instrument_id = @p0 AND rate_date >= @p1 AND rate_date <= @p2 ORDER BY rate_date",
                                                mInstrumentId, startDate.Date, endDate.Date)
   If loTable.Rows.Count = 0 Then Return Nothing
   Dim laRates(loTable.Rows.Count - 1) As RollRateRecord
   For i As Integer = 0 To laRates.Length - 1
    laRates(i).RateDate = dspDatabase.ToDate(loTable.Rows(i)("rate_date"))
    laRates(i).LongRate = CDbl(loTable.Rows(i)("long_rate"))
    laRates(i).ShortRate = CDbl(loTable.Rows(i)("short_rate"))
   Next
   Return laRates
  End Function

 End Class

End Namespace
