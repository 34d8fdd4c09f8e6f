Imports System.IO
Imports System.Reflection
Imports pmStruct.pmData

Namespace pmDataSetProviders

 ''' <summary>Appends trades to a trade stream file and, when given, their offsets (Int64) to its index file.</summary>
 Public Class dspTradesWriter
  Implements IDisposable

  Private mData As BinaryWriter
  Private mIndex As BinaryWriter

  Friend Sub New(ByVal dataFile As String, ByVal indexFile As String)
   Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(dataFile)))
   mData = New BinaryWriter(New FileStream(dataFile, FileMode.Append, FileAccess.Write))
   If indexFile IsNot Nothing Then mIndex = New BinaryWriter(New FileStream(indexFile, FileMode.Append, FileAccess.Write))
  End Sub

  ''' <summary>Appends the trade; indexed makes it reachable by number (LoadTrade(index)).</summary>
  Public Sub SaveTrade(ByVal trade As TradeRecord, ByVal indexed As Boolean)
   If indexed AndAlso mIndex IsNot Nothing Then mIndex.Write(mData.BaseStream.Position)
   TradeStream.Write(mData, trade)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
   mData?.Dispose()
   mIndex?.Dispose()
   mData = Nothing
   mIndex = Nothing
  End Sub

 End Class

 ''' <summary>Reads a trade stream back in the order written. A stream that was never written holds no trades.</summary>
 Public Class dspTradesReader
  Implements IDisposable

  Private mData As BinaryReader
  Private mIndexFile As String

  Friend Sub New(ByVal dataFile As String, ByVal indexFile As String)
   If File.Exists(dataFile) Then mData = New BinaryReader(File.OpenRead(dataFile))
   mIndexFile = indexFile
  End Sub

  ''' <summary>The next trade, or with index >= 0 the trade of that number (0-based; reading then goes on
  ''' after it). Throws EndOfStreamException past the last trade.</summary>
  Public Function LoadTrade(Optional ByVal index As Integer = -1) As TradeRecord
   If mData IsNot Nothing AndAlso index >= 0 Then
    Using loIndex As New BinaryReader(File.OpenRead(mIndexFile))
     If (CLng(index) + 1) * 8 > loIndex.BaseStream.Length Then Throw New EndOfStreamException("No trade " & index & " in the stream.")
     loIndex.BaseStream.Position = CLng(index) * 8
     mData.BaseStream.Position = loIndex.ReadInt64()
    End Using
   End If
   If mData Is Nothing OrElse mData.BaseStream.Position >= mData.BaseStream.Length Then Throw New EndOfStreamException("No more trades in the stream.")
   Return TradeStream.Read(mData)
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
   mData?.Dispose()
   mData = Nothing
  End Sub

 End Class

 ''' <summary>A TradeRecord as binary: its fields in declaration order (strings, dates as ToBinary, time
 ''' spans as ticks, Booleans, Doubles, integers and enums as Int64).</summary>
 Friend NotInheritable Class TradeStream

  Private Shared ReadOnly mFields As FieldInfo() = GetType(TradeRecord).GetFields(BindingFlags.Public Or BindingFlags.Instance).OrderBy(Function(f) f.MetadataToken).ToArray()

  Friend Shared Sub Write(ByVal writer As BinaryWriter, ByVal trade As TradeRecord)
   Dim loBoxed As Object = trade
   For Each loField As FieldInfo In mFields
    Dim loValue As Object = loField.GetValue(loBoxed)
    Select Case loField.FieldType
     Case GetType(String) : writer.Write(If(CStr(loValue), String.Empty))
     Case GetType(Date) : writer.Write(CDate(loValue).ToBinary())
     Case GetType(TimeSpan) : writer.Write(CType(loValue, TimeSpan).Ticks)
     Case GetType(Boolean) : writer.Write(CBool(loValue))
     Case GetType(Double) : writer.Write(CDbl(loValue))
     Case Else : writer.Write(Convert.ToInt64(loValue))
    End Select
   Next
  End Sub

  Friend Shared Function Read(ByVal reader As BinaryReader) As TradeRecord
   ' Typed ValueType so VB passes the one boxed copy to SetValue (an Object variable would be copied).
   Dim loBoxed As ValueType = New TradeRecord
   For Each loField As FieldInfo In mFields
    Dim loValue As Object
    Select Case loField.FieldType
     Case GetType(String) : loValue = reader.ReadString()
     Case GetType(Date) : loValue = Date.FromBinary(reader.ReadInt64())
     Case GetType(TimeSpan) : loValue = New TimeSpan(reader.ReadInt64())
     Case GetType(Boolean) : loValue = reader.ReadBoolean()
     Case GetType(Double) : loValue = reader.ReadDouble()
     Case Else
      Dim lnValue As Long = reader.ReadInt64()
      loValue = If(loField.FieldType.IsEnum, [Enum].ToObject(loField.FieldType, lnValue), Convert.ChangeType(lnValue, loField.FieldType))
    End Select
    loField.SetValue(loBoxed, loValue)
   Next
   Return CType(loBoxed, TradeRecord)
  End Function

 End Class

End Namespace
