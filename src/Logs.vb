Imports System.IO
Imports pmDataSetProviders

''' <summary>
''' Base of the strategy trace logs: a text file in the log folder, appended to line by line and
''' shared with other writers. FinalizeLog closes it.
''' </summary>
Public Class StrategyLog
    Private mWriter As StreamWriter

    Protected Sub New(ByVal fileName As String)
        Dim fs As New FileStream(Path.Combine(dspDirectoryMapper.Instance().LogDir, fileName), FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
        mWriter = New StreamWriter(fs) With {.AutoFlush = True}
    End Sub

    Protected Sub WriteLine(ByVal ParamArray fields() As Object)
        mWriter.WriteLine(String.Join(vbTab, fields))
    End Sub

    Public Sub FinalizeLog()
        If mWriter IsNot Nothing Then
            mWriter.Close()
            mWriter = Nothing
        End If
    End Sub
End Class

''' <summary>
''' The entry or exit trace log of one DLL strategy in one execution:
''' StrategyEntry_(execution)_(group)_(strategy).txt or StrategyExit_..., headed by the portfolio,
''' group, strategy and backtest range it belongs to.
''' </summary>
Public Class StdStrategyLog
    Inherits StrategyLog

    Public Sub New(ByVal logType As String, ByVal executionId As Integer, ByVal portfolioName As String, ByVal groupId As Integer,
                   ByVal strategyId As Integer, ByVal startDate As Date, ByVal endDate As Date)
        MyBase.New(String.Format("Strategy{0}_{1}_{2}_{3}.txt", logType, executionId, groupId, strategyId))
        WriteLine(logType, "Execution " & executionId, portfolioName, "Group " & groupId, "Strategy " & strategyId,
                  startDate.ToString("yyyy-MM-dd HH:mm"), endDate.ToString("yyyy-MM-dd HH:mm"))
    End Sub
End Class

''' <summary>
''' The ranking log of one strategy group in one execution, Ranking_(execution)_(group).txt in
''' the log folder. Each ranking starts with a header line; each traced variable and each ranked
''' symbol's values get a tab-separated line under it.
''' </summary>
Public Class RankingLog
    Private mFile As String
    Private mBarDate As Date
    Private mSymbol As String = ""
    Private mRankValues As New List(Of String)

    Public Sub New(ByVal executionId As Integer, ByVal logName As String, ByVal groupId As Integer, ByVal groupName As String)
        mFile = Path.Combine(dspDirectoryMapper.Instance().LogDir, String.Format("Ranking_{0}_{1}.txt", executionId, groupId))
        Append("Ranking log", logName, "Group " & groupId, groupName)
    End Sub

    Private Sub Append(ByVal ParamArray fields() As Object)
        File.AppendAllText(mFile, String.Join(vbTab, fields) & Environment.NewLine)
    End Sub

    Private ReadOnly Property BarDateText As String
        Get
            Return mBarDate.ToString("yyyy-MM-dd HH:mm")
        End Get
    End Property

    Public Sub InitializeRanking(ByVal bar As Integer, ByVal barDate As Date)
        mBarDate = barDate
        Append("Ranking at bar " & bar, BarDateText)
    End Sub

    ''' <summary>Starts a symbol's ranking values; SetRankValueValue adds to them.</summary>
    Public Sub InitializeSymbol(ByVal symbol As String)
        mSymbol = symbol
        mRankValues.Clear()
    End Sub

    Public Sub SetVariableValue(ByVal symbol As String, ByVal varName As String, ByVal value As String)
        Append(BarDateText, symbol, varName & "=" & value)
    End Sub

    Public Sub SetRankValueValue(ByVal name As String, ByVal value As String)
        mRankValues.Add(name & "=" & value)
    End Sub

    ''' <summary>Writes the current symbol's ranking values as one line.</summary>
    Public Sub WriteRankValueLog()
        Append(BarDateText, mSymbol, String.Join(vbTab, mRankValues))
    End Sub
End Class

''' <summary>
''' The portfolio-stop log. pcPortfolio holds a field of this type but hands it nothing to write
''' (the stop log is written to dspLogCfg.PortfolioStopLog), so it has no members.
''' </summary>
Public Class PortfolioStopLog
End Class

''' <summary>
''' The performance log. pcPortfolio holds a field of this type but hands it nothing to write, so
''' it has no members.
''' </summary>
Public Class PerformanceLog
End Class
