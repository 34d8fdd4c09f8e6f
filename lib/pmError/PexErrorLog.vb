Imports System.IO

Namespace pmError

 ''' <summary>
 ''' Appends lines to log files in the log folder (dspDirectoryMapper.LogDir). A bare file name lands
 ''' in that folder, a rooted path is used as given. Logging never throws: IO errors are swallowed.
 ''' </summary>
 Public NotInheritable Class PexErrorLog

  Private Const ERROR_LOG As String = "pmError.log"
  Private Const BACKTEST_LOG As String = "Backtest.log"
  Private Const WALKFORWARD_LOG As String = "WalkForward.log"
  Private Shared ReadOnly mLock As New Object

  Public Shared Sub Write(ex As Exception, Optional fileName As String = Nothing)
   If ex IsNot Nothing Then Write(ex.ToString, fileName)
  End Sub

  Public Shared Sub Write(text As String, Optional fileName As String = Nothing)
   AppendLine(Nothing, fileName, ERROR_LOG, Stamped(text))
  End Sub

  ''' <summary>Writes the arguments, joined without separators, as one time-stamped line.</summary>
  Public Shared Sub WriteArgs(ParamArray args As Object())
   Write(String.Concat(args))
  End Sub

  ''' <summary>Writes the fields as one tab-separated line, without a time stamp.</summary>
  Public Shared Sub WriteTabbedData(data As List(Of String), fileName As String)
   If data IsNot Nothing Then AppendLine(Nothing, fileName, ERROR_LOG, String.Join(vbTab, data))
  End Sub

  Public Shared Sub WriteWithoutTimestamp(text As String, fileName As String)
   AppendLine(Nothing, fileName, ERROR_LOG, text)
  End Sub

  ''' <summary>Writes to the walk-forward log when enabled is True.</summary>
  Public Shared Sub WriteWFLog(text As String, enabled As Boolean, Optional fileName As String = Nothing)
   If enabled Then AppendLine(Nothing, fileName, WALKFORWARD_LOG, Stamped(text))
  End Sub

  Public Shared Sub WriteBTLog(text As String, Optional fileName As String = Nothing)
   AppendLine(Nothing, fileName, BACKTEST_LOG, Stamped(text))
  End Sub

  ''' <summary>Empties a log file; folder Nothing means the log folder.</summary>
  Public Shared Sub ClearLog(folder As String, fileName As String)
   Clear(folder, fileName, ERROR_LOG)
  End Sub

  Public Shared Sub ClearBTLog(Optional folder As String = Nothing, Optional fileName As String = Nothing)
   Clear(folder, fileName, BACKTEST_LOG)
  End Sub

  Public Shared Sub ClearWFLog()
   Clear(Nothing, Nothing, WALKFORWARD_LOG)
  End Sub

  Private Shared Function Stamped(text As String) As String
   Return Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & vbTab & text
  End Function

  Private Shared Function LogPath(folder As String, fileName As String, defaultName As String) As String
   If String.IsNullOrEmpty(folder) Then folder = pmDataSetProviders.dspDirectoryMapper.Instance().LogDir
   Dim lsPath As String = Path.Combine(folder, If(String.IsNullOrEmpty(fileName), defaultName, fileName))
   Directory.CreateDirectory(Path.GetDirectoryName(lsPath))
   Return lsPath
  End Function

  Private Shared Sub AppendLine(folder As String, fileName As String, defaultName As String, line As String)
   Try
    SyncLock mLock
     File.AppendAllText(LogPath(folder, fileName, defaultName), line & Environment.NewLine)
    End SyncLock
   Catch ex As Exception
    ' logging must never break the caller
   End Try
  End Sub

  Private Shared Sub Clear(folder As String, fileName As String, defaultName As String)
   Try
    SyncLock mLock
     File.WriteAllText(LogPath(folder, fileName, defaultName), String.Empty)
    End SyncLock
   Catch ex As Exception
    ' logging must never break the caller
   End Try
  End Sub

 End Class

End Namespace
