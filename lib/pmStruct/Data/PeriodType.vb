Namespace pmStruct.Data

 ''' <summary>The period a Sharpe ratio is measured over (portfolio setting).</summary>
 Public NotInheritable Class PeriodType

  Public Enum DateRangeTypes
   Days = 0
  End Enum

  ''' <summary>
  ''' The constructor is private, so these four are the only instances. Their numbers, 1 to 4, are
  ''' what AsNumeric returns and what FromString accepts.
  ''' </summary>
  Public Shared ReadOnly Daily As New PeriodType(1, "Daily")
  Public Shared ReadOnly Weekly As New PeriodType(2, "Weekly")
  Public Shared ReadOnly Monthly As New PeriodType(3, "Monthly")
  Public Shared ReadOnly Annual As New PeriodType(4, "Annual")

  Private ReadOnly mNumber As Integer
  Private ReadOnly mName As String

  Private Sub New(number As Integer, name As String)
   mNumber = number
   mName = name
  End Sub

  ''' <summary>Accepts the name (Daily, Weekly, Monthly, Annual; case ignored) or its number (AsNumeric).</summary>
  Public Shared Function FromString(value As String) As PeriodType
   ' The input is trimmed and names compare case-insensitively, so " weekly " gives Weekly and "3"
   ' gives Monthly. Numbers compare as text, so "03" throws, and Nothing also ends in the
   ' exception.
   Dim s As String = If(value, "").Trim()
   For Each p As PeriodType In {Daily, Weekly, Monthly, Annual}
    If String.Equals(s, p.mName, StringComparison.OrdinalIgnoreCase) OrElse s = p.mNumber.ToString(Globalization.CultureInfo.InvariantCulture) Then Return p
   Next
   Throw New ArgumentException("Unknown period type: " & value)
  End Function

  Public Function AsNumeric() As Integer
   Return mNumber
  End Function

  Public ReadOnly Property ToLocalizedString As String
   Get
    Return mName
   End Get
  End Property

  Public Overrides Function ToString() As String
   Return mName
  End Function

  Public Shared Operator =(a As PeriodType, b As PeriodType) As Boolean
   ' Two Nothing references are equal and Nothing never equals an instance; otherwise only the
   ' number decides.
   If a Is Nothing OrElse b Is Nothing Then Return a Is b
   Return a.mNumber = b.mNumber
  End Operator

  Public Shared Operator <>(a As PeriodType, b As PeriodType) As Boolean
   Return Not a = b
  End Operator

  Public Overrides Function Equals(obj As Object) As Boolean
   ' TryCast gives Nothing for any other type, so comparing with a non-PeriodType returns False.
   Return Me = TryCast(obj, PeriodType)
  End Function

  ''' <summary>
  ''' Equality also compares only the number, so equal values hash alike.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
   Return mNumber
  End Function

 End Class

End Namespace
