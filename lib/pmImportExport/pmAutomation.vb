Imports System.Globalization
Imports System.Reflection
Imports System.Xml.Linq
Imports pmStruct.pmData

Namespace pmImportExport

 ''' <summary>
 ''' Saves the results of an automated test as XML in its folder, one file per automation ID:
 ''' Automation_{id}_Baseline.xml for the reference results, Automation_{id}.xml for a later run
 ''' to compare with it. Every public field and property of the records is written as an
 ''' attribute in invariant form (dates yyyy-MM-dd HH:mm:ss, numbers round-trip, enums as numbers),
 ''' so two files of the same portfolio compare line by line.
 ''' </summary>
 Public Class pmAutomation
  ''' <summary>
  ''' Folder for the XML files; SaveAutomation creates it if it is missing.
  ''' </summary>
  Private mFolder As String

  Public Sub New(folder As String)
   mFolder = folder
  End Sub

  Public Sub SaveAutomation(automationID As Integer, isBaseline As Boolean, name As String, description As String,
   initialCapital As Double, portfolioID As Integer, portfolioName As String, startDate As Date, dateRangeType As Integer,
   numberOfPeriods As Integer, endDate As Date, rankingParms As PortfolioParameterRecord(), mmParms As PortfolioParameterRecord(),
   strategyParms As PortfolioParameterRecord(), portfolioParms As PortfolioParameterRecord(), excludedSymbols As SystemGroupPriceRequest(),
   tradeResults As List(Of TradeResultRecord), periodResult As PeriodResult)

   ' The order of elements here is their order in the file, so reordering them breaks line-by-line
   ' comparison with files already saved. Nothing for a name or description becomes an empty
   ' attribute, while dates and doubles go through Text to stay culture-independent.
   Dim doc As New XElement("Automation",
    New XAttribute("ID", automationID), New XAttribute("Baseline", isBaseline),
    New XAttribute("Name", If(name, "")), New XAttribute("Description", If(description, "")),
    New XElement("Portfolio", New XAttribute("ID", portfolioID), New XAttribute("Name", If(portfolioName, "")),
     New XAttribute("InitialCapital", Text(initialCapital)), New XAttribute("StartDate", Text(startDate)),
     New XAttribute("DateRangeType", dateRangeType), New XAttribute("NumberOfPeriods", numberOfPeriods), New XAttribute("EndDate", Text(endDate))),
    List("RankingParameters", "Parameter", rankingParms), List("MoneyManagementParameters", "Parameter", mmParms),
    List("StrategyParameters", "Parameter", strategyParms), List("PortfolioParameters", "Parameter", portfolioParms),
    List("ExcludedSymbols", "Symbol", excludedSymbols), List("TradeResults", "TradeResult", tradeResults),
    Record("PeriodResult", periodResult))

   IO.Directory.CreateDirectory(mFolder)
   ' ID 7 gives Automation_7_Baseline.xml for a baseline and Automation_7.xml otherwise; an
   ' existing file of that name is replaced.
   doc.Save(IO.Path.Combine(mFolder, "Automation_" & automationID.ToString(CultureInfo.InvariantCulture) & If(isBaseline, "_Baseline", "") & ".xml"))
  End Sub

  ''' <summary>
  ''' A Nothing list still yields its empty element, so every file carries the same set of list
  ''' elements.
  ''' </summary>
  Private Shared Function List(listName As String, itemName As String, items As IEnumerable) As XElement
   Dim el As New XElement(listName)
   If items IsNot Nothing Then
    For Each item As Object In items
     el.Add(Record(itemName, item))
    Next
   End If
   Return el
  End Function

  ''' <summary>A record as an element: simple values as attributes, nested records as child elements.</summary>
  Private Shared Function Record(elementName As String, item As Object) As XElement
   Dim el As New XElement(elementName)
   ' A Nothing record yields an empty element, such as an empty PeriodResult, rather than being
   ' left out.
   If item Is Nothing Then Return el
   Dim members As New List(Of KeyValuePair(Of String, Object))
   ' Fields come before properties; within each group the order is the order reflection returns.
   For Each f As FieldInfo In item.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
    members.Add(New KeyValuePair(Of String, Object)(f.Name, f.GetValue(item)))
   Next
   For Each p As PropertyInfo In item.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
    If p.CanRead AndAlso p.GetIndexParameters().Length = 0 Then members.Add(New KeyValuePair(Of String, Object)(p.Name, p.GetValue(item)))
   Next
   For Each m As KeyValuePair(Of String, Object) In members
    ' Null members are left out entirely instead of written as empty attributes, so a Nothing
    ' string and an empty string differ in the output.
    If m.Value Is Nothing Then Continue For
    Dim t As Type = m.Value.GetType()
    ' Primitives, enums, strings, dates, time spans and decimals become attributes; any other
    ' value recurses into a child element named after the member, which lists its own public
    ' fields and properties.
    If t.IsPrimitive OrElse t.IsEnum OrElse TypeOf m.Value Is String OrElse TypeOf m.Value Is Date OrElse TypeOf m.Value Is TimeSpan OrElse TypeOf m.Value Is Decimal Then
     el.Add(New XAttribute(m.Key, Text(m.Value)))
    Else
     el.Add(Record(m.Key, m.Value))
    End If
   Next
   Return el
  End Function

  Private Shared Function Text(value As Object) As String
   ' Dates keep whole seconds only; doubles use round-trip format, so 0.1 is written as 0.1 and
   ' reads back as the same value; a time span of one day and two hours is written as 1.02:00:00.
   If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
   If TypeOf value Is Double Then Return CDbl(value).ToString("R", CultureInfo.InvariantCulture)
   If TypeOf value Is TimeSpan Then Return CType(value, TimeSpan).ToString("c", CultureInfo.InvariantCulture)
   ' Enums are written as their numbers, so renaming an enum member leaves the output unchanged.
   If TypeOf value Is [Enum] Then Return Convert.ToInt64(value).ToString(CultureInfo.InvariantCulture)
   ' Other values, Booleans and integers among them, use invariant conversion, so a Boolean is
   ' written as True or False.
   Return Convert.ToString(value, CultureInfo.InvariantCulture)
  End Function

 End Class

End Namespace
