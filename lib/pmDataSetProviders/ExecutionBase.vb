Imports System.Data
Imports System.Globalization
Imports System.IO
Imports pmStruct.pmData

Namespace pmDataSetProviders

 ''' <summary>What executions and analyses share: their files and the naming helpers.</summary>
 Public Class dspBase

  ''' <summary>The compression's name, e.g. "Daily" or "Minute".</summary>
  Public Shared Function GetCompressionFromID(ByVal compression As enumCompressionTypes) As String
   Return compression.ToString()
  End Function

  ''' <summary>A bar interval as text: "5 Minutes" style for minute and second bars, else the compression name.</summary>
  Public Shared Function PriceInterval(ByVal compression As Integer, ByVal minutes As Integer) As String
   Select Case CType(compression, enumCompressionTypes)
    Case enumCompressionTypes.Minute
     Return minutes.ToString() & pmResources.Properties.Resources.GENERIC_UNITS_MINUTES
    Case enumCompressionTypes.Second
     Return minutes.ToString() & pmResources.Properties.Resources.GENERIC_UNITS_SECONDS
   End Select
   Return GetCompressionFromID(CType(compression, enumCompressionTypes))
  End Function

  ''' <summary>The culture a currency format names (a culture name such as "en-US"); the current culture when empty.</summary>
  Public Shared Function GetCurrencyCultureInfo(ByVal currencyFormat As String) As CultureInfo
   If String.IsNullOrEmpty(currencyFormat) Then Return CultureInfo.CurrentCulture
   Return CultureInfo.GetCultureInfo(currencyFormat)
  End Function

  ''' <summary>The folder (with a trailing separator) holding an execution's result files: trade streams, position files.</summary>
  Public Shared ReadOnly Property ResultsExternalFilesPath(ByVal executionId As Integer) As String
   Get
    Return Path.Combine(dspDirectoryMapper.Instance().DatabaseResultsPDataDir, "Exec_" & executionId) & Path.DirectorySeparatorChar
   End Get
  End Property

  ''' <summary>The chart files folder of an execution / analysis relative to the charts root, with a trailing
  ''' separator ("" for -1, -1).</summary>
  Public Shared Function getChartFileDirName(ByVal executionId As Integer, ByVal analysisId As Integer) As String
   Dim lsDir As String = String.Empty
   If executionId >= 0 Then lsDir &= "Exec_" & executionId & Path.DirectorySeparatorChar
   If analysisId >= 0 Then lsDir &= "Analysis_" & analysisId & Path.DirectorySeparatorChar
   Return lsDir
  End Function

  ''' <summary>The absolute chart files folder (created), with a trailing separator; the charts root for -1, -1.</summary>
  Public Shared Function getExternalChartFilesPath(ByVal executionId As Integer, ByVal analysisId As Integer) As String
   Dim lsDir As String = Path.Combine(dspDirectoryMapper.Instance().DatabaseResultsPDataDir, "Charts") & Path.DirectorySeparatorChar & getChartFileDirName(executionId, analysisId)
   Directory.CreateDirectory(lsDir)
   Return lsDir
  End Function

  ''' <summary>Removes results left under this execution ID (analyses and their result files), e.g. by an
  ''' earlier execution whose ID the database reuses.</summary>
  Public Sub ClearPreviousResultsDB(ByVal executionId As Integer)
   For Each loRow As DataRow In dspDatabase.Query("SELECT analysis_id FROM analyses WHERE execution_id = @p0", executionId).Rows
    DeleteAnalysisRows(CInt(loRow("analysis_id")))
   Next
   DeleteFolder(ResultsExternalFilesPath(executionId))
  End Sub

  Friend Shared Sub DeleteAnalysisRows(ByVal analysisId As Integer)
   For Each lsTable As String In {"analysis_info", "analysis_tables", "analysis_series", "analyses"}
    dspDatabase.Execute("DELETE FROM " & lsTable & " WHERE analysis_id = @p0", analysisId)
   Next
  End Sub

  Friend Shared Sub DeleteFolder(ByVal folder As String)
   If Directory.Exists(folder) Then Directory.Delete(folder, True)
  End Sub

  ''' <summary>Runs one statement for each row of arguments in one transaction.</summary>
  Friend Shared Sub ExecuteMany(ByVal sql As String, ByVal rows As IEnumerable(Of Object()))
   Using loConn As Microsoft.Data.Sqlite.SqliteConnection = dspDatabase.Open()
    Using loTrans As Microsoft.Data.Sqlite.SqliteTransaction = loConn.BeginTransaction()
     For Each laArgs As Object() In rows
      Using loCmd As Microsoft.Data.Sqlite.SqliteCommand = loConn.CreateCommand()
       loCmd.CommandText = sql
       loCmd.Transaction = loTrans
       For i As Integer = 0 To laArgs.Length - 1
        Dim loValue As Object = laArgs(i)
        If TypeOf loValue Is Date Then loValue = CDate(loValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf loValue Is Boolean Then loValue = If(CBool(loValue), 1, 0)
        loCmd.Parameters.AddWithValue("@p" & i, If(loValue, DBNull.Value))
       Next
       loCmd.ExecuteNonQuery()
      End Using
     Next
     loTrans.Commit()
    End Using
   End Using
  End Sub

 End Class

 Public Class dspConverter

  ''' <summary>Whole days since 1 January of year 1.</summary>
  Public Shared Function ConvertDateToDays(ByVal value As Date) As Integer
   Return CInt(value.Ticks \ TimeSpan.TicksPerDay)
  End Function

 End Class

 ''' <summary>Trading sessions. Session names come with the price variables (price_variables.session_template).</summary>
 Public Class dspSession
 End Class

 ''' <summary>A backtest stopped by the engine, with the reason as message.</summary>
 Public Class BacktestExecutionException
  Inherits Exception

  Public Sub New()
  End Sub

  Public Sub New(ByVal message As String)
   MyBase.New(message)
  End Sub

 End Class

 ''' <summary>A portfolio constraint of an execution with its parameters.</summary>
 Public Class PortfolioConstraint

  Private mType As enumConstraintType
  Private mParameters As ConstraintParameterRecord()

  Public Sub New(ByVal constraintType As enumConstraintType, ByVal parameters As ConstraintParameterRecord())
   mType = constraintType
   mParameters = parameters
  End Sub

  Public Shared ReadOnly Property ConstraintTypeNameToString(ByVal constraintType As enumConstraintType) As String
   Get
    Return constraintType.ToString()
   End Get
  End Property

  Public ReadOnly Property ConstraintType As enumConstraintType
   Get
    Return mType
   End Get
  End Property

  Public Function GetConstraintParameters() As ConstraintParameterRecord()
   Return mParameters
  End Function

 End Class

End Namespace

Namespace pmDataSetProviders.dspExceptions

 ''' <summary>Something the execution needs is not in the database.</summary>
 Public Class MissingItemException
  Inherits Exception

  Public Enum MissingItemType
   MissingExchangeRate
  End Enum

  Public Sub New()
  End Sub

  Public Sub New(ByVal itemType As MissingItemType, ByVal message As String)
   MyBase.New(message)
  End Sub

 End Class

End Namespace
