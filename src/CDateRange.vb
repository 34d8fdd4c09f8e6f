''' <summary>
''' Holds the kinds of backtest date range. The values agree with
''' DataStructures.pcBacktestHistoryRange.DateRangeType (0 to 3 count periods back from the end
''' date; 4, explicit dates, is the Case Else of pcGroup.InitializeTSEngine).
''' </summary>
Public Class CDateRange

    Public Enum DateRangeTypeEnum
        Bar = 0
        Week = 1
        Month = 2
        Year = 3
    End Enum

End Class
