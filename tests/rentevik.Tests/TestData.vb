Imports System.IO
Imports pmDataSetProviders
Imports pmStruct.pmData
Imports rentevik.DataStructures

''' <summary>Builds small databases for the backtest tests, the way a host fills one, and runs them through pcBacktestEnv.</summary>
Public Module TestData

 ''' <summary>A new data folder and database file for one test.</summary>
 Public Sub NewDatabase()
  Dim lsDir As String = Path.Combine(Path.GetTempPath(), "rentevik-test-" & Guid.NewGuid().ToString("N"))
  Environment.SetEnvironmentVariable("RENTEVIK_DATA", lsDir)
  dspDatabase.FilePath = Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "test.db")
 End Sub

 ''' <summary>A stock with daily bars on consecutive weekdays from firstDay; each open is the previous close.</summary>
 Public Sub AddStock(id As Integer, symbol As String, firstDay As Date, closes As Double(), Optional currency As String = "USD")
  dspDatabase.Execute("INSERT INTO instruments (instrument_id, symbol, category, asset_class, base_currency) VALUES (@p0, @p1, 2, 2, @p2)", id, symbol, currency)
  dspDatabase.Execute("INSERT INTO price_variables (price_id, instrument_id, symbol, compression, compression_name) VALUES (@p0, @p0, @p1, @p2, 'Daily')", id, symbol, CInt(enumCompression.EOD))
  Dim ldDay As Date = firstDay
  For i As Integer = 0 To closes.Length - 1
   Dim lnOpen As Double = If(i = 0, closes(0), closes(i - 1))
   dspDatabase.Execute("INSERT INTO price_bars (price_id, bar_date, open, high, low, close, volume) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 1000)",
                       id, ldDay, lnOpen, Math.Max(lnOpen, closes(i)), Math.Min(lnOpen, closes(i)), closes(i))
   ldDay = NextWeekday(ldDay)
  Next
 End Sub

 Public Function NextWeekday(day As Date) As Date
  Do
   day = day.AddDays(1)
  Loop While day.DayOfWeek = DayOfWeek.Saturday OrElse day.DayOfWeek = DayOfWeek.Sunday
  Return day
 End Function

 ''' <summary>Portfolio id with one daily group (same id) trading the instruments, one crossover strategy with
 ''' input Length (ranged from min to max by step when step > 0) and a fixed trade size.</summary>
 Public Sub AddPortfolio(id As Integer, instruments As Integer(), length As Integer, Optional tradeSize As Integer = 100,
                         Optional minLength As Integer = 0, Optional maxLength As Integer = 0, Optional stepLength As Integer = 0)
  dspDatabase.Execute("INSERT INTO portfolios (portfolio_id, name, currency) VALUES (@p0, @p1, 'USD')", id, "Test " & id)
  dspDatabase.Execute("INSERT INTO strategy_groups (group_id, portfolio_id, name, compression, compression_id) VALUES (@p0, @p0, 'Group', 'Daily', @p1)", id, CInt(enumCompression.EOD))
  SetGroupSetting(id, "TradeSizeFixed", "1")
  SetGroupSetting(id, "TradeSizeQuantity", tradeSize.ToString())
  dspDatabase.Execute("INSERT INTO instrument_lists (list_id, name) VALUES (@p0, 'List')", id)
  For Each lnInstrument As Integer In instruments
   dspDatabase.Execute("INSERT INTO instrument_list_items (list_id, instrument_id) VALUES (@p0, @p1)", id, lnInstrument)
  Next
  dspDatabase.Execute("INSERT INTO group_instrument_lists (group_id, list_id) VALUES (@p0, @p0)", id)
  dspDatabase.Execute("INSERT INTO strategies (strategy_id, group_id, name, strategy_type) VALUES (@p0, @p0, 'MA crossover', 'EasyLanguage')", id)
  dspDatabase.Execute("INSERT INTO strategy_parameters (strategy_id, name, param_type, value, ranged, min_value, max_value, step) VALUES (@p0, 'Length', 1, @p1, @p2, @p3, @p4, @p5)",
                      id, length.ToString(), stepLength > 0, minLength, maxLength, stepLength)
 End Sub

 Public Sub SetGroupSetting(groupId As Integer, name As String, value As String)
  dspDatabase.Execute("INSERT OR REPLACE INTO strategy_group_settings (group_id, name, value) VALUES (@p0, @p1, @p2)", groupId, name, value)
 End Sub

 ''' <summary>Loads the portfolio and hands it to pcBacktestEnv with every instrument of its groups and the range.</summary>
 Public Function NewEnv(portfolioId As Integer, first As Date, last As Date) As pcBacktestEnv
  Dim loPortfolio As New dspPortfolio
  loPortfolio.LoadDetails(portfolioId)
  Dim loEnv As New pcBacktestEnv(loPortfolio)
  Dim loSymbols As New List(Of SymbolInfoRec)
  For Each loGroup As dspSystemGroup In loPortfolio.SystemGroups
   For Each loList As dspInstrumentList In loGroup.InstrumentLists
    For Each loInstr As InstrumentRecord In loList.Instruments
     loSymbols.Add(New SymbolInfoRec With {.iSystemGroupID = loGroup.DetailId, .iInstrumentID = loInstr.ID, .sSymbol = loInstr.Symbol,
                                           .sBaseCurrency = loInstr.BaseCurrency, .iCategoryID = loInstr.InstrumentCategory, .iPriceSourceID = loInstr.PriceSourceID})
    Next
   Next
  Next
  loEnv.BacktestSymbols = loSymbols
  loEnv.ExcludedInstrumentList = New List(Of SystemGroupPriceRequest)
  loEnv.SetupHistoryRange(first, last)
  Return loEnv
 End Function

 ''' <summary>NewEnv, then setup may adjust the environment before it runs.</summary>
 Public Function RunBacktest(portfolioId As Integer, first As Date, last As Date, Optional setup As Action(Of pcBacktestEnv) = Nothing) As pcBacktestEnv
  Dim loEnv As pcBacktestEnv = NewEnv(portfolioId, first, last)
  If setup IsNot Nothing Then setup(loEnv)
  loEnv.Run(Nothing, Nothing, Nothing)
  Return loEnv
 End Function

 ''' <summary>A stored column of an analysis (the analyses table).</summary>
 Public Function Stored(analysisId As Integer, column As String) As Object
  Return dspDatabase.Query("SELECT * FROM analyses WHERE analysis_id = @p0", analysisId).Rows(0)(column)
 End Function

End Module
