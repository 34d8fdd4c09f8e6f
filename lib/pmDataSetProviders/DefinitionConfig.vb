Imports System.Globalization
Imports System.IO

Namespace pmDataSetProviders

 ''' <summary>Configuration values: rows of the config table.</summary>
 Public Class dspConfig

  ''' <summary>The stored value: a Double when it reads as an invariant number, else the text;
  ''' Nothing when absent (Convert then gives 0 / False).</summary>
  Public Function GetInfoValue(ByVal name As String) As Object
   Dim lsValue As String = Value(name)
   Dim ldNumber As Double
   If lsValue IsNot Nothing AndAlso Double.TryParse(lsValue, NumberStyles.Float, CultureInfo.InvariantCulture, ldNumber) Then Return ldNumber
   Return lsValue
  End Function

  Friend Shared Function Value(ByVal name As String) As String
   Dim loValue As Object = dspDatabase.Scalar("SELECT value FROM config WHERE name = @p0", name)
   If loValue Is Nothing Then Return Nothing
   Return CStr(loValue)
  End Function

  ''' <summary>"1" or "True" (any case) is on; an absent or empty row gives the default.</summary>
  Friend Shared Function Flag(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
   Dim lsValue As String = Value(name)
   If String.IsNullOrEmpty(lsValue) Then Return defaultValue
   Return lsValue = "1" OrElse String.Equals(lsValue, "True", StringComparison.OrdinalIgnoreCase)
  End Function

 End Class

 ''' <summary>What the original read from the platform's registry, read from the config table.</summary>
 Public Class dspTradeStation

  Public Shared Function GetRegistryString(ByVal name As String, ByVal defaultValue As String) As String
   Dim lsValue As String = dspConfig.Value(name)
   Return If(lsValue Is Nothing, defaultValue, lsValue)
  End Function

  Public Shared ReadOnly Property TSVersion As String
   Get
    Return GetRegistryString("TSVersion", String.Empty)
   End Get
  End Property

 End Class

 ''' <summary>Customization settings, read once per database file: UILocaleID (default 1033, en-US) and
 ''' the FuturesSupported / ForexSupported / EquitiesSupported flags (default on).</summary>
 Public Class tsiCustomization

  Private Shared mInstance As tsiCustomization
  Private mFilePath As String
  Private mLocaleID As Integer
  Private mFutures, mForex, mEquities As Boolean

  Public Shared Function Instance() As tsiCustomization
   Dim loCurrent As tsiCustomization = mInstance
   If loCurrent Is Nothing OrElse loCurrent.mFilePath <> dspDatabase.FilePath Then
    loCurrent = New tsiCustomization
    mInstance = loCurrent
   End If
   Return loCurrent
  End Function

  Private Sub New()
   mFilePath = dspDatabase.FilePath
   mLocaleID = CInt(dspTradeStation.GetRegistryString("UILocaleID", "1033"))
   mFutures = dspConfig.Flag("FuturesSupported", True)
   mForex = dspConfig.Flag("ForexSupported", True)
   mEquities = dspConfig.Flag("EquitiesSupported", True)
  End Sub

  Public ReadOnly Property UILocaleID As Integer
   Get
    Return mLocaleID
   End Get
  End Property

  Public ReadOnly Property UserCulture As CultureInfo
   Get
    Return CultureInfo.GetCultureInfo(mLocaleID)
   End Get
  End Property

  Public ReadOnly Property USCulture As CultureInfo
   Get
    Return CultureInfo.GetCultureInfo("en-US")
   End Get
  End Property

  Public ReadOnly Property UserISOCurrencySymbol As String
   Get
    Return New RegionInfo(UserCulture.Name).ISOCurrencySymbol
   End Get
  End Property

  Public ReadOnly Property FuturesSupported As Boolean
   Get
    Return mFutures
   End Get
  End Property

  Public ReadOnly Property ForexSupported As Boolean
   Get
    Return mForex
   End Get
  End Property

  Public ReadOnly Property EquitiesSupported As Boolean
   Get
    Return mEquities
   End Get
  End Property

 End Class

 ''' <summary>Log switches (config rows of the same names, off by default; read once per database file)
 ''' and the log files, in the log folder.</summary>
 Public Class dspLogCfg

  Private Shared ReadOnly mLock As New Object
  Private Shared mFilePath As String
  Private Shared mFlags As Dictionary(Of String, Boolean)

  Public Shared ReadOnly Property DebugLogsEnabled As Boolean
   Get
    Return Enabled("DebugLogsEnabled")
   End Get
  End Property

  Public Shared ReadOnly Property DetailedRankingLogsEnabled As Boolean
   Get
    Return Enabled("DetailedRankingLogsEnabled")
   End Get
  End Property

  Public Shared ReadOnly Property IsEnabledWriteTTestDebugInfo As Boolean
   Get
    Return Enabled("IsEnabledWriteTTestDebugInfo")
   End Get
  End Property

  Public Shared ReadOnly Property IsEnabledWalkForwardQALogs As Boolean
   Get
    Return Enabled("IsEnabledWalkForwardQALogs")
   End Get
  End Property

  Public Shared ReadOnly Property ConstraintLog As String
   Get
    Return LogFile(True, "Constraints.log")
   End Get
  End Property

  Public Shared ReadOnly Property PortfolioStopLog As String
   Get
    Return LogFile(True, "PortfolioStops.log")
   End Get
  End Property

  ''' <summary>The group's money-management log: a full path when fullPath, else the bare file name.</summary>
  Public Shared Function MoneyManagementLog(ByVal fullPath As Boolean, ByVal groupName As String) As String
   Return LogFile(fullPath, "MoneyManagement_" & groupName & ".log")
  End Function

  ''' <summary>The group's ranking log: a full path when fullPath, else the bare file name.</summary>
  Public Shared Function RankingLog(ByVal fullPath As Boolean, ByVal groupName As String) As String
   Return LogFile(fullPath, "Ranking_" & groupName & ".log")
  End Function

  Private Shared Function LogFile(ByVal fullPath As Boolean, ByVal fileName As String) As String
   If fullPath Then Return Path.Combine(dspDirectoryMapper.Instance().LogDir, fileName)
   Return fileName
  End Function

  Private Shared Function Enabled(ByVal name As String) As Boolean
   SyncLock mLock
    If mFlags Is Nothing OrElse mFilePath <> dspDatabase.FilePath Then
     mFlags = New Dictionary(Of String, Boolean)
     mFilePath = dspDatabase.FilePath
    End If
    Dim lbOn As Boolean
    If Not mFlags.TryGetValue(name, lbOn) Then
     lbOn = dspConfig.Flag(name, False)
     mFlags(name) = lbOn
    End If
    Return lbOn
   End SyncLock
  End Function

 End Class

 Public Class pmFileOperations

  ''' <summary>Deletes the file if it exists; a file that cannot be deleted is left alone.</summary>
  Public Shared Sub SafeDeleteFile(ByVal fileName As String)
   Try
    If File.Exists(fileName) Then File.Delete(fileName)
   Catch ex As IOException
   Catch ex As UnauthorizedAccessException
   End Try
  End Sub

 End Class

End Namespace
