Imports System.Globalization

Namespace pmReports

 ''' <summary>
 ''' Formats report values: money with the currency culture, numbers, percents, dates and times
 ''' with the user culture, and the stored ("invariant") values with the US culture. A value that
 ''' is NaN or infinite gives the not-available text the caller passes.
 ''' </summary>
 Public Class ReportFormatter
  Private mCurrency As CultureInfo
  Private mUser As CultureInfo
  Private mUS As CultureInfo

  Public Sub New(currencyCulture As CultureInfo, userCulture As CultureInfo, usCulture As CultureInfo)
   mCurrency = currencyCulture
   mUser = userCulture
   mUS = usCulture
  End Sub

  Private Shared Function IsMissing(value As Double) As Boolean
   Return Double.IsNaN(value) OrElse Double.IsInfinity(value)
  End Function

  ''' <summary>A number with the user culture's separators and the given count of decimals.</summary>
  Public Function Format(value As Double, Optional decimals As Integer = 0, Optional notAvailable As String = "") As String
   If IsMissing(value) Then Return notAvailable
   Return value.ToString("N" & decimals.ToString(CultureInfo.InvariantCulture), mUser)
  End Function

  ''' <summary>The user culture's short date, with the time when it is not midnight.</summary>
  Public Function Format(value As Date, Optional notAvailable As String = "") As String
   If value = Date.MinValue Then Return notAvailable
   Return value.ToString(If(value.TimeOfDay = TimeSpan.Zero, "d", "g"), mUser)
  End Function

  Public Function Format(value As TimeSpan) As String
   Return value.ToString("g", mUser)
  End Function

  Public Function FormatCurrency(value As Double, Optional notAvailable As String = "") As String
   If IsMissing(value) Then Return notAvailable
   Return value.ToString("C", mCurrency)
  End Function

  ''' <summary>A fraction shown as a percent: 0.125 gives 12.50 %.</summary>
  Public Function FormatPercentage(value As Double, Optional notAvailable As String = "") As String
   If IsMissing(value) Then Return notAvailable
   Return value.ToString("P2", mUser)
  End Function

  ''' <summary>The stored form of a value, read back the same way on any machine: US culture, enums as numbers.</summary>
  Public Function FormatInvariant(value As Object, Optional notAvailable As String = "") As String
   If value Is Nothing Then Return notAvailable
   If TypeOf value Is Double AndAlso IsMissing(CDbl(value)) Then Return notAvailable
   If TypeOf value Is [Enum] Then value = Convert.ToInt64(value)
   Return Convert.ToString(value, mUS)
  End Function

  ''' <summary>
  ''' A price in the instrument's currency (ISO code), with displayType decimals; 0 keeps the
  ''' currency's usual decimals. The culture is the first one using that currency, the currency
  ''' culture when none does.
  ''' </summary>
  Public Function GetFormattedPrice(currencyCode As String, displayType As Integer, price As Double) As String
   Dim culture As CultureInfo = mCurrency
   For Each c As CultureInfo In {mUser, mCurrency, mUS}.Concat(CultureInfo.GetCultures(CultureTypes.SpecificCultures))
    If Not c.IsNeutralCulture AndAlso c.LCID <> CultureInfo.InvariantCulture.LCID AndAlso
     String.Equals(New RegionInfo(c.Name).ISOCurrencySymbol, currencyCode, StringComparison.OrdinalIgnoreCase) Then
     culture = c
     Exit For
    End If
   Next
   Return price.ToString(If(displayType > 0, "C" & displayType.ToString(CultureInfo.InvariantCulture), "C"), culture)
  End Function

 End Class

End Namespace
