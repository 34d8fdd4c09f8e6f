Imports System.Globalization

Namespace pmImportExport

 Public Class pmTradeExporter

  ''' <summary>Writes (replaces) the position list: one line "SYMBOL,quantity" per symbol, in the order given.</summary>
  Public Sub SavePositionList(fileName As String, positions As Dictionary(Of String, Integer))
   IO.File.WriteAllLines(fileName, positions.Select(Function(p) p.Key & "," & p.Value.ToString(CultureInfo.InvariantCulture)))
  End Sub

 End Class

End Namespace
