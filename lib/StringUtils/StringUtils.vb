Namespace PortfolioMaestro

 Public Class StringUtils

  ''' <summary>The number with its English ordinal suffix: 1st, 2nd, 3rd, 4th, 11th, 12th, 13th, 21st, 111th.</summary>
  Public Shared Function Ordinal(n As Integer) As String
   Dim suffix As String = "th"
   Dim lastTwo As Integer = Math.Abs(n) Mod 100
   If lastTwo < 11 OrElse lastTwo > 13 Then
    Select Case lastTwo Mod 10
     Case 1 : suffix = "st"
     Case 2 : suffix = "nd"
     Case 3 : suffix = "rd"
    End Select
   End If
   Return n.ToString(Globalization.CultureInfo.InvariantCulture) & suffix
  End Function

 End Class

End Namespace
