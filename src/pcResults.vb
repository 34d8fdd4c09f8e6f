' Turns a finished backtest held in a pcPortfolio into stored results, either as a light
' optimization record or as the full set of tables an analysis screen loads. GetQuickResults and
' SaveOptimizationData compute only summary figures through pcCalculations. SaveData builds
' instrument, equity, position, settings, run-up, drawdown, activity and order tables, then trade
' and period statistics with t-scores, hands all of it to a dspAnalysis, saves it, and then saves
' equity per trading instrument and per strategy group. MakeInstrumentTable fills the two
' instrument lookups that MakePositionTable and ActionDescription read, so it must run before
' them, as SaveData arranges. SaveDataStep names each stage as it starts, and the statistics steps
' of SaveData log their exceptions and carry on, so one failed figure does not stop the save.
Imports System.Text
Imports System.Xml
Imports pmInterface
Imports pmError
Imports pmReports
Imports pmStruct
Imports pmResources
Imports pmDataSetProviders

Public Class pcResults
#Region "Module Level Variables"
    ''' <summary>
    ''' The backtested portfolio that every table and figure is read from. It is set once in the
    ''' constructor and never replaced, so each Get or Save call reflects the portfolio's state at
    ''' the moment of that call.
    ''' </summary>
    Private mPortfolio As pcPortfolio
    ''' <summary>
    ''' Identifier supplied by the creator. GetQuickResults returns it untouched as ParameterXML, so
    ''' the caller gets back the string it supplied alongside the figures for that pass.
    ''' </summary>
    Private mIDString As String
    ''' <summary>
    ''' Formatter built from the portfolio's currency culture. Only ActionDescription uses it, for
    ''' order prices; the settings and equity builders take a formatter argument instead.
    ''' </summary>
    Private mReportFormatter As ReportFormatter
    Private qrRes As pmData.WalkForwardResultRecord = New pmData.WalkForwardResultRecord 'quick save results for optimization
    ''' <summary>
    ''' Maps an instrument ID to its display type, for trading instruments only. It is Nothing until
    ''' MakeInstrumentTable runs, and each call of that method rebuilds it. MakePositionTable reads
    ''' it directly and GetInstrumentDisplayType reads it for price formatting, so both need
    ''' MakeInstrumentTable to have run first.
    ''' </summary>
    Private mInstDisplayType As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Maps an instrument ID to its currency code. It is filled alongside mInstDisplayType and has
    ''' the same lifetime. GetInstrumentCurrencyCode falls back to the user's ISO currency symbol
    ''' for IDs missing here.
    ''' </summary>
    Private mInstCurrency As Dictionary(Of Integer, String)
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Stores the portfolio and identifier and creates the price formatter. The formatter combines
    ''' the portfolio's currency culture with the user and US cultures held by the tsiCustomization
    ''' singleton. No results are computed here; every figure is read from the portfolio when a Get
    ''' or Save method is called.
    ''' </summary>
    Public Sub New(ByVal port As pcPortfolio, ByVal idString As String)
        mPortfolio = port
        mIDString = idString
        mReportFormatter = New ReportFormatter(mPortfolio.CurrencyCulture, _
                                               tsiCustomization.Instance().UserCulture, _
                                               tsiCustomization.Instance().USCulture)
    End Sub

    ''' <summary>
    ''' Builds the light result record for an optimization pass. Net profit and open profit come
    ''' from the last equity bar, average trade and profit factor from the trade list, the Sharpe
    ''' ratio from CalculatePeriodData, and an optional custom objective is added at the end. No
    ''' tables are built and nothing is saved; the record is only returned. pcCustObj may be
    ''' Nothing, in which case the custom objective is 0.
    ''' </summary>
    Public Function GetQuickResults(ByRef pcCustObj As pcCustomObjective) As pmStruct.pmData.WalkForwardResultRecord
        Dim res As pmData.WalkForwardResultRecord = New pmData.WalkForwardResultRecord
        ' To get optimization results, do a quicksave only since the 'complete' save is too heavy on the process
        res.ParameterXML = mIDString
        Dim pcCalc As pcCalculations = New pcCalculations(mPortfolio.CurrencyCulture)

        ' The custom objective object is handed to the period calculation as well, unlike the
        ' CalculatePeriodData calls in SaveData and SaveOptimizationData, which omit it.
        Dim pdRes As pmStruct.pmData.PeriodResult = _
            pcCalc.CalculatePeriodData(mPortfolio.Equity, _
                                            mPortfolio.InitialCapital, _
                                            mPortfolio.RiskFreeRateAnnual, _
                                            mPortfolio.SharpePeriod, pcCustObj)

        ' Equity bars are numbered from 1 to EquityBarCount, the range MakeEquityCurveTable walks,
        ' so this is the final bar's equity less starting capital. For example, 112,500 at the
        ' last bar with 100,000 initial capital gives 12,500.
        res.NetProfit = mPortfolio.Equity.Equity(mPortfolio.Equity.EquityBarCount) - mPortfolio.InitialCapital
        ' Unrealized equity at the same last bar is stored separately, so closed and still-open
        ' profit are kept apart in the record.
        res.OpenPositionProfit = mPortfolio.Equity.UnrealizedEquity(mPortfolio.Equity.EquityBarCount)
        res.AverageTrade = mPortfolio.Trades.AverageTrade
        res.ProfitFactor = mPortfolio.Trades.ProfitFactor
        ' NaN compares false with every number. A NaN Sharpe ratio is therefore stored as
        ' Double.MinValue, which sorts below any real ratio when optimization records are
        ' compared.
        If Double.IsNaN(pdRes.SharpeRatio) Then
            res.SharpeRatio = Double.MinValue
        Else
            res.SharpeRatio = pdRes.SharpeRatio
        End If


        ' The objective is evaluated only when one was supplied. If it asks for trade results, the
        ' trade summary is first copied into it through GetOptObjectiveTradeResults, so
        ' CalculateObjective can read them. Otherwise it runs on whatever data it already holds.
        If Not pcCustObj Is Nothing Then
            If pcCustObj.TradeResultsRequired Then
                pcCustObj.TradeResults = GetOptObjectiveTradeResults()
            End If
            res.CustomObjective = pcCustObj.CalculateObjective()
        Else
            res.CustomObjective = 0
        End If
        Return res
    End Function

    ''' <summary>
    ''' Copies the summary statistics of mPortfolio.Trades, field by field, into the
    ''' exTradeResultRecord that custom objectives read. A field added to the trade summary has no
    ''' effect on objectives until it is also copied here.
    ''' </summary>
    Private Function GetOptObjectiveTradeResults() As pmInterface.pmExData.exTradeResultRecord
        Dim dbgTradeResults As pmInterface.pmExData.exTradeResultRecord = New pmInterface.pmExData.exTradeResultRecord
        'copy over trade results to external trade results (currently same but may change)
        With mPortfolio.Trades
            dbgTradeResults.AverageTrade = .AverageTrade
            dbgTradeResults.AverageTradeBars = .AverageTradeBars
            dbgTradeResults.AverageTradeTime = .AverageTradeTime
            dbgTradeResults.AverageWinTradeTime = .AverageWinTradeTime
            dbgTradeResults.AverageLoseTradeTime = .AverageLoseTradeTime
            dbgTradeResults.AverageTradePercent = .AverageTradePercent
            dbgTradeResults.MaxConsecutiveLosers = .MaxConsecutiveLosers
            dbgTradeResults.MaxConsecutiveWinners = .MaxConsecutiveWinners
            dbgTradeResults.NumLosingTrades = .NumLosingTrades
            dbgTradeResults.NumWinningTrades = .NumWinningTrades
            dbgTradeResults.MaxLoss = .MaxLoss
            dbgTradeResults.MaxWin = .MaxWin
            dbgTradeResults.MaxWinPct = .MaxWinPct
            dbgTradeResults.MaxLossPct = .MaxLossPct
            dbgTradeResults.NetProfit = .NetProfit
            dbgTradeResults.PercentProfitable = .PercentProfitable
            dbgTradeResults.ProfitFactor = .ProfitFactor
            dbgTradeResults.GrossLoss = .GrossLoss
            dbgTradeResults.GrossProfit = .GrossProfit
            ' The trade count given to objectives is taken from ExitCount rather than from the
            ' number of trade records.
            dbgTradeResults.NumTrades = .ExitCount
            dbgTradeResults.WinLossRatio = .WinLossRatio
            dbgTradeResults.MaxTradeRunup = .MaxTradeRunup
            dbgTradeResults.MaxTradeRunupDate = .MaxTradeRunupDate
            dbgTradeResults.MaxTradeRunupPct = .MaxTradeRunupPct
            dbgTradeResults.MaxTradeRunupPctDate = .MaxTradeRunupPctDate
            dbgTradeResults.MaxTradeDrawdown = .MaxTradeDrawdown
            dbgTradeResults.MaxTradeDrawdownDate = .MaxTradeDrawdownDate
            dbgTradeResults.MaxTradeDrawdownPct = .MaxTradeDrawdownPct
            dbgTradeResults.MaxTradeDrawdownPctDate = .MaxTradeDrawdownPctDate
            dbgTradeResults.AverageTradeRunup = .AverageTradeRunup
            dbgTradeResults.AverageTradeRunupPct = .AverageTradeRunupPct
            dbgTradeResults.AverageTradeDrawdown = .AverageTradeDrawdown
            dbgTradeResults.AverageTradeDrawdownPct = .AverageTradeDrawdownPct
            dbgTradeResults.AverageTotalEfficiency = .AverageTotalEfficiency
            dbgTradeResults.AverageEntryEfficiency = .AverageEntryEfficiency
            dbgTradeResults.AverageExitEfficiency = .AverageExitEfficiency
            dbgTradeResults.NumSymbolsTraded = .NumSymbolsTraded
        End With
        Return dbgTradeResults
    End Function

    ''' <summary>
    ''' Converts every trade record of the portfolio into the exTradeDetailRecord array that custom
    ''' objectives use, reading trades one at a time through the trade reader. Returns Nothing when
    ''' the portfolio has no trade list. With zero trades, the array is declared with upper bound
    ''' -1, so it is empty and the loop does not run.
    ''' </summary>
    Private Function GetOptObjectiveTradeDetails() As pmInterface.pmExData.exTradeDetailRecord()
        If mPortfolio.Trades Is Nothing Then
            Return Nothing
        End If
        Dim myTrades As pcTrades = mPortfolio.Trades
        ' The array is sized from Count before reading, so the reader must yield at least Count
        ' trades. Slot m receives the trade loaded on the m-th pass of the loop.
        Dim dbgTradeDetails(myTrades.Count - 1) As pmInterface.pmExData.exTradeDetailRecord
        ' Using disposes the reader when the loop finishes, and also when a LoadTrade or copy
        ' throws partway through.
        Using tradeReader = myTrades.GetTradeReader()
            For m As Integer = 0 To myTrades.Count - 1
                ' One LoadTrade call per slot, so the order of the array is the order in which the
                ' reader returns records.
                Dim myTrade As pmStruct.pmData.TradeRecord = tradeReader.LoadTrade()
                dbgTradeDetails(m).TradeNumber = myTrade.TradeNumber
                dbgTradeDetails(m).InstrumentID = myTrade.InstrumentID
                dbgTradeDetails(m).Symbol = myTrade.Symbol
                dbgTradeDetails(m).PositionID = myTrade.PositionID
                dbgTradeDetails(m).InstrumentCat = myTrade.InstrumentCat
                dbgTradeDetails(m).AssetClass = myTrade.AssetClass
                dbgTradeDetails(m).PointVal = myTrade.PointVal
                dbgTradeDetails(m).BarIndex = myTrade.BarIndex
                dbgTradeDetails(m).TradeDate = myTrade.TradeDate
                dbgTradeDetails(m).SignalDate = myTrade.SignalDate
                ' A trade type outside these four cases leaves Type at the default value of
                ' enumTradeType. BuyToCover maps to the differently named CoverShort member.
                Select Case myTrade.Type ' Not Necessary but used for clarity and verification 
                    Case pmData.TradeType.Buy
                        dbgTradeDetails(m).Type = pmInterface.pmExData.enumTradeType.Buy

                    Case pmData.TradeType.Sell
                        dbgTradeDetails(m).Type = pmInterface.pmExData.enumTradeType.Sell

                    Case pmData.TradeType.SellShort
                        dbgTradeDetails(m).Type = pmInterface.pmExData.enumTradeType.SellShort

                    Case pmData.TradeType.BuyToCover
                        dbgTradeDetails(m).Type = pmInterface.pmExData.enumTradeType.CoverShort
                End Select
                dbgTradeDetails(m).TradeTypeDesc = myTrade.TradeTypeDesc
                dbgTradeDetails(m).Price = myTrade.Price
                dbgTradeDetails(m).Contracts = myTrade.Contracts
                dbgTradeDetails(m).Commissions = myTrade.Commissions
                dbgTradeDetails(m).Profit = myTrade.Profit
                dbgTradeDetails(m).PercentProfit = myTrade.PercentProfit
                dbgTradeDetails(m).BarsInTrade = myTrade.BarsInTrade
                dbgTradeDetails(m).TimeInTrade = myTrade.TimeInTrade
                dbgTradeDetails(m).GroupIndex = myTrade.GroupIndex
                dbgTradeDetails(m).StrategyIndex = myTrade.StrategyIndex
                dbgTradeDetails(m).StrategyName = myTrade.StrategyName
                dbgTradeDetails(m).SubStrategy = myTrade.SubStrategy
                dbgTradeDetails(m).WinLoss = myTrade.WinLoss
                dbgTradeDetails(m).OpenPrice = myTrade.OpenPrice
                dbgTradeDetails(m).HighPrice = myTrade.HighPrice
                dbgTradeDetails(m).LowPrice = myTrade.LowPrice
                dbgTradeDetails(m).DrawDown = myTrade.DrawDown
                dbgTradeDetails(m).DrawdownDate = myTrade.DrawdownDate
                dbgTradeDetails(m).DrawdownPct = myTrade.DrawdownPct
                dbgTradeDetails(m).DrawdownPctDate = myTrade.DrawdownPctDate
                dbgTradeDetails(m).Runup = myTrade.Runup
                dbgTradeDetails(m).RunupDate = myTrade.RunupDate
                dbgTradeDetails(m).RunupPct = myTrade.RunupPct
                dbgTradeDetails(m).RunupPctDate = myTrade.RunupPctDate
                dbgTradeDetails(m).MoneyManagement = myTrade.MoneyManagement
                dbgTradeDetails(m).MoneyManagementType = myTrade.MoneyManagementType
                dbgTradeDetails(m).Constraint = myTrade.Constraint
                dbgTradeDetails(m).RealizedPriceChange = myTrade.RealizedPriceChange
                dbgTradeDetails(m).PotentialPriceChange = myTrade.PotentialPriceChange
                dbgTradeDetails(m).EntryPrice = myTrade.EntryPrice
                dbgTradeDetails(m).Efficiency = myTrade.Efficiency
                dbgTradeDetails(m).EntryEfficiency = myTrade.EntryEfficiency
                dbgTradeDetails(m).ExitEfficiency = myTrade.ExitEfficiency
                dbgTradeDetails(m).IsExit = myTrade.IsExit
            Next
        End Using

        Return dbgTradeDetails
    End Function

#End Region

    ''' <summary>
    ''' Raised with a stage name as SaveData and SaveOptimizationData begin each stage, so a
    ''' listener can show progress. No handler for it exists in this class.
    ''' </summary>
    Public Event SaveDataStep(ByVal stepname As String)
    ''' <summary>
    ''' Saves only the analysis record for one optimization iteration. This covers identifiers,
    ''' descriptive info values, parameter strings and the headline trade and period figures,
    ''' without the detail tables that SaveData builds. A failure in either calculation is logged
    ''' and the record is still saved, and a False return from SaveDetails is logged rather than
    ''' raised.
    ''' </summary>
    Public Sub SaveOptimizationData(ByVal execId As Integer, ByVal analysisId As Integer, ByVal analysisName As String, _
                                    ByVal theDescription As String, ByVal isOptimization As Boolean, _
                                    Optional ByVal iteration As Integer = 1, Optional ByVal totaliterations As Integer = 1)
        Dim dspOpt As dspAnalysis = New dspAnalysis
        ' Tells the provider to save only the analysis record, since no detail tables are attached
        ' in this path.
        dspOpt.saveAnalysisRecordOnly = True
        Dim execDsp As dspExecution = New dspExecution(Nothing)
        execDsp.LoadDetails(execId)
        ' When isOptimization is True, these strings list only optimized parameters, so the stored
        ' records of one optimization show just the values that were varied.
        Dim parameterStr As String = ParameterString(isOptimization)
        Dim mmParameterStr As String = MMParameterString(isOptimization)
        dspOpt.ResultsID = execId
        dspOpt.ExecutionId = execId
        dspOpt.DetailId = analysisId
        dspOpt.DetailName = analysisName
        ' Info values are stored under fixed keys. SaveData writes the same seven keys, so both
        ' kinds of record can be read the same way.
        dspOpt.SetInfoValue("IntradayTrading", mPortfolio.IntradayTrading)
        dspOpt.SetInfoValue("LastBarDate", mPortfolio.GetLastPriceBarDate())
        dspOpt.SetInfoValue("CurrencyName", mPortfolio.BaseCurrency)
        dspOpt.SetInfoValue("CurrencySymbol", mPortfolio.CurrencySymbol)
        dspOpt.SetInfoValue("CurrencyFormat", mPortfolio.CurrencyFormat)
        dspOpt.SetInfoValue("Parameters", parameterStr)
        dspOpt.SetInfoValue("MMParameters", mmParameterStr)
        dspOpt.Description = theDescription
        RaiseEvent SaveDataStep("TradeResults")
        Dim pcCalc As pcCalculations = New pcCalculations(mPortfolio.CurrencyCulture)
        Dim pcTradeResults As List(Of pmStruct.pmData.TradeResultRecord) = Nothing
        Dim pcPeriodicResult As pmStruct.pmData.PeriodResult
        Try
            RaiseEvent SaveDataStep("Trade Results")
            pcTradeResults = pcCalc.CalculateTradeResults(mPortfolio.Trades, mPortfolio.Positions)
        Catch ex As Exception
            pmError.PexErrorLog.Write("***Error Saving Data - CalculateTradeResults: " + ex.Message)
        End Try

        Try
            RaiseEvent SaveDataStep("Periodic Results")
            pcPeriodicResult = pcCalc.CalculatePeriodData(mPortfolio.Equity, mPortfolio.InitialCapital, mPortfolio.RiskFreeRateAnnual, _
                                             mPortfolio.SharpePeriod)
        Catch ex As Exception
            pmError.PexErrorLog.Write("***Error Saving Data - CalculatePeriodData: " + ex.Message)
        End Try

        Try
            ' Index 0 of the trade results is the portfolio-wide entry; SaveData treats it the
            ' same way and runs its per-instrument loop from index 1. If either calculation failed
            ' above, this call fails too and is only logged.
            dspOpt.SetCurrentRecordResults(pcTradeResults(0), pcPeriodicResult)
        Catch ex As Exception
            pmError.PexErrorLog.Write("***Error Saving Data - SetCurrentRecordResults: " + ex.Message)
        End Try
        Dim saveit As Boolean = dspOpt.SaveDetails()
        If (saveit = False) Then
            pmError.PexErrorLog.Write("***Error Saving Data - SaveDetails failed")
        End If
    End Sub
    ''' <summary>
    ''' Builds the full analysis and saves it. The work covers detail tables, trade and period
    ''' statistics, per-instrument and portfolio t-scores, summary and equity-results tables, and
    ''' trace logs, all saved through a dspAnalysis, followed by equity for each trading instrument
    ''' and strategy group. tRes and thePeriodicResult are outputs: they are cleared first and set
    ''' only when their calculation succeeds. wfResults is passed on to MakeSettingsTable, and the
    ''' custom objective name and value are stored as info values.
    ''' </summary>
    Public Sub SaveData(ByRef tRes As List(Of pmStruct.pmData.TradeResultRecord), ByRef thePeriodicResult As pmStruct.pmData.PeriodResult, ByVal theExecutionID As Integer, _
                        ByVal theExecutionDescription As String, ByVal analysisId As Integer, ByVal analysisName As String, _
                        ByVal isOptimization As Boolean, ByVal portfolioDsp As pmDataSetProviders.dspPortfolio, _
                        ByVal theReportFormatter As pmReports.ReportFormatter, _
                        Optional ByVal iteration As Integer = 1, Optional ByVal totaliterations As Integer = 1, _
                        Optional ByVal isWalkForward As Boolean = False, Optional ByVal wfResults As PortfolioResults() = Nothing, _
                        Optional ByVal sCustomObjective As String = "", Optional ByVal dCustomObjResult As Double = 0.0)

        ' Cleared before any work, so a caller never gets back values from an earlier call when
        ' the calculations below throw.
        tRes = Nothing
        thePeriodicResult = Nothing
        Dim dspAnl As dspAnalysis = New dspAnalysis
        '*************************************************************************************************
        ' C R E A T E   T A B L E S
        '*************************************************************************************************
        ' dtEquity, dtTrades, dtPositions and dtSettings will be saved as Analysis infromation tables - the dsp will fill them for us
        ' Recreate the table structures matching the visual structure of the grids on the new or refactored screens.
        Dim dtEquityCurve As DataTable
        Dim dtPositions As DataTable
        Dim dtInstruments As DataTable
        Dim dtSettings As DataTable
        Dim dtRunup As DataTable
        Dim dtDrawdown As DataTable
        Dim dtActivity As DataTable
        Dim dtOrder As DataTable

        ' Instruments go first. MakeInstrumentTable rebuilds mInstDisplayType and mInstCurrency,
        ' which MakePositionTable reads directly and which MakeActivityTable and MakeOrderTable
        ' read through ActionDescription. These builders are not inside Try blocks, so an
        ' exception here ends SaveData before anything is saved.
        RaiseEvent SaveDataStep("Instruments")
        dtInstruments = Me.MakeInstrumentTable
        RaiseEvent SaveDataStep("Equity Curve")
        dtEquityCurve = Me.MakeEquityCurveTable(theReportFormatter)
        RaiseEvent SaveDataStep("Positions")
        dtPositions = Me.MakePositionTable
        RaiseEvent SaveDataStep("Settings")
        dtSettings = Me.MakeSettingsTable(portfolioDsp, theReportFormatter, wfResults)
        RaiseEvent SaveDataStep("Runup")
        dtRunup = Me.MakeRunupTable
        RaiseEvent SaveDataStep("Drawdown")
        dtDrawdown = Me.MakeDrawdownTable
        RaiseEvent SaveDataStep("Activities")
        dtActivity = Me.MakeActivityTable
        RaiseEvent SaveDataStep("Orders")
        dtOrder = Me.MakeOrderTable
        RaiseEvent SaveDataStep("Initialize")

        ' The run-up, drawdown, position, activity and order builders create unnamed tables, and
        ' the other tables get renamed here. For example, the table built as Instruments is stored
        ' as Instrument.
        dtEquityCurve.TableName = "EquityCurve"
        dtPositions.TableName = "Position"
        dtInstruments.TableName = "Instrument"
        dtSettings.TableName = "Settings"
        dtRunup.TableName = "Runup"
        dtDrawdown.TableName = "Drawdown"
        dtActivity.TableName = "Activity"
        dtOrder.TableName = "Orders"

        ' Set a few information values
        Dim parameterStr As String = ParameterString(isOptimization)
        Dim mmParameterStr As String = MMParameterString(isOptimization)
        dspAnl.ResultsID = theExecutionID
        dspAnl.ExecutionId = theExecutionID
        dspAnl.DetailId = analysisId
        dspAnl.DetailName = analysisName
        dspAnl.SetInfoValue("IntradayTrading", mPortfolio.IntradayTrading)
        dspAnl.SetInfoValue("LastBarDate", mPortfolio.GetLastPriceBarDate())
        dspAnl.SetInfoValue("CurrencyName", mPortfolio.BaseCurrency)
        dspAnl.SetInfoValue("CurrencySymbol", mPortfolio.CurrencySymbol)
        dspAnl.SetInfoValue("CurrencyFormat", mPortfolio.CurrencyFormat)
        dspAnl.SetInfoValue("Parameters", parameterStr)
        dspAnl.SetInfoValue("MMParameters", mmParameterStr)

        ' The custom objective value and its name are stored as info values only; SaveData does
        ' not compute the objective itself.
        dspAnl.SetInfoValue("CUSTOMRESULT", dCustomObjResult)
        dspAnl.SetInfoValue("CUSTOMRESULTNAME", sCustomObjective)
        dspAnl.Description = theExecutionDescription
        dspAnl.TableEquity = dtEquityCurve
        dspAnl.TablePositions = dtPositions
        dspAnl.TableInstrument = dtInstruments
        dspAnl.TableSettings = dtSettings
        dspAnl.TableRunup = dtRunup
        dspAnl.TableDrawdown = dtDrawdown
        dspAnl.TableActivities = dtActivity
        dspAnl.TableOrders = dtOrder

        RaiseEvent SaveDataStep("TradeResults")
        Dim pcCalc As pcCalculations = New pcCalculations(mPortfolio.CurrencyCulture)
        Dim pcTradeResults As List(Of pmStruct.pmData.TradeResultRecord) = Nothing
        Dim pcPeriodicResult As pmStruct.pmData.PeriodResult
        ' On failure, pcTradeResults stays Nothing and tRes stays cleared. Each later step that
        ' indexes the list then throws inside its own Try and is logged.
        Try
            pcTradeResults = pcCalc.CalculateTradeResults(mPortfolio.Trades, mPortfolio.Positions)
            tRes = pcTradeResults
        Catch ex As Exception
            pmError.PexErrorLog.Write("***Error Saving Data - CalculateTradeResults: " + ex.Message)
        End Try

        ' Starts from an empty PeriodResult, so the summary and equity-results steps still receive
        ' a value if CalculatePeriodData throws. thePeriodicResult is set only when the
        ' calculation succeeds.
        pcPeriodicResult = New pmStruct.pmData.PeriodResult
        Try
            pcPeriodicResult = pcCalc.CalculatePeriodData(mPortfolio.Equity, mPortfolio.InitialCapital, mPortfolio.RiskFreeRateAnnual, _
                                             mPortfolio.SharpePeriod)
            thePeriodicResult = pcPeriodicResult
        Catch ex As Exception
            pmError.PexErrorLog.Write("***Error Saving Data - CalculatePeriodData: " + ex.Message)
        End Try

        ' set t-scores here.
        Try
            ' The portfolio series for the t-test are the bar-by-bar sums of each traded
            ' instrument's equity change (dependent) and price change (independent). They are
            ' built inside the same loop that tests each instrument on its own.
            Dim portIndep() As Double = Nothing
            Dim portDep() As Double = Nothing
            Dim portBarsUsed As Integer = 0
            ' Significance level handed to setTScore for every instrument and for the portfolio.
            ' The value 0.05 is the common 5 percent level.
            Dim alpha As Double = 0.05
            ' Starts at 1 because entry 0 is the portfolio total, which gets its t-score from the
            ' summed series after the loop. When the list holds only the total, the loop does not
            ' run.
            For j As Integer = 1 To pcTradeResults.Count - 1
                Dim dep() As Double = mPortfolio.Equity.InstrumentEquityChange(pcTradeResults(j).InstrumentID)
                Dim indep() As Double = mPortfolio.Equity.InstrumentPriceChange(pcTradeResults(j).InstrumentID)

                ' Allocated once, on the first instrument, with one slot per equity bar. VB arrays
                ' start at zero, so an instrument array of the same length lines up with these
                ' sums bar for bar.
                If portIndep Is Nothing Then ReDim portIndep(mPortfolio.Equity.EquityBarCount - 1) : ReDim portDep(mPortfolio.Equity.EquityBarCount - 1)

                ' Each addition has its own Try. An instrument array that is shorter than the
                ' equity bar count, or Nothing, therefore logs each failed addition and leaves
                ' those bars unchanged, instead of abandoning every t-score.
                For k As Integer = 0 To portIndep.Length - 1
                    Try
                        portIndep(k) += indep(k)
                    Catch ex As Exception
                        pmError.PexErrorLog.WriteArgs("Exception in pcResults.SaveData() portIndep(k) += indep(k) :", ex.Message)
                    End Try

                    Try
                        portDep(k) += dep(k)
                    Catch ex As Exception
                        pmError.PexErrorLog.WriteArgs("Exception in pcResults.SaveData() portDep(k) += dep(k) :", ex.Message)
                    End Try
                Next
                ' Runs the instrument's own test over the backtest range, with the end bound
                ' passed as one day after the end date. portBarsUsed is passed to the test and
                ' then given to setTScore together with the score.
                Dim tscore As Double = dspAnl.ECurveTTest(pcTradeResults(j).Symbol, dep, indep, _
                                                        mPortfolio.BacktestingRange.StartDate, mPortfolio.BacktestingRange.EndDate.AddDays(1), portBarsUsed)
                pcCalc.setTScore(pcTradeResults(j), tscore, portBarsUsed, alpha)
            Next
            ' The portfolio test runs on the summed arrays, and its score is stored on entry 0. An
            ' exception anywhere in this block is logged once, and any score not yet set stays
            ' unset.
            Dim portTScore As Double = dspAnl.ECurveTTest("Portfolio", portDep, portIndep, mPortfolio.BacktestingRange.StartDate, mPortfolio.BacktestingRange.EndDate.AddDays(1), portBarsUsed)
            pcCalc.setTScore(pcTradeResults(0), portTScore, portBarsUsed, alpha)
        Catch ex As Exception
            pmError.PexErrorLog.WriteArgs("Exception in pcResults.SaveData() :", ex.Message)

        End Try

        ' Per-instrument trade table, built with the portfolio's count of traded symbols. It stays
        ' Nothing if this step fails, and GenerateResults then receives Nothing for it.
        Dim TradeSummary As DataTable = Nothing
        Try
            TradeSummary = pcCalc.MakeTradeResultsTable(pcTradeResults, mPortfolio.GetTotalTradingSymbolCount) 'New systems without a name are added to the table and results calculated. 
        Catch ex As Exception
            pmError.PexErrorLog.Write("***Error Saving Data - MakeTradeResultsTable: " + ex.Message)
        End Try

        RaiseEvent SaveDataStep("Summary")
        Dim SummaryTable As DataTable = Nothing
        Try
            ' Header figures such as net profit and Sharpe ratio come from the portfolio entry 0
            ' and the period result.
            SummaryTable = pcCalc.MakeSummaryTable(pcTradeResults(0), pcPeriodicResult, mPortfolio.SharpePeriod)  'Makes the header table of net profit, sharpe ratio, etc.
        Catch ex As Exception
            pmError.PexErrorLog.Write("***Error Saving Data - MakeSummaryTable: " + ex.Message)
        End Try

        RaiseEvent SaveDataStep("Equity Results")
        Dim tblEquityResults As DataTable = Nothing
        Try
            ' Tells MakeEquityResultsTable whether a starting capital was set; an initial capital
            ' of 0 counts as none.
            Dim hasStartingCapital As Boolean = mPortfolio.InitialCapital <> 0
            tblEquityResults = pcCalc.MakeEquityResultsTable(pcPeriodicResult, hasStartingCapital, mPortfolio.SharpePeriod)
        Catch ex As Exception
            pmError.PexErrorLog.Write("***Error Saving Data - MakeEquityResultsTable: " + ex.Message)
        End Try

        RaiseEvent SaveDataStep("CurrentResults")
        Try
            ' Gives the provider the periodic report held by pcCalc, the three tables built above,
            ' and the commission totals by asset class from entry 0. If an earlier step failed,
            ' its table arrives as Nothing.
            dspAnl.GenerateResults(pcCalc.RepPeriodic, tblEquityResults, TradeSummary, SummaryTable, _
                                   pcTradeResults(0).CommissionPaidOnFutures, pcTradeResults(0).CommissionPaidOnCurrencies, _
                                   pcTradeResults(0).CommissionPaidOnEquities, pcTradeResults(0).CommissionPaid)
        Catch ex As Exception
            pmError.PexErrorLog.Write("***Error Saving Data - GenerateResults: " + ex.Message)
        End Try

        Try
            ' Copies the headline trade and period figures into the analysis record itself, the
            ' same call SaveOptimizationData makes.
            dspAnl.SetCurrentRecordResults(pcTradeResults(0), pcPeriodicResult)
        Catch ex As Exception
            pmError.PexErrorLog.Write("***Error Saving Data - SetCurrentRecordResults: " + ex.Message)
        End Try
        '*************************************************************************************************

        '*************************************************************************************************
        ' S A V E
        '*************************************************************************************************
        ' the analysis object is just the equity, positions, trades, and settings tables and strings
        ' for the parameters - everything the analysis screen would need to load this analysis.

        RaiseEvent SaveDataStep("Trace Logs")
        ' Each of the four trace log kinds that the portfolio collected is attached to the
        ' analysis before saving.
        dspAnl.SetTraceLog(pmData.enumTraceLogType.Annotation, mPortfolio.TraceLog(pmData.enumTraceLogType.Annotation))
        dspAnl.SetTraceLog(pmData.enumTraceLogType.Debug, mPortfolio.TraceLog(pmData.enumTraceLogType.Debug))
        dspAnl.SetTraceLog(pmData.enumTraceLogType.Info, mPortfolio.TraceLog(pmData.enumTraceLogType.Info))
        dspAnl.SetTraceLog(pmData.enumTraceLogType.Error, mPortfolio.TraceLog(pmData.enumTraceLogType.Error))

        pmError.PexErrorLog.Write("pcResults.SaveData() - Save Details")

        ' From here on nothing is inside a Try, so a failure while saving reaches the caller. The
        ' record and tables are saved first, then the trade results, and equity last.
        dspAnl.SaveDetails()

        pmError.PexErrorLog.Write("pcResults.SaveData() - SetTradeResults")

        ' The trade results list goes to the provider after the details are saved, and the next
        ' call writes it out as a stream.
        dspAnl.SetTradeResults(pcTradeResults)

        pmError.PexErrorLog.Write("pcResults.SaveData() - saveTradesResultsStream")

        dspAnl.saveTradesResultsStream()

        pmError.PexErrorLog.Write("pcResults.SaveData() - Save Symbol Equity")

        'Save the Symbol Based Equity
        ' save equity for trading instruments only. Why save all the underlying instruments if we don't
        ' trade them?
        RaiseEvent SaveDataStep("Symbol Equity")
        Dim tradingInstIdList As List(Of Integer) = mPortfolio.GetTradingInstruments()
        For Each tradingInstId As Integer In tradingInstIdList
            mPortfolio.Equity.SaveInstrumentEquity(tradingInstId)
        Next

        pmError.PexErrorLog.Write("pcResults.SaveData() - Save Group Equity")

        'Save the Group Based Equity
        RaiseEvent SaveDataStep("Group Equity")
        ' One equity save per strategy group, keyed by GroupID rather than by the group's position
        ' in the list.
        For groupCount As Integer = 0 To mPortfolio.StrategyGroups.Count - 1
            'Equity Save for the Group
            mPortfolio.Equity.SaveGroupEquity(mPortfolio.StrategyGroups.Item(groupCount).GroupID)
        Next

        pmError.PexErrorLog.Write("pcResults.SaveData() - SaveData Complete")

    End Sub

#Region "Results Tables"
    ''' <summary>
    ''' Builds the four-column Settings table. FieldID tells a reader what kind of row it is, Name
    ''' and Value hold display text, and Value2 holds a culture-independent form of the value:
    ''' numbers through FormatInvariant, flags as 1 or 0, and several parts joined with colons. Rows
    ''' follow a fixed order: portfolio settings, constraints, stops, then a block per strategy
    ''' group, then excluded instruments. Rows with FieldID 0 and empty text serve as blank
    ''' separators.
    ''' </summary>
    Private Function MakeSettingsTable(ByVal thePortfolio As dspPortfolio, ByVal theReportFormatter As pmReports.ReportFormatter, Optional ByVal walkForwardResults() As PortfolioResults = Nothing) As DataTable
        Const spacer = "   "
        Dim str As String, firstColVal As String, secColVal As String
        Dim defaultIntervalStr As String
        Dim indent As String = "    "
        Dim mySystemGroup As pcGroup
        Dim portfolioConstraints() As String
        Dim instrumentAssetClasses As List(Of String) = New List(Of String)  ' List of asset classes in the portfolio

        Dim dtSettings As New DataTable("Settings")

        dtSettings.Columns.Add("FieldID", GetType(System.Int32))
        dtSettings.Columns.Add("Name", GetType(System.String))
        dtSettings.Columns.Add("Value", GetType(System.String))
        dtSettings.Columns.Add("Value2", GetType(System.String))

        ' For analysis screen bitmap reasons, fieldID has to always be unique
        dtSettings.Rows.Add(New Object() {4000, pmResources.Properties.Resources.STR_REPORT_PORTFOLIO_NAME, (mPortfolio.Name), "0"})
        ' The software row joins a fixed label with the version string reported by
        ' dspTradeStation.
        dtSettings.Rows.Add(New Object() {4001, pmResources.Properties.Resources.STR_REPORT_CREATED_USING_SFTW, String.Concat("Portfolio Maestro ", dspTradeStation.TSVersion), "0"})
        ' Without equity bars there are no dates to show, so both date rows carry the no-bars text
        ' and 0 in Value2.
        If mPortfolio.Equity.EquityBarCount = 0 Then
            dtSettings.Rows.Add(New Object() {4002, pmResources.Properties.Resources.STR_REPORT_START_DATE, (pmResources.Properties.Resources.STR_REPORT_NO_BARS_IN_BACKTEST), "0"})
            dtSettings.Rows.Add(New Object() {4003, pmResources.Properties.Resources.STR_REPORT_END_DATE, pmResources.Properties.Resources.STR_REPORT_NO_BARS_IN_BACKTEST, "0"})
        Else
            ' Value2 holds the date as an OLE Automation date number in invariant form, which can
            ' be parsed back without knowing the user's date format.
            dtSettings.Rows.Add(New Object() {4002, pmResources.Properties.Resources.STR_REPORT_START_DATE, theReportFormatter.Format(mPortfolio.BacktestingRange.StartDate), theReportFormatter.FormatInvariant(mPortfolio.BacktestingRange.StartDate.ToOADate)})
            dtSettings.Rows.Add(New Object() {4003, pmResources.Properties.Resources.STR_REPORT_END_DATE, theReportFormatter.Format(mPortfolio.BacktestingRange.EndDate), theReportFormatter.FormatInvariant(mPortfolio.BacktestingRange.EndDate.ToOADate)})
        End If
        ' Value uses currency formatting for display, while Value2 keeps the plain invariant
        ' number, so 100000 is shown in the portfolio's currency format but stored as the
        ' invariant form of 100000.
        dtSettings.Rows.Add(New Object() {4004, pmResources.Properties.Resources.STR_INITIAL_CAPITAL, theReportFormatter.FormatCurrency(mPortfolio.InitialCapital), theReportFormatter.FormatInvariant(mPortfolio.InitialCapital)})
        dtSettings.Rows.Add(New Object() {4005, pmResources.Properties.Resources.STR_BASE_CURRENCY, mPortfolio.BaseCurrency, "0"})
        If mPortfolio.RequireBreakThruForTrigger Then
            dtSettings.Rows.Add(New Object() {4006, pmResources.Properties.Resources.STR_LIMIT_AND_STOP_TRIGGERS, pmResources.Properties.Resources.STR_ENABLED, "1"})
        Else
            dtSettings.Rows.Add(New Object() {4006, pmResources.Properties.Resources.STR_LIMIT_AND_STOP_TRIGGERS, pmResources.Properties.Resources.STR_DISABLED, "0"})
        End If
        If mPortfolio.ForceReversal Then
            dtSettings.Rows.Add(New Object() {4007, pmResources.Properties.Resources.STR_REVERSING_TRADES, pmResources.Properties.Resources.STR_ENABLED, "1"})
        Else
            dtSettings.Rows.Add(New Object() {4007, pmResources.Properties.Resources.STR_REVERSING_TRADES, pmResources.Properties.Resources.STR_DISABLED, "0"})
        End If
        ' The annual rate is kept as a percent figure. A rate of 2.5 is divided by 100 to 0.025
        ' before FormatPercentage shows it, while Value2 keeps 2.5.
        dtSettings.Rows.Add(New Object() {4008, pmResources.Properties.Resources.STR_RISK_FREE_RATE, theReportFormatter.FormatPercentage(mPortfolio.RiskFreeRateAnnual / 100), theReportFormatter.FormatInvariant(mPortfolio.RiskFreeRateAnnual)})
        ' Value shows the Sharpe period's localized name, and Value2 stores its numeric form.
        dtSettings.Rows.Add(New Object() {4009, pmResources.Properties.Resources.STR_SHARPE_PERIOD, mPortfolio.SharpePeriod.ToLocalizedString, theReportFormatter.FormatInvariant(mPortfolio.SharpePeriod.AsNumeric)})

        dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})
        ' Portfolio constraints
        portfolioConstraints = mPortfolio.ConstraintDesc
        ' A portfolio without constraint descriptions gets one None row. Otherwise there is a
        ' header row with empty Value, followed by one 4011 row per description.
        If portfolioConstraints Is Nothing Then
            dtSettings.Rows.Add(New Object() {4010, pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINTS, pmResources.Properties.Resources.STR_NONE, "0"})
        Else
            dtSettings.Rows.Add(New Object() {4010, pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINTS, (String.Empty), "0"})
            For Each ctnt As String In portfolioConstraints
                ' Splits at the last colon, so "Max Positions: 5" becomes Name "Max Positions" and
                ' Value " 5", keeping the leading space. A description with no colon goes wholly
                ' into Name, with an empty Value.
                Dim colonLoc As Integer = ctnt.LastIndexOf(":"c)
                If colonLoc = -1 Then
                    firstColVal = ctnt
                    secColVal = String.Empty
                Else
                    firstColVal = (ctnt.Substring(0, colonLoc))
                    secColVal = ctnt.Substring(colonLoc + 1)
                End If
                dtSettings.Rows.Add(New Object() {4011, firstColVal, secColVal, "0"})
            Next

        End If

        ' Portfolio stop strategy settings
        dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})
        ' A Nothing stop list and an empty one are treated alike and produce a single None row.
        If mPortfolio.PortfolioStops Is Nothing OrElse mPortfolio.PortfolioStops.Count = 0 Then
            dtSettings.Rows.Add(New Object() {4012, pmResources.Properties.Resources.STR_PORTFOLIO_STOP_STRATEGY, pmResources.Properties.Resources.STR_NONE, "0"})
        Else
            dtSettings.Rows.Add(New Object() {4012, pmResources.Properties.Resources.STR_PORTFOLIO_STOP_STRATEGY, (String.Empty), "0"})

            For Each pfStops As pcPortfolioStop In mPortfolio.PortfolioStops
                Dim pcParams As IEnumerable(Of pcParameter) = pfStops.Parameters
                If Not (pcParams Is Nothing) Then
                    ' The stop's name goes in Name on its first parameter row only; later rows
                    ' leave Name empty so the stop reads as one block. A stop whose Parameters is
                    ' Nothing adds no rows.
                    str = pfStops.Name
                    For Each pcParamVal As pcParameter In pcParams
                        dtSettings.Rows.Add(New Object() {4013, str, pcParamVal.Name, Me.GetParameterInvariantString(pcParamVal.Type, pcParamVal.Value, theReportFormatter)})
                        If Not String.IsNullOrEmpty(str) Then
                            str = String.Empty
                        End If
                    Next
                End If
            Next

        End If

        ' One price provider serves every instrument list below. Its persistent connection is
        ' opened for each group that has lists and closed after that group's lists are done.
        Dim symbolSrc As dspPrice = New dspPrice(True) ' Use for the instrument query

        Dim sessionDsp As New dspSession

        ' Each strategy group adds a block covering its name, asset class, bar limit, commission,
        ' slippage, pyramiding, trade size, strategies with parameters, money management, data
        ' series, instrument lists, interval and ranking, closed by a separator.
        For groupCount As Integer = 0 To mPortfolio.StrategyGroups.Count - 1
            mySystemGroup = mPortfolio.StrategyGroups.Item(groupCount)
            dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})
            dtSettings.Rows.Add(New Object() {4014, pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_STRATEGY_GROUP, (String.Empty), "0"})
            dtSettings.Rows.Add(New Object() {4015, spacer & pmResources.Properties.Resources.STR_NAME, mySystemGroup.Name, "0"})

            Dim CommissionUnits As String = ""
            ' The asset class picks both the display name and the unit word used in the
            ' per-contract commission text. Any class other than future or equity is shown as
            ' forex.
            Select Case mySystemGroup.Settings.AssetClass
                Case AssetClass.Future
                    str = pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FUTURES
                    CommissionUnits = pmResources.Properties.Resources.STR_PER_CONTRACT
                Case AssetClass.Equity
                    str = pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_EQUITIES
                    CommissionUnits = pmResources.Properties.Resources.STR_PER_SHARE
                Case Else
                    str = pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FOREX
                    CommissionUnits = pmResources.Properties.Resources.STR_PER_UNIT
            End Select
            ' Value2 carries the asset class in invariant form, so readers get the class value
            ' rather than its translated name.
            dtSettings.Rows.Add(New Object() {4016, spacer & pmResources.Properties.Resources.STR_ASSERT_CLASS, str, theReportFormatter.FormatInvariant(mySystemGroup.Settings.AssetClass)})
            dtSettings.Rows.Add(New Object() {4017, spacer & pmResources.Properties.Resources.STR_MAX_BARS_REFERENCED, mySystemGroup.Settings.MaxBars, theReportFormatter.FormatInvariant(mySystemGroup.Settings.MaxBars)})
            ' Look-inside-bar appears only when enabled. Its Value2 is the compression as an
            ' integer and the resolution, joined by a colon.
            If mySystemGroup.LookInsideBarEnabled Then
                dtSettings.Rows.Add(New Object() {4018, spacer & pmResources.Properties.Resources.STR_LOOK_INSIDE_BAR, mySystemGroup.Settings.LookInsideBarCfg.ToString, theReportFormatter.FormatInvariant(CInt(mySystemGroup.Settings.LookInsideBarCfg.Compression)) & ":" & theReportFormatter.FormatInvariant(mySystemGroup.Settings.LookInsideBarCfg.Resolution)})
            End If
            ' the rest of the settings are managed settings - leaving for now
            Select Case mySystemGroup.Settings.Commission.CommissionMethod
                ' Commission rows are added only when the relevant amount or percent is above
                ' zero, so a zero commission adds no row. Value2 has three colon-separated parts:
                ' the amount (the percent for Percent), a method code, and a third part. The method
                ' codes are 1 for PerFuture, 0 for PerContract, 2 for Percent, 3 for
                ' PerFutureAndPercent and 4 for MaxPerFutureAndPercent.
                Case pmData.enumCommissionMethod.PerFuture
                    If mySystemGroup.Settings.Commission.Amount > 0 Then
                        str = String.Format("{0} {1}", theReportFormatter.FormatCurrency(mySystemGroup.Settings.Commission.Amount), pmResources.Properties.Resources.STR_PER_TRADE)
                        secColVal = String.Format("{0}:{1}:{2}", theReportFormatter.FormatInvariant(mySystemGroup.Settings.Commission.Amount), theReportFormatter.FormatInvariant(1), theReportFormatter.FormatInvariant(mySystemGroup.Settings.AssetClass))
                        dtSettings.Rows.Add(New Object() {4019, spacer & pmResources.Properties.Resources.STR_COMMISSIONS, (str), secColVal})
                    End If

                Case pmData.enumCommissionMethod.PerContract
                    If mySystemGroup.Settings.Commission.Amount > 0 Then
                        str = String.Format("{0} {1}", theReportFormatter.FormatCurrency(mySystemGroup.Settings.Commission.Amount), CommissionUnits)
                        secColVal = String.Format("{0}:{1}:{2}", theReportFormatter.FormatInvariant(mySystemGroup.Settings.Commission.Amount), theReportFormatter.FormatInvariant(0), theReportFormatter.FormatInvariant(mySystemGroup.Settings.AssetClass))
                        dtSettings.Rows.Add(New Object() {4019, spacer & pmResources.Properties.Resources.STR_COMMISSIONS, (str), secColVal})
                    End If

                Case pmData.enumCommissionMethod.Percent
                    If mySystemGroup.Settings.Commission.Percent > 0 Then
                        str = String.Format("{0}{1}", theReportFormatter.FormatPercentage(mySystemGroup.Settings.Commission.Percent), pmResources.Properties.Resources.STR_PCT_TRADE_AMOUNT)
                        secColVal = String.Format("{0}:{1}:{2}", theReportFormatter.FormatInvariant(mySystemGroup.Settings.Commission.Percent), theReportFormatter.FormatInvariant(2), theReportFormatter.FormatInvariant(mySystemGroup.Settings.AssetClass))
                        dtSettings.Rows.Add(New Object() {4019, spacer & pmResources.Properties.Resources.STR_COMMISSIONS, (str), secColVal})
                    End If

                ' For this method and the next, the third Value2 part is the commission percent,
                ' whereas the three single-value methods put the asset class there. A row is added
                ' when either the amount or the percent is above zero.
                Case pmData.enumCommissionMethod.PerFutureAndPercent
                    If mySystemGroup.Settings.Commission.Amount > 0 Or mySystemGroup.Settings.Commission.Percent > 0 Then
                        str = String.Format(pmResources.Properties.Resources.STR_PER_TRADE_PCT_AMOUNT, theReportFormatter.FormatCurrency(mySystemGroup.Settings.Commission.Amount), theReportFormatter.FormatPercentage(mySystemGroup.Settings.Commission.Percent))
                        secColVal = String.Format("{0}:{1}:{2}", theReportFormatter.FormatInvariant(mySystemGroup.Settings.Commission.Amount), theReportFormatter.FormatInvariant(3), theReportFormatter.FormatInvariant(mySystemGroup.Settings.Commission.Percent))
                        dtSettings.Rows.Add(New Object() {4019, spacer & pmResources.Properties.Resources.STR_COMMISSIONS, (str), secColVal})
                    End If

                Case pmData.enumCommissionMethod.MaxPerFutureAndPercent
                    If mySystemGroup.Settings.Commission.Amount > 0 Or mySystemGroup.Settings.Commission.Percent > 0 Then
                        str = String.Format(pmResources.Properties.Resources.STR_MAX_PER_TRADE_PCT_AMOUNT, theReportFormatter.FormatCurrency(mySystemGroup.Settings.Commission.Amount), theReportFormatter.FormatPercentage(mySystemGroup.Settings.Commission.Percent))
                        secColVal = String.Format("{0}:{1}:{2}", theReportFormatter.FormatInvariant(mySystemGroup.Settings.Commission.Amount), theReportFormatter.FormatInvariant(4), theReportFormatter.FormatInvariant(mySystemGroup.Settings.Commission.Percent))
                        dtSettings.Rows.Add(New Object() {4019, spacer & pmResources.Properties.Resources.STR_COMMISSIONS, (str), secColVal})
                    End If

            End Select
            ' Slippage Value2 is the amount followed by 1 for per trade or 0 for per contract.
            ' Zero slippage adds no row.
            If mySystemGroup.Settings.Slippage.Amount > 0 Then
                str = String.Format("{0} {1}", theReportFormatter.FormatCurrency(mySystemGroup.Settings.Slippage.Amount), If(mySystemGroup.Settings.Slippage.IsPerTrade, pmResources.Properties.Resources.STR_PER_TRADE, pmResources.Properties.Resources.STR_PER_CONTRACT))
                secColVal = String.Format("{0}:{1}", theReportFormatter.FormatInvariant(mySystemGroup.Settings.Slippage.Amount), If(mySystemGroup.Settings.Slippage.IsPerTrade, theReportFormatter.FormatInvariant(1), theReportFormatter.FormatInvariant(0)))
                dtSettings.Rows.Add(New Object() {4020, spacer & pmResources.Properties.Resources.STR_SLIPPAGE, (str), secColVal})
            End If
            ' Pyramiding adds two rows: 4021 with the maximum orders in one direction and 4022
            ' with the maximum position size. Without pyramiding, neither row appears.
            If mySystemGroup.Settings.AllowPyramid Then
                str = String.Format(pmResources.Properties.Resources.STR_ORDERS_SAME_DIRECTION_FORMAT, mySystemGroup.Settings.PosLimMaxOrders)
                dtSettings.Rows.Add(New Object() {4021, spacer & pmResources.Properties.Resources.STR_PYRAMIDING, (str), theReportFormatter.FormatInvariant(mySystemGroup.Settings.PosLimMaxOrders)})
                str = String.Format(spacer & pmResources.Properties.Resources.STR_PYRAMIDING_MAX_POSITION_SIZE, mySystemGroup.Settings.PosLimMaxSize)
                dtSettings.Rows.Add(New Object() {4022, String.Empty, (str), theReportFormatter.FormatInvariant(mySystemGroup.Settings.PosLimMaxSize)})
            End If

            ' A fixed size stores just the quantity in Value2. A dollar-based size stores amount,
            ' minimum and round-down step joined by colons, for example 10000:1000:100 for the
            ' values shown in the comment below.
            If mySystemGroup.Settings.TradeSize.IsFixed Then
                str = String.Format(pmResources.Properties.Resources.STR_TRADE_SIZE_FIXED_AMOUNT_FORMAT, mySystemGroup.Settings.TradeSize.Quantity)
                dtSettings.Rows.Add(New Object() {4023, spacer & pmResources.Properties.Resources.STR_TRADE_SIZE, (str), theReportFormatter.FormatInvariant(mySystemGroup.Settings.TradeSize.Quantity)})
            Else
                str = String.Format(pmResources.Properties.Resources.STR_TRADE_SIZE_DOLLARS_PER_TRADE_FORMAT, mySystemGroup.Settings.TradeSize.Quantity, mySystemGroup.Settings.TradeSize.MinQuantity, mySystemGroup.Settings.TradeSize.RoundDownTo)
                secColVal = String.Format("{0}:{1}:{2}", theReportFormatter.FormatInvariant(mySystemGroup.Settings.TradeSize.Quantity), theReportFormatter.FormatInvariant(mySystemGroup.Settings.TradeSize.MinQuantity), theReportFormatter.FormatInvariant(mySystemGroup.Settings.TradeSize.RoundDownTo))
                dtSettings.Rows.Add(New Object() {4024, spacer & pmResources.Properties.Resources.STR_TRADE_SIZE, (str), secColVal})
                '"Amount: $10,000 Min: $1,000 Round Down By: 100"
            End If

            dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})

            ' Each strategy adds a header row, its parameter rows and a separator.
            For strategyCount As Integer = 0 To mySystemGroup.StrategyCount - 1
                Dim mySystemStrategy As pcStrategy = mySystemGroup.Strategy(strategyCount)
                dtSettings.Rows.Add(New Object() {4025, pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_STRATEGY, (String.Empty), "0"})
                If Not mySystemStrategy.Parameters Is Nothing AndAlso mySystemStrategy.Parameters.Count > 0 Then

                    ' The indented strategy name appears in Name on the first parameter row only;
                    ' later parameters of the same strategy leave Name empty.
                    Dim firstTime = True

                    For Each param As pcParameter In mySystemStrategy.Parameters
                        firstColVal = String.Empty
                        If firstTime Then
                            firstColVal = String.Concat(indent, mySystemGroup.Strategy(strategyCount).StrategyName)
                            firstTime = False
                        End If
                        ' Value holds the parameter name and Value2 its typed invariant value,
                        ' such as N: followed by the number for a numeric parameter.
                        dtSettings.Rows.Add(New Object() {4026, firstColVal, param.Name, Me.GetParameterInvariantString(param.Type, param.Value, theReportFormatter)})
                    Next
                Else  ' Make sure do not throw errors when params do not have any values
                    ' A strategy without parameters still gets one row with its name, so it still
                    ' appears in the list.
                    dtSettings.Rows.Add(New Object() {4026, String.Concat(indent, mySystemGroup.Strategy(strategyCount).StrategyName), String.Empty, "0"})
                End If
                dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})
            Next
            ' unmanaged money management
            If (Not mySystemGroup.MonentMgmtComponent Is Nothing) AndAlso mySystemGroup.MonentMgmtComponent.MMType > 0 Then
                ' Money management is listed only when a component exists and its MMType is above
                ' 0; otherwise a single None row is written. Parameter rows follow the strategy
                ' pattern, with the component name on the first row only.
                dtSettings.Rows.Add(New Object() {4027, pmResources.Properties.Resources.STR_MONEY_MANAGEMENT, (String.Empty), "0"})
                If Not mySystemGroup.MonentMgmtComponent.MMParameters Is Nothing Then
                    For j As Integer = 0 To mySystemGroup.MonentMgmtComponent.MMParameters.Length - 1
                        firstColVal = String.Empty
                        If j = 0 Then firstColVal = indent & mySystemGroup.MonentMgmtComponent.Name
                        dtSettings.Rows.Add(New Object() {4028, firstColVal, mySystemGroup.MonentMgmtComponent.MMParameters(j).Name, Me.GetParameterInvariantString(mySystemGroup.MonentMgmtComponent.MMParameters(j).Type, mySystemGroup.MonentMgmtComponent.MMParameters(j).Value, theReportFormatter)})
                    Next
                Else
                    dtSettings.Rows.Add(New Object() {4028, indent & mySystemGroup.MonentMgmtComponent.Name, String.Empty, "0"})
                End If
            Else
                dtSettings.Rows.Add(New Object() {4027, pmResources.Properties.Resources.STR_MONEY_MANAGEMENT, pmResources.Properties.Resources.STR_NONE, "0"})
            End If

            ' deal with the data series - if they were selected 
            Dim dspSystemGroup As dspSystemGroup = thePortfolio.FindStrategyGroup(mySystemGroup.GroupID)

            ' Additional Data Series and referenceSeries can be handled in the same section. we comment this differently if the system 
            ' is a ranking system and used to be a reference series but we still process it as a reference series for reporting purposes
            If Not dspSystemGroup.ReferenceSeries Is Nothing AndAlso dspSystemGroup.ReferenceSeries.Length > 0 Then
                dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})
                dtSettings.Rows.Add(New Object() {4029, pmResources.Properties.Resources.STR_ADDITIONAL_DATA_SERIES, (String.Empty), "0"})
                For Each DspReferenceSeries As pmStruct.pmData.ReferenceSeriesRecord In dspSystemGroup.ReferenceSeries
                    ' Each extra data series gets a 4030 row. Name holds its data index, Value is
                    ' 1 when the series overrides the group interval and 0 when it uses the
                    ' default, and Value2 holds the interval.
                    firstColVal = theReportFormatter.FormatInvariant(DspReferenceSeries.DataIndex)
                    If DspReferenceSeries.OverrideDefaultInterval Then
                        ' select the interval
                        secColVal = theReportFormatter.FormatInvariant(1)
                        str = theReportFormatter.FormatInvariant(DspReferenceSeries.Compression)
                        ' Minute and second intervals store the invariant compression value, a
                        ' colon and the Minutes value. Other compressions store the compression
                        ' alone.
                        If DspReferenceSeries.Compression = pmData.enumCompressionTypes.Minute Or DspReferenceSeries.Compression = pmData.enumCompressionTypes.Second Then str = str & ":" & theReportFormatter.FormatInvariant(DspReferenceSeries.Minutes)
                    Else
                        secColVal = theReportFormatter.FormatInvariant(0)
                        str = pmResources.Properties.Resources.STR_ADDITIONAL_DATA_SERIES_INTERVAL
                    End If
                    dtSettings.Rows.Add(New Object() {4030, firstColVal, secColVal, str})
                    ' A 4031 row then says where the series' symbols come from. Value2 is 1 when
                    ' it follows the trading instrument; otherwise Value2 is 0 and the row shows
                    ' either the reference symbol or a list of per-instrument pairs.
                    firstColVal = theReportFormatter.FormatInvariant(DspReferenceSeries.DataIndex)
                    secColVal = String.Format(pmResources.Properties.Resources.STR_FIXED_DATA_SYMBOL_FORMAT, DspReferenceSeries.DataIndex)  'Data1 - 
                    If DspReferenceSeries.UseTradingInstrument Then
                        secColVal += pmResources.Properties.Resources.STR_FIXED_DATA_SYMBOL_DATA1
                        dtSettings.Rows.Add(New Object() {4031, firstColVal, secColVal, "1"})
                    Else
                        ' The default reference symbol is shown unless at least one
                        ' instrument-based entry has UseDefault set to False. With no such entries
                        ' at all, the default is kept.
                        Dim useDefault As Boolean = True

                        If Not DspReferenceSeries.InstBasedReference Is Nothing Then
                            ' check to see if any of the Instrument based Reference settings are not default
                            For Each ibRef As pmStruct.pmData.InstrumentBasedReferenceInstrumentRecord In DspReferenceSeries.InstBasedReference
                                If ibRef.UseDefault = False Then
                                    useDefault = False
                                    Exit For
                                End If
                            Next
                        End If
                        If useDefault Then
                            secColVal = secColVal + DspReferenceSeries.ReferenceSymbol
                            dtSettings.Rows.Add(New Object() {4031, firstColVal, secColVal, "0"})
                        Else
                            ' With custom mappings, a 4031 row with empty Value is followed by one
                            ' row per mapping, each showing the trading symbol and the reference
                            ' symbol joined by " - ".
                            secColVal = String.Format(pmResources.Properties.Resources.STR_CUSTOM_DATA_SYMBOL_FORMAT, DspReferenceSeries.DataIndex)
                            dtSettings.Rows.Add(New Object() {4031, firstColVal, String.Empty, "0"})
                            For Each IbReference As pmStruct.pmData.InstrumentBasedReferenceInstrumentRecord In DspReferenceSeries.InstBasedReference
                                dtSettings.Rows.Add(New Object() {4031, String.Empty, IbReference.TradingSymbol & " - " & IbReference.ReferenceSymbol, "0"})
                            Next
                        End If
                    End If


                Next
            End If

            ' Instrument list
            Dim dspInstumentLists() As dspInstrumentList = dspSystemGroup.InstrumentLists

            If Not dspInstumentLists Is Nothing Then
                ' Opened once for all of this group's lists, since GetPriceID is called for each
                ' instrument below.
                symbolSrc.OpenPersistentConnection()
                For instListCount As Integer = 0 To dspInstumentLists.Length - 1
                    dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})
                    dtSettings.Rows.Add(New Object() {4032, pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_INSTRUMENT_LIST, (String.Empty), "0"})
                    dtSettings.Rows.Add(New Object() {4033, spacer & pmResources.Properties.Resources.STR_NAME, dspInstumentLists(instListCount).DetailName, "0"})
                    Dim dspInstruments() As pmStruct.pmData.InstrumentRecord = dspInstumentLists(instListCount).Instruments
                    If Not dspInstruments Is Nothing Then
                        ' Instruments are grouped by the session template of their price series.
                        ' SortedList keeps the resulting rows ordered by template name.
                        Dim sessionGroundedInstruments As SortedList(Of String, List(Of String)) = New SortedList(Of String, List(Of String))
                        For instCount As Integer = 0 To dspInstruments.Length - 1
                            Select Case dspInstruments(instCount).InstrumentCategory
                                Case pmData.InstrumentType.Futures
                                    If Not instrumentAssetClasses.Contains(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FUTURES) Then
                                        instrumentAssetClasses.Add(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FUTURES)
                                    End If
                                Case pmData.InstrumentType.ETF, pmData.InstrumentType.Stock
                                    If Not instrumentAssetClasses.Contains(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_EQUITIES) Then
                                        instrumentAssetClasses.Add(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_EQUITIES)
                                    End If
                                Case pmData.InstrumentType.Forex
                                    If Not instrumentAssetClasses.Contains(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FOREX) Then
                                        instrumentAssetClasses.Add(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FOREX)
                                    End If
                                Case pmData.InstrumentType.Index
                                Case pmData.InstrumentType.Cash
                            End Select
                            'need to get the price ID
                            Dim symbolRowID As Integer = symbolSrc.GetPriceID(dspInstruments(instCount).ID, dspSystemGroup.CompressionID, dspSystemGroup.IntraDayMinutes, dspSystemGroup.VolumeType, True)
                            ' The price ID for the group's compression, interval and volume type
                            ' selects the session template name, which becomes the grouping key.
                            Dim symbolSessionTemplateName As String = dspSystemGroup.GetSessionsTemplateName(symbolRowID)
                            If Not sessionGroundedInstruments.ContainsKey(symbolSessionTemplateName) Then
                                sessionGroundedInstruments.Add(symbolSessionTemplateName, New List(Of String))
                            End If
                            sessionGroundedInstruments(symbolSessionTemplateName).Add(dspInstruments(instCount).Symbol)

                        Next
                        ' One 4034 row per session template: Name is the template name and Value
                        ' holds the symbols joined with ", ".
                        For Each ssnSymbols As KeyValuePair(Of String, List(Of String)) In sessionGroundedInstruments
                            Dim sessionName As String = If(String.IsNullOrEmpty(ssnSymbols.Key), String.Empty, ssnSymbols.Key)
                            Dim listOfSymbols As StringBuilder = New StringBuilder(255)
                            For Each symbol As String In ssnSymbols.Value
                                listOfSymbols.Append(symbol).Append(", ")
                            Next
                            ' Drops the final ", ". A list is created only when a symbol is about
                            ' to be added to it, so each list has at least one symbol and the
                            ' builder holds at least two characters here.
                            listOfSymbols.Length -= 2
                            dtSettings.Rows.Add(New Object() {4034, sessionName, listOfSymbols, "0"})
                        Next
                    End If
                Next

                symbolSrc.ClosePersistentConnection()
            End If

            ' Add Compression and interval to the table
            defaultIntervalStr = theReportFormatter.FormatInvariant(mySystemGroup.Compression)
            ' Minute and second bars add the bar size after ": "; other compressions show only the
            ' compression value.
            If (mySystemGroup.DataCompression = pmData.enumCompressionTypes.Minute) Or (mySystemGroup.DataCompression = pmData.enumCompressionTypes.Second) Then
                defaultIntervalStr = defaultIntervalStr & ": " & theReportFormatter.FormatInvariant(mySystemGroup.IntradayMinutes)
            End If
            dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})
            dtSettings.Rows.Add(New Object() {4035, pmResources.Properties.Resources.STR_REPORT_INTERVAL, (defaultIntervalStr), "0"})
            If (mySystemGroup.DataCompression = pmData.enumCompressionTypes.Minute) Or (mySystemGroup.DataCompression = pmData.enumCompressionTypes.Second) Then
                ' This row exists only for minute and second bars. Volume type 1 is shown as trade
                ' volume with Value2 1, and any other value as tick count with Value2 0.
                If mySystemGroup.VolumeType = 1 Then
                    dtSettings.Rows.Add(New Object() {4036, String.Empty, (pmResources.Properties.Resources.STR_REPORT_TRADE_VOLUME), "1"})
                Else
                    dtSettings.Rows.Add(New Object() {4036, String.Empty, (pmResources.Properties.Resources.STR_REPORT_TRADE_VOLUME_TICK_COUNT), "0"})
                End If
            End If
            dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})
            ' Ranking
            Dim ranks As pmData.RankingStrategy = mySystemGroup.GroupRankingStrategy
            ' A ComponentID of 0 means the group has no ranking strategy, which gives a single
            ' None row.
            If ranks.ComponentID = 0 Then
                dtSettings.Rows.Add(New Object() {4037, pmResources.Properties.Resources.STR_RANKING, pmResources.Properties.Resources.STR_NONE, "0"})
            Else
                dtSettings.Rows.Add(New Object() {4037, pmResources.Properties.Resources.STR_RANKING, String.Empty, "0"})
                Dim selectexpr As String = String.Empty
                If ranks.FilterMethod = pmData.FilterMethodType.Percentile Then
                    selectexpr = String.Format(pmResources.Properties.Resources.STR_REPORT_RANKED_BY_PERCENTILE, PortfolioMaestro.StringUtils.Ordinal(CInt(ranks.FilterLimit)))
                Else
                    selectexpr = String.Format(pmResources.Properties.Resources.STR_REPORT_RANKED_BY_RANK, ranks.FilterLimit)
                End If
                dtSettings.Rows.Add(New Object() {4038, spacer & pmResources.Properties.Resources.STR_NAME, ranks.ComponentName, "0"})
                ' Value holds the filter method and Value2 the filter limit, both in invariant
                ' form.
                dtSettings.Rows.Add(New Object() {4039, spacer & pmResources.Properties.Resources.STR_REPORT_RANKING_SELECTION, theReportFormatter.FormatInvariant(ranks.FilterMethod), theReportFormatter.FormatInvariant(ranks.FilterLimit)})
                dtSettings.Rows.Add(New Object() {4040, spacer & pmResources.Properties.Resources.STR_REPORT_RANKING_DLL_FORMAT, ranks.DLLName, "0"})
                dtSettings.Rows.Add(New Object() {4041, spacer & pmResources.Properties.Resources.STR_REPORT_RANKING_CLASS, ranks.DLLClass, "0"})
                str = String.Format(pmResources.Properties.Resources.STR_REPORT_RANKING_FREQUENCY_FORMAT, dspBase.PriceInterval(ranks.Compression, ranks.MinuteBars))
                ' The frequency and calculation-basis rows show a readable interval from
                ' dspBase.PriceInterval and store the compression and minute bars, joined by a
                ' colon, in Value2.
                dtSettings.Rows.Add(New Object() {4042, String.Empty, (str), String.Concat(theReportFormatter.FormatInvariant(ranks.Compression), ":", theReportFormatter.FormatInvariant(ranks.MinuteBars))})
                str = String.Format(pmResources.Properties.Resources.STR_REPORT_RANKING_CALCULATION_BASIS, dspBase.PriceInterval(ranks.CalcCompression, ranks.CalcMinuteBars))
                dtSettings.Rows.Add(New Object() {4043, String.Empty, (str), String.Concat(theReportFormatter.FormatInvariant(ranks.CalcCompression), ":", theReportFormatter.FormatInvariant(ranks.CalcMinuteBars))})
                If (Not mySystemGroup.RankingParameters Is Nothing) AndAlso (mySystemGroup.RankingParameters.Length > 0) Then
                    For i As Integer = 0 To mySystemGroup.RankingParameters.Length - 1
                        str = String.Concat(mySystemGroup.RankingParameters(i).Name, ": ", Convert.ToString(mySystemGroup.RankingParameters(i).Value))
                        ' Ranking parameters use the same Name and typed Value2 form as strategy
                        ' parameters.
                        dtSettings.Rows.Add(New Object() {4044, String.Empty, mySystemGroup.RankingParameters(i).Name, Me.GetParameterInvariantString(mySystemGroup.RankingParameters(i).Type, mySystemGroup.RankingParameters(i).Value, theReportFormatter)})

                    Next
                End If
            End If
            dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})

        Next

        Dim excludedInstDesc As String
        excludedInstDesc = mPortfolio.ExcludedInstrumentDesc
        ' The excluded-instrument text is one string. Categories are separated by "||", and inside
        ' each category the name comes first, followed by its instruments, all separated by "|".
        If excludedInstDesc <> String.Empty Then
            dtSettings.Rows.Add(New Object() {0, String.Empty, String.Empty, "0"})
            dtSettings.Rows.Add(New Object() {4047, pmResources.Properties.Resources.STR_REPORT_EXCLUDED_INSTRUMENTS, String.Empty, "0"})
            ' run through the string and put list the category and instruments for each category. Category and instrument are separated by "|"
            ' and instrument pairs are separated by "||"
            Dim excludHeaders() As String = excludedInstDesc.Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries)
            For Each catStr As String In excludHeaders
                Dim catInstrum As String()
                catInstrum = catStr.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                Dim instCount As Integer = 0
                Dim instList As String = String.Empty

                ' Instruments are written ten to a row. With 12 instruments in a category, the
                ' first row holds the category name and ten symbols, and the second row has an
                ' empty Name and the remaining two.
                For i As Integer = 1 To catInstrum.Length - 1
                    instList &= catInstrum(i) & ","
                    instCount += 1
                    If instCount >= 10 Then
                        instList = instList.Substring(0, instList.Length - 1) 'Remove last comma
                        dtSettings.Rows.Add(New Object() {4048, String.Concat(indent, catInstrum(0)), instList, "0"})
                        ' Clearing the category name after the first full row leaves later rows of
                        ' the same category with an empty Name.
                        catInstrum(0) = String.Empty
                        instList = String.Empty
                        instCount = 0
                    End If
                Next
                ' Writes any leftover instruments. A category with nothing after its name adds no
                ' row.
                If instCount > 0 Then
                    instList = instList.Substring(0, instList.Length - 1) 'Remove last comma
                    dtSettings.Rows.Add(New Object() {4048, String.Concat(indent, catInstrum(0)), instList, "0"})
                End If
            Next

        End If

        Return dtSettings
    End Function
    ''' <summary>
    ''' Encodes a parameter value with a type prefix so readers can restore its type. Numeric values
    ''' become "N:" and the invariant number, flags become "B:1" or "B:0", and every other type
    ''' becomes "S:" followed by the text. For example, a True flag gives "B:1". CDbl and CBool
    ''' throw if the value cannot be converted.
    ''' </summary>
    Private Function GetParameterInvariantString(ByVal t As pmStruct.pmData.enumParamType, ByVal val As Object, ByVal theReportFormatter As pmReports.ReportFormatter) As String
        Dim invariantValStr As String = String.Empty
        Select Case t
            Case pmStruct.pmData.enumParamType.value
                invariantValStr = "N:" & theReportFormatter.FormatInvariant(CDbl(val))
            Case pmStruct.pmData.enumParamType.flag
                If CBool(val) Then invariantValStr = "B:1" Else invariantValStr = "B:0"
            Case Else
                invariantValStr = "S:" & CStr(val)
        End Select

        Return invariantValStr

    End Function
    ''' <summary>
    ''' Builds the Settings table in a three-column layout: Name, Value, and a numeric ValueDec that
    ''' holds a figure only for initial capital and the risk-free rate and 0 elsewhere. It walks the
    ''' same sections as MakeSettingsTable but writes every value as display text. Parameters appear
    ''' as "name: value", section headers sit on rows of their own, a None row goes under each empty
    ''' section, and each group ends with a scaling row.
    ''' </summary>
    Private Function MakeSettingsTable_old(ByVal thePortfolio As dspPortfolio, ByVal theReportFormatter As pmReports.ReportFormatter, Optional ByVal walkForwardResults() As PortfolioResults = Nothing) As DataTable
        Const spacer = "   "
        Dim str As String, firstColVal As String, secColVal As String
        Dim defaultIntervalStr As String
        Dim indent As String = "    "
        Dim mySystemGroup As pcGroup
        Dim portfolioConstraints() As String
        Dim instrumentAssetClasses As List(Of String) = New List(Of String)  ' List of asset classes in the portfolio

        Dim dtSettings As New DataTable("Settings")

        dtSettings.Columns.Add("Name", GetType(System.String))
        dtSettings.Columns.Add("Value", GetType(System.String))
        dtSettings.Columns.Add("ValueDec", GetType(System.Double))

        dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_REPORT_PORTFOLIO_NAME, (mPortfolio.Name), 0})
        dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_REPORT_CREATED_USING_SFTW, "Portfolio Maestro " & dspTradeStation.TSVersion, 0})
        If mPortfolio.Equity.EquityBarCount = 0 Then
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_REPORT_START_DATE, (pmResources.Properties.Resources.STR_REPORT_NO_BARS_IN_BACKTEST), 0})
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_REPORT_END_DATE, pmResources.Properties.Resources.STR_REPORT_NO_BARS_IN_BACKTEST, 0})
        Else
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_REPORT_START_DATE, theReportFormatter.Format(mPortfolio.BacktestingRange.StartDate), 0})
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_REPORT_END_DATE, theReportFormatter.Format(mPortfolio.BacktestingRange.EndDate), 0})
        End If
        dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_INITIAL_CAPITAL, theReportFormatter.FormatCurrency(mPortfolio.InitialCapital), mPortfolio.InitialCapital})
        dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_BASE_CURRENCY, mPortfolio.BaseCurrency, 0})
        If mPortfolio.RequireBreakThruForTrigger Then
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_LIMIT_AND_STOP_TRIGGERS, pmResources.Properties.Resources.STR_ENABLED, 0})
        Else
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_LIMIT_AND_STOP_TRIGGERS, pmResources.Properties.Resources.STR_DISABLED, 0})
        End If
        If mPortfolio.ForceReversal Then
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_REVERSING_TRADES, pmResources.Properties.Resources.STR_ENABLED, 0})
        Else
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_REVERSING_TRADES, pmResources.Properties.Resources.STR_DISABLED, 0})
        End If
        dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_RISK_FREE_RATE, theReportFormatter.FormatPercentage(mPortfolio.RiskFreeRateAnnual / 100), mPortfolio.RiskFreeRateAnnual})
        dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_SHARPE_PERIOD, mPortfolio.SharpePeriod.ToLocalizedString, 0})

        dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})
        ' Portfolio constraints
        dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINTS, String.Empty, 0})
        portfolioConstraints = mPortfolio.ConstraintDesc
        If Not portfolioConstraints Is Nothing Then
            For Each ctnt As String In portfolioConstraints
                Dim colonLoc As Integer = ctnt.LastIndexOf(":"c)
                If colonLoc = -1 Then
                    firstColVal = ctnt
                    secColVal = String.Empty
                Else
                    firstColVal = (ctnt.Substring(0, colonLoc))
                    secColVal = ctnt.Substring(colonLoc + 1)
                End If
                dtSettings.Rows.Add(New Object() {firstColVal, secColVal, 0})
            Next
        Else
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_NONE, (String.Empty), 0})
        End If

        ' Portfolio stop strategy settings
        dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})
        dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_PORTFOLIO_STOP_STRATEGY, (String.Empty), 0})
        If mPortfolio.PortfolioStops Is Nothing OrElse mPortfolio.PortfolioStops.Count = 0 Then
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_NONE, (String.Empty), 0})
        Else

            For Each pfStops As pcPortfolioStop In mPortfolio.PortfolioStops
                Dim pcParams As IEnumerable(Of pcParameter) = pfStops.Parameters
                If Not (pcParams Is Nothing) Then
                    str = pfStops.Name
                    For Each pcParamVal As pcParameter In pcParams
                        dtSettings.Rows.Add(New Object() {str, pcParamVal.Name & ": " & pcParamVal.ValueAsString, 0})
                        If Not String.IsNullOrEmpty(str) Then
                            str = String.Empty
                        End If
                    Next
                End If
            Next

        End If

        Dim symbolSrc As dspPrice = New dspPrice(True) ' Use for the instrument query

        Dim sessionDsp As New dspSession

        For groupCount As Integer = 0 To mPortfolio.StrategyGroups.Count - 1
            mySystemGroup = mPortfolio.StrategyGroups.Item(groupCount)
            dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_STRATEGY_GROUP, (String.Empty), 0})
            dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_NAME, mySystemGroup.Name, 0})

            Dim CommissionUnits As String = ""
            Select Case mySystemGroup.Settings.AssetClass
                Case AssetClass.Future
                    str = pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FUTURES
                    CommissionUnits = pmResources.Properties.Resources.STR_PER_CONTRACT
                Case AssetClass.Equity
                    str = pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_EQUITIES
                    CommissionUnits = pmResources.Properties.Resources.STR_PER_SHARE
                Case Else
                    str = pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FOREX
                    CommissionUnits = pmResources.Properties.Resources.STR_PER_UNIT
            End Select
            dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_ASSERT_CLASS, str, 0})
            dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_MAX_BARS_REFERENCED, mySystemGroup.Settings.MaxBars, 0})
            If mySystemGroup.LookInsideBarEnabled Then
                dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_LOOK_INSIDE_BAR, mySystemGroup.Settings.LookInsideBarCfg.ToString, 0})
            End If
            ' the rest of the settings are managed settings - leaving for now
            Select Case mySystemGroup.Settings.Commission.CommissionMethod
                Case pmData.enumCommissionMethod.PerFuture
                    If mySystemGroup.Settings.Commission.Amount > 0 Then
                        str = String.Format("{0} {1}", theReportFormatter.FormatCurrency(mySystemGroup.Settings.Commission.Amount), pmResources.Properties.Resources.STR_PER_TRADE)
                        dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_COMMISSIONS, (str), 0})
                    End If

                Case pmData.enumCommissionMethod.PerContract
                    If mySystemGroup.Settings.Commission.Amount > 0 Then
                        str = String.Format("{0} {1}", theReportFormatter.FormatCurrency(mySystemGroup.Settings.Commission.Amount), CommissionUnits)
                        dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_COMMISSIONS, (str), 0})
                    End If

                Case pmData.enumCommissionMethod.Percent
                    If mySystemGroup.Settings.Commission.Percent > 0 Then
                        str = String.Format("{0}{1}", theReportFormatter.FormatPercentage(mySystemGroup.Settings.Commission.Percent), pmResources.Properties.Resources.STR_PCT_TRADE_AMOUNT)
                        dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_COMMISSIONS, (str), 0})
                    End If

                Case pmData.enumCommissionMethod.PerFutureAndPercent
                    If mySystemGroup.Settings.Commission.Amount > 0 Or mySystemGroup.Settings.Commission.Percent > 0 Then
                        str = String.Format(pmResources.Properties.Resources.STR_PER_TRADE_PCT_AMOUNT, theReportFormatter.FormatCurrency(mySystemGroup.Settings.Commission.Amount), theReportFormatter.FormatPercentage(mySystemGroup.Settings.Commission.Percent))
                        dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_COMMISSIONS, (str), 0})
                    End If

                Case pmData.enumCommissionMethod.MaxPerFutureAndPercent
                    If mySystemGroup.Settings.Commission.Amount > 0 Or mySystemGroup.Settings.Commission.Percent > 0 Then
                        str = String.Format(pmResources.Properties.Resources.STR_MAX_PER_TRADE_PCT_AMOUNT, theReportFormatter.FormatCurrency(mySystemGroup.Settings.Commission.Amount), theReportFormatter.FormatPercentage(mySystemGroup.Settings.Commission.Percent))
                        dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_COMMISSIONS, (str), 0})
                    End If

            End Select
            If mySystemGroup.Settings.Slippage.Amount > 0 Then
                str = String.Format("${0} {1}", theReportFormatter.FormatCurrency(mySystemGroup.Settings.Slippage.Amount), If(mySystemGroup.Settings.Slippage.IsPerTrade, pmResources.Properties.Resources.STR_PER_TRADE, pmResources.Properties.Resources.STR_PER_CONTRACT))
                dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_SLIPPAGE, (str), 0})
            End If
            If mySystemGroup.Settings.AllowPyramid Then
                str = String.Format(pmResources.Properties.Resources.STR_ORDERS_SAME_DIRECTION_FORMAT, mySystemGroup.Settings.PosLimMaxOrders)
                dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_PYRAMIDING, (str), 0})
                str = String.Format(spacer & pmResources.Properties.Resources.STR_PYRAMIDING_MAX_POSITION_SIZE, mySystemGroup.Settings.PosLimMaxSize)
                dtSettings.Rows.Add(New Object() {String.Empty, (str), 0})
            End If

            If mySystemGroup.Settings.TradeSize.IsFixed Then
                str = String.Format(pmResources.Properties.Resources.STR_TRADE_SIZE_FIXED_AMOUNT_FORMAT, mySystemGroup.Settings.TradeSize.Quantity)
                dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_TRADE_SIZE, (str), 0})
            Else
                str = String.Format(pmResources.Properties.Resources.STR_TRADE_SIZE_DOLLARS_PER_TRADE_FORMAT, mySystemGroup.Settings.TradeSize.Quantity, mySystemGroup.Settings.TradeSize.MinQuantity, mySystemGroup.Settings.TradeSize.RoundDownTo)
                dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_TRADE_SIZE, (str), 0})
                '"Amount: $10,000 Min: $1,000 Round Down By: 100"
            End If
            dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})

            For strategyCount As Integer = 0 To mySystemGroup.StrategyCount - 1
                Dim mySystemStrategy As pcStrategy = mySystemGroup.Strategy(strategyCount)
                dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_STRATEGY, (String.Empty), 0})
                If Not mySystemStrategy.Parameters Is Nothing AndAlso mySystemStrategy.Parameters.Count > 0 Then

                    Dim firstTime = True

                    For Each param As pcParameter In mySystemStrategy.Parameters
                        firstColVal = String.Empty
                        If firstTime Then
                            firstColVal = String.Concat(indent, mySystemGroup.Strategy(strategyCount).StrategyName)
                            firstTime = False
                        End If
                        ' The parameter name and value are joined into one display string;
                        ' Convert.ToString formats the value with the current culture.
                        secColVal = param.Name & ": " & System.Convert.ToString(param.Value)
                        dtSettings.Rows.Add(New Object() {firstColVal, secColVal, 0})
                    Next
                Else  ' Make sure do not throw errors when params do not have any values
                    dtSettings.Rows.Add(New Object() {String.Concat(indent, mySystemGroup.Strategy(strategyCount).StrategyName), String.Empty, 0})
                End If
                dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})
            Next
            ' unmanaged money management
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_MONEY_MANAGEMENT, (String.Empty), 0})
            If (Not mySystemGroup.MonentMgmtComponent Is Nothing) AndAlso mySystemGroup.MonentMgmtComponent.MMType > 0 Then
                If Not mySystemGroup.MonentMgmtComponent.MMParameters Is Nothing Then
                    For j As Integer = 0 To mySystemGroup.MonentMgmtComponent.MMParameters.Length - 1
                        firstColVal = String.Empty
                        If j = 0 Then firstColVal = indent & mySystemGroup.MonentMgmtComponent.Name
                        secColVal = mySystemGroup.MonentMgmtComponent.MMParameters(j).Name & ": " & System.Convert.ToString(mySystemGroup.MonentMgmtComponent.MMParameters(j).Value)
                        dtSettings.Rows.Add(New Object() {firstColVal, secColVal, 0})
                    Next
                Else
                    dtSettings.Rows.Add(New Object() {indent & mySystemGroup.MonentMgmtComponent.Name, String.Empty, 0})
                End If
            Else
                dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_NONE, (String.Empty), 0})
            End If

            ' deal with the data series - if they were selected 
            Dim dspSystemGroup As dspSystemGroup = thePortfolio.FindStrategyGroup(mySystemGroup.GroupID)

            ' Additional Data Series and referenceSeries can be handled in the same section. we comment this differently if the system 
            ' is a ranking system and used to be a reference series but we still process it as a reference series for reporting purposes
            If Not dspSystemGroup.ReferenceSeries Is Nothing AndAlso dspSystemGroup.ReferenceSeries.Length > 0 Then
                dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})
                dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_ADDITIONAL_DATA_SERIES, (String.Empty), 0})
                For Each DspReferenceSeries As pmStruct.pmData.ReferenceSeriesRecord In dspSystemGroup.ReferenceSeries
                    ' Name carries the formatted data-series label with its index. Value starts as
                    ' the default-interval text and is replaced only when the series overrides the
                    ' interval.
                    firstColVal = spacer & String.Format(pmResources.Properties.Resources.STR_ADDITIONAL_DATA_SERIES_FORMAT, System.Convert.ToString(DspReferenceSeries.DataIndex)) ' missing data index is listed first
                    secColVal = pmResources.Properties.Resources.STR_ADDITIONAL_DATA_SERIES_INTERVAL
                    If DspReferenceSeries.OverrideDefaultInterval Then
                        ' select the interval
                        If DspReferenceSeries.Compression = pmData.enumCompressionTypes.Minute Then
                            secColVal = String.Format(pmResources.Properties.Resources.STR_ADDITIONAL_DATA_SERIES_INTERVAL_MINUTES_FORMAT, DspReferenceSeries.Minutes)
                        ElseIf DspReferenceSeries.Compression = pmData.enumCompressionTypes.Second Then
                            secColVal = String.Format(pmResources.Properties.Resources.STR_ADDITIONAL_DATA_SERIES_INTERVAL_SECONDS_FORMAT, DspReferenceSeries.Minutes)
                        Else
                            ' Compressions other than minute and second are named by their
                            ' enumCompressionTypes member name, through the G format.
                            secColVal = String.Format(pmResources.Properties.Resources.STR_ADDITIONAL_DATA_SERIES_INTERVAL_OTHER_FORMAT, CType(DspReferenceSeries.Compression, pmData.enumCompressionTypes).ToString("G"))
                        End If
                    End If
                    dtSettings.Rows.Add(New Object() {firstColVal, secColVal, 0})
                    ' Data1 -
                    firstColVal = String.Empty
                    secColVal = String.Format(pmResources.Properties.Resources.STR_FIXED_DATA_SYMBOL_FORMAT, DspReferenceSeries.DataIndex)  'Data1 - 
                    If DspReferenceSeries.UseTradingInstrument Then
                        secColVal += pmResources.Properties.Resources.STR_FIXED_DATA_SYMBOL_DATA1
                        dtSettings.Rows.Add(New Object() {firstColVal, secColVal, 0})
                    Else
                        Dim useDefault As Boolean = True

                        If Not DspReferenceSeries.InstBasedReference Is Nothing Then
                            ' check to see if any of the Instrument based Reference settings are not default
                            For Each ibRef As pmStruct.pmData.InstrumentBasedReferenceInstrumentRecord In DspReferenceSeries.InstBasedReference
                                If ibRef.UseDefault = False Then
                                    useDefault = False
                                    Exit For
                                End If
                            Next
                        End If
                        If useDefault Then
                            secColVal = secColVal + DspReferenceSeries.ReferenceSymbol
                            dtSettings.Rows.Add(New Object() {firstColVal, secColVal, 0})
                        Else
                            secColVal = String.Format(pmResources.Properties.Resources.STR_CUSTOM_DATA_SYMBOL_FORMAT, DspReferenceSeries.DataIndex)
                            dtSettings.Rows.Add(New Object() {firstColVal, secColVal, 0})
                            For Each IbReference As pmStruct.pmData.InstrumentBasedReferenceInstrumentRecord In DspReferenceSeries.InstBasedReference
                                dtSettings.Rows.Add(New Object() {String.Empty, IbReference.TradingSymbol & " - " & IbReference.ReferenceSymbol, 0})
                            Next
                        End If
                    End If


                Next
            End If

            ' Instrument list
            Dim dspInstumentLists() As dspInstrumentList = dspSystemGroup.InstrumentLists

            If Not dspInstumentLists Is Nothing Then
                symbolSrc.OpenPersistentConnection()
                For instListCount As Integer = 0 To dspInstumentLists.Length - 1
                    dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})
                    dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_INSTRUMENT_LIST, (String.Empty), 0})
                    dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_NAME, dspInstumentLists(instListCount).DetailName, 0})
                    Dim dspInstruments() As pmStruct.pmData.InstrumentRecord = dspInstumentLists(instListCount).Instruments
                    If Not dspInstruments Is Nothing Then
                        Dim sessionGroundedInstruments As SortedList(Of String, List(Of String)) = New SortedList(Of String, List(Of String))
                        For instCount As Integer = 0 To dspInstruments.Length - 1
                            Select Case dspInstruments(instCount).InstrumentCategory
                                Case pmData.InstrumentType.Futures
                                    If Not instrumentAssetClasses.Contains(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FUTURES) Then
                                        instrumentAssetClasses.Add(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FUTURES)
                                    End If
                                Case pmData.InstrumentType.ETF, pmData.InstrumentType.Stock
                                    If Not instrumentAssetClasses.Contains(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_EQUITIES) Then
                                        instrumentAssetClasses.Add(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_EQUITIES)
                                    End If
                                Case pmData.InstrumentType.Forex
                                    If Not instrumentAssetClasses.Contains(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FOREX) Then
                                        instrumentAssetClasses.Add(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FOREX)
                                    End If
                                Case pmData.InstrumentType.Index
                                Case pmData.InstrumentType.Cash
                            End Select
                            'need to get the price ID
                            Dim symbolRowID As Integer = symbolSrc.GetPriceID(dspInstruments(instCount).ID, dspSystemGroup.CompressionID, dspSystemGroup.IntraDayMinutes, dspSystemGroup.VolumeType, True)
                            Dim symbolSessionTemplateName As String = dspSystemGroup.GetSessionsTemplateName(symbolRowID)
                            If Not sessionGroundedInstruments.ContainsKey(symbolSessionTemplateName) Then
                                sessionGroundedInstruments.Add(symbolSessionTemplateName, New List(Of String))
                            End If
                            sessionGroundedInstruments(symbolSessionTemplateName).Add(dspInstruments(instCount).Symbol)

                        Next
                        For Each ssnSymbols As KeyValuePair(Of String, List(Of String)) In sessionGroundedInstruments
                            ' An empty session template name is shown as the regular-session label
                            ' in this layout.
                            Dim sessionName As String = If(String.IsNullOrEmpty(ssnSymbols.Key), pmResources.Properties.Resources.STR_SESSION_TYPE_REGULAR, ssnSymbols.Key)
                            Dim listOfSymbols As StringBuilder = New StringBuilder(255)
                            For Each symbol As String In ssnSymbols.Value
                                listOfSymbols.Append(symbol).Append(", ")
                            Next
                            listOfSymbols.Length -= 2
                            dtSettings.Rows.Add(New Object() {spacer & String.Format(pmResources.Properties.Resources.STR_REPORT_SYMBOL_SESSION_FORMAT, sessionName), listOfSymbols, 0})
                        Next
                    End If
                Next

                symbolSrc.ClosePersistentConnection()
            End If

            ' Add Compression and interval to the table
            defaultIntervalStr = dspBase.GetCompressionFromID(mySystemGroup.DataCompression)
            ' Intervals here are written as readable text with a minute or second bar count,
            ' rather than the invariant codes that MakeSettingsTable stores.
            If mySystemGroup.DataCompression = pmData.enumCompressionTypes.Minute Then
                defaultIntervalStr = defaultIntervalStr & ": " & String.Format(pmResources.Properties.Resources.STR_MINUTE_BARS_FORMAT, mySystemGroup.IntradayMinutes)

            ElseIf mySystemGroup.DataCompression = pmData.enumCompressionTypes.Second Then
                defaultIntervalStr = defaultIntervalStr & ": " & String.Format(pmResources.Properties.Resources.STR_SECOND_BARS_FORMAT, mySystemGroup.IntradayMinutes)

            End If
            dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_REPORT_INTERVAL, "", 0})
            dtSettings.Rows.Add(New Object() {String.Empty, (defaultIntervalStr), 0})
            If (mySystemGroup.DataCompression = pmData.enumCompressionTypes.Minute) Or (mySystemGroup.DataCompression = pmData.enumCompressionTypes.Second) Then
                If mySystemGroup.VolumeType = 1 Then
                    dtSettings.Rows.Add(New Object() {String.Empty, (pmResources.Properties.Resources.STR_REPORT_TRADE_VOLUME), 0})
                Else
                    dtSettings.Rows.Add(New Object() {String.Empty, (pmResources.Properties.Resources.STR_REPORT_TRADE_VOLUME_TICK_COUNT), 0})
                End If
            End If
            dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})
            ' Ranking
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_RANKING, String.Empty, 0})
            Dim ranks As pmData.RankingStrategy = mySystemGroup.GroupRankingStrategy
            If ranks.ComponentID <> 0 Then
                Dim selectexpr As String = String.Empty
                If ranks.FilterMethod = pmData.FilterMethodType.Percentile Then
                    selectexpr = String.Format(pmResources.Properties.Resources.STR_REPORT_RANKED_BY_PERCENTILE, PortfolioMaestro.StringUtils.Ordinal(CInt(ranks.FilterLimit)))
                Else
                    selectexpr = String.Format(pmResources.Properties.Resources.STR_REPORT_RANKED_BY_RANK, ranks.FilterLimit)
                End If
                dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_NAME, ranks.ComponentName, 0})
                dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_REPORT_RANKING_SELECTION, selectexpr, 0})
                dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_REPORT_RANKING_DLL_FORMAT, ranks.DLLName, 0})
                dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_REPORT_RANKING_CLASS, ranks.DLLClass, 0})
                str = String.Format(pmResources.Properties.Resources.STR_REPORT_RANKING_FREQUENCY_FORMAT, dspBase.PriceInterval(ranks.Compression, ranks.MinuteBars))
                dtSettings.Rows.Add(New Object() {String.Empty, (str), 0})
                str = String.Format(pmResources.Properties.Resources.STR_REPORT_RANKING_CALCULATION_BASIS, dspBase.PriceInterval(ranks.CalcCompression, ranks.CalcMinuteBars))
                dtSettings.Rows.Add(New Object() {String.Empty, (str), 0})
                If (Not mySystemGroup.RankingParameters Is Nothing) AndAlso (mySystemGroup.RankingParameters.Length > 0) Then

                    For i As Integer = 0 To mySystemGroup.RankingParameters.Length - 1
                        str = mySystemGroup.RankingParameters(i).Name & ": " & Convert.ToString(mySystemGroup.RankingParameters(i).Value)
                        dtSettings.Rows.Add(New Object() {String.Empty, str, 0})
                    Next
                End If
            Else
                dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_NONE, String.Empty, 0})
            End If
            dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_SCALING, String.Empty, 0})
            ' Scaling appears only in this layout, as Enabled or Disabled for each group.
            dtSettings.Rows.Add(New Object() {spacer & pmResources.Properties.Resources.STR_VALUE, If(mySystemGroup.Scaling, pmResources.Properties.Resources.STR_ENABLED, pmResources.Properties.Resources.STR_DISABLED), 0})

        Next

        Dim excludedInstDesc As String
        excludedInstDesc = mPortfolio.ExcludedInstrumentDesc
        If excludedInstDesc <> String.Empty Then
            dtSettings.Rows.Add(New Object() {String.Empty, String.Empty, 0})
            dtSettings.Rows.Add(New Object() {pmResources.Properties.Resources.STR_REPORT_EXCLUDED_INSTRUMENTS, String.Empty, 0})
            ' run through the string and put list the category and instruments for each category. Category and instrument are separated by "|"
            ' and instrument pairs are separated by "||"
            Dim excludHeaders() As String = excludedInstDesc.Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries)
            For Each catStr As String In excludHeaders
                Dim catInstrum As String()
                catInstrum = catStr.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                Dim instCount As Integer = 0
                Dim instList As String = String.Empty

                For i As Integer = 1 To catInstrum.Length - 1
                    instList &= catInstrum(i) & ","
                    instCount += 1
                    If instCount >= 10 Then
                        instList = instList.Substring(0, instList.Length - 1) 'Remove last comma
                        dtSettings.Rows.Add(New Object() {indent & catInstrum(0), instList, 0})
                        catInstrum(0) = String.Empty
                        instList = String.Empty
                        instCount = 0
                    End If
                Next
                If instCount > 0 Then
                    instList = instList.Substring(0, instList.Length - 1) 'Remove last comma
                    dtSettings.Rows.Add(New Object() {indent & catInstrum(0), instList, 0})
                End If
            Next

        End If

        Return dtSettings
    End Function
    ''' <summary>
    ''' Wraps each result's ParameterXML, in order, inside one WalkForwardParameters element. An
    ''' empty array gives just the opening and closing tags; results must not be Nothing.
    ''' </summary>
    Private Function WalkForwardParameterString(ByVal results() As PortfolioResults) As String
        ' Start by making a comma separated string of parameters,
        ' set for each group and each strategy
        Dim myString As System.Text.StringBuilder = New System.Text.StringBuilder
        myString.Append("<WalkForwardParameters>")
        For Each result As PortfolioResults In results
            myString.Append(result.ParameterXML)
        Next
        myString.Append("</WalkForwardParameters>")
        Return myString.ToString
    End Function
    ''' <summary>
    ''' Lists strategy parameters as name=value pairs, with commas between the parameters of one
    ''' strategy and a semicolon before each later strategy that adds any. For example, strategy A
    ''' with Len=10 and Stop=2 and strategy B with X=5 give "Len=10,Stop=2;X=5". With isOptimization
    ''' True, only parameters marked as optimized are listed.
    ''' </summary>
    Private Function ParameterString(ByVal isOptimization As Boolean) As String
        ' Start by making a comma separated string of parameters,
        ' set for each group and each strategy
        Dim myString As String = String.Empty
        Dim myPcParams As List(Of pcParameter)
        Dim show As Boolean = False
        Dim sincomma As Boolean = False

        For g As Integer = 0 To mPortfolio.StrategyGroups.Count - 1
            Dim myGroup As pcGroup = mPortfolio.StrategyGroups(g)

            For s As Integer = 0 To myGroup.StrategyCount - 1
                Dim myStrategy As pcStrategy = myGroup.Strategy(s)

                If Not myStrategy.Parameters Is Nothing Then
                    ' A semicolon is owed once text already exists, but it is written only just
                    ' before the next listed parameter, so a strategy that lists nothing adds no
                    ' stray separator.
                    If Not myString = String.Empty Then
                        sincomma = True
                    End If
                    myPcParams = myStrategy.Parameters
                    For p As Integer = 0 To myPcParams.Count - 1
                        show = True
                        If isOptimization Then show = myPcParams(p).IsOptimized
                        If show Then
                            If sincomma Then
                                myString &= ";"
                                sincomma = False
                            End If
                            myString &= myPcParams(p).Name & "=" & myPcParams(p).ValueAsString & ","
                        End If
                    Next
                    ' Removes the comma after the strategy's last listed parameter. In the
                    ' example, after A the text is "Len=10,Stop=2," and the trim gives
                    ' "Len=10,Stop=2"; B then writes ";X=5," and the trim leaves
                    ' "Len=10,Stop=2;X=5".
                    If myString.EndsWith(",") Then myString = myString.Substring(0, myString.Length - 1)
                End If
            Next
        Next

        Return myString
    End Function
    ''' <summary>
    ''' Describes every group, strategy and parameter as XML under a Portfolio element, for example
    ''' &lt;Portfolio&gt;&lt;Group Index="1" Name="G"&gt;&lt;Strategy Index="7"
    ''' Name="S"&gt;&lt;Parameter Name="Len" Value="10"
    ''' /&gt;&lt;/Strategy&gt;&lt;/Group&gt;&lt;/Portfolio&gt;. Groups and strategies without
    ''' parameters are still included. When no strategy anywhere has a parameter, the result is an
    ''' empty string.
    ''' </summary>
    Private Function ParameterXMLString() As String
        Dim returnString As String
        Dim myDoc As XmlDocument
        Dim sincomma As Boolean
        sincomma = False
        ' For each group and each strategy that has paramters, add
        ' the group index, group name, strategy index and parameter name, value
        ' pairs
        myDoc = New XmlDocument()
        Dim mySystemGroupsElement As XmlElement = _
            myDoc.CreateElement("Portfolio")
        For g As Integer = 0 To mPortfolio.StrategyGroups.Count - 1
            Dim myGroup As pcGroup = mPortfolio.StrategyGroups(g)
            Dim groupElement As XmlElement = myDoc.CreateElement("Group")
            groupElement.SetAttribute("Index", myGroup.GroupID.ToString)
            groupElement.SetAttribute("Name", myGroup.Name)
            For s As Integer = 0 To myGroup.StrategyCount - 1
                Dim myStrategy As pcStrategy = myGroup.Strategy(s)
                Dim strategyElement As XmlElement = _
                    myDoc.CreateElement("Strategy")
                strategyElement.SetAttribute("Index", myStrategy.StrategyId.ToString)
                strategyElement.SetAttribute("Name", myStrategy.StrategyName)
                If Not myStrategy.Parameters Is Nothing Then
                    For Each param As pcParameter In myStrategy.Parameters
                        ' Create the parameter and append it to the strategy element
                        Dim paramElement As XmlElement = _
                            myDoc.CreateElement("Parameter")
                        paramElement.SetAttribute("Name", param.Name)
                        paramElement.SetAttribute("Value", param.ValueAsString)
                        strategyElement.AppendChild(paramElement)
                        sincomma = True
                    Next
                End If
                groupElement.AppendChild(strategyElement)
            Next
            mySystemGroupsElement.AppendChild(groupElement)
        Next

        ' sincomma here only records whether any Parameter element was written; when none was, no
        ' XML is produced.
        If Not sincomma Then
            returnString = String.Empty
        Else
            ' Return the XML String for the Systems
            Dim tw As System.IO.StringWriter = New System.IO.StringWriter
            Dim xtr As New XmlTextWriter(tw)
            ' The Portfolio element is never added to myDoc. WriteTo serializes it straight to the
            ' string writer, without an XML declaration.
            mySystemGroupsElement.WriteTo(xtr)
            returnString = tw.ToString
        End If
        Return returnString
    End Function
    ''' <summary>
    ''' Uses the same format as ParameterString, but for each group's money-management parameters.
    ''' Pairs within a group are comma-separated, and later groups are preceded by a semicolon.
    ''' Groups with no component or no MM parameters add nothing.
    ''' </summary>
    Private Function MMParameterString(ByVal isOptimization As Boolean) As String
        ' Start by making a comma separated string of parameters,
        ' set for each group and each strategy
        Dim myString As String = String.Empty
        Dim myMMParams As pcParameter()
        Dim show As Boolean = False
        Dim sincomma As Boolean = False

        For g As Integer = 0 To mPortfolio.StrategyGroups.Count - 1
            Dim myGroup As pcGroup = mPortfolio.StrategyGroups(g)

            If (Not myGroup.MonentMgmtComponent Is Nothing) AndAlso Not myGroup.MonentMgmtComponent.MMParameters Is Nothing Then
                If Not String.IsNullOrEmpty(myString) Then
                    sincomma = True
                End If
                myMMParams = myGroup.MonentMgmtComponent.MMParameters
                For p As Integer = 0 To myMMParams.Length - 1
                    show = True
                    If isOptimization Then show = myMMParams(p).IsOptimized
                    If show Then
                        If sincomma Then
                            myString &= ";"
                            sincomma = False
                        End If
                        myString &= myMMParams(p).Name & "=" & myMMParams(p).ValueAsString & ","
                    End If
                Next
                If myString.EndsWith(",") Then myString = myString.Substring(0, myString.Length - 1)
            End If
        Next

        Return myString
    End Function
    ''' <summary>
    ''' XML form of the money-management parameters, with Parameter elements placed directly under
    ''' each Group and no Strategy level. Every group is emitted, even one without parameters, but
    ''' the result is empty when no group has any.
    ''' </summary>
    Private Function MMParameterXMLString() As String
        Dim returnString As String
        Dim myDoc As XmlDocument
        Dim sincomma As Boolean
        sincomma = False
        ' For each group that has money management paramters, add
        ' the group index, group name and parameter name, value
        ' pairs
        myDoc = New XmlDocument()
        Dim mySystemGroupsElement As XmlElement = _
            myDoc.CreateElement("Portfolio")
        For g As Integer = 0 To mPortfolio.StrategyGroups.Count - 1
            Dim myGroup As pcGroup = mPortfolio.StrategyGroups(g)
            Dim groupElement As XmlElement = myDoc.CreateElement("Group")
            groupElement.SetAttribute("Index", myGroup.GroupID.ToString)
            groupElement.SetAttribute("Name", myGroup.Name)

            If (Not myGroup.MonentMgmtComponent Is Nothing) AndAlso Not myGroup.MonentMgmtComponent.MMParameters Is Nothing Then
                For Each para As pcParameter In myGroup.MonentMgmtComponent.MMParameters
                    ' Create the parameter and append it to the group element
                    Dim paramElement As XmlElement = myDoc.CreateElement("Parameter")

                    paramElement.SetAttribute("Name", para.Name)
                    paramElement.SetAttribute("Value", para.ValueAsString)
                    groupElement.AppendChild(paramElement)
                    sincomma = True
                Next
            End If
            mySystemGroupsElement.AppendChild(groupElement)
        Next

        If Not sincomma Then
            returnString = String.Empty
        Else
            ' Return the XML String for the Systems
            Dim tw As System.IO.StringWriter = New System.IO.StringWriter
            Dim xtr As New XmlTextWriter(tw)
            mySystemGroupsElement.WriteTo(xtr)
            returnString = tw.ToString
        End If
        Return returnString
    End Function

    ''' <summary>
    ''' Builds one equity-curve row per bar, with the date, change figures, equity, cash and
    ''' open-position amounts, all read from the portfolio's equity object by bar number.
    ''' </summary>
    Private Function MakeEquityCurveTable(ByVal theReportFormater As ReportFormatter) As DataTable
        Dim dtEqCurve As New DataTable("EquityCurve")
        initGridEqCurve(dtEqCurve)
        Dim bars As Integer = mPortfolio.Equity.EquityBarCount
        ' The loop runs from bar 1 up to and including EquityBarCount. With no bars, the table has
        ' its columns but no rows.
        For i As Integer = 1 To bars
            ' A bar that raises BarNotFoundException is skipped without a row, which leaves a gap
            ' in RowID values. Other exceptions are not caught here.
            Try
                Dim row As DataRow = dtEqCurve.NewRow
                Dim bar As pcEquity.EquityBar = mPortfolio.Equity.Bar(i)
                row("EquityDate") = bar.BarDate
                row("AmtChg") = mPortfolio.Equity.TotalChange(i)
                row("PctChg") = mPortfolio.Equity.TotalPercentChange(i)
                row("PctFromPrev") = mPortfolio.Equity.PercentChangeFromPrevBar(i)
                row("Equity") = mPortfolio.Equity.Equity(i)
                row("Cash") = mPortfolio.Equity.CashOnHand(i)
                row("EqOpenNet") = mPortfolio.Equity.OpenAmt(i)
                row("EqOpenLong") = mPortfolio.Equity.OpenLong(i)
                row("EqOpenShort") = mPortfolio.Equity.OpenShort(i)
                row("EqOpenGross") = mPortfolio.Equity.OpenGross(i)
                row("EqOpenProfit") = mPortfolio.Equity.OpenProfit(i)
                ' RowID is the bar's zero-based position, so bar 1 gets 0 and bar 2 gets 1.
                row("RowID") = i - 1
                dtEqCurve.Rows.Add(row)
            Catch ex As pcEquity.BarNotFoundException

            End Try
        Next
        Return dtEqCurve
    End Function

    ''' <summary>
    ''' Lists the portfolio's trading instruments. As a side effect, it rebuilds the display-type
    ''' and currency lookups used by MakePositionTable and ActionDescription.
    ''' </summary>
    Private Function MakeInstrumentTable() As DataTable
        Dim dtInstruments As New DataTable("Instruments")
        dtInstruments.Columns.Add("InstrumentID", GetType(System.Int32))
        dtInstruments.Columns.Add("Symbol", GetType(System.String))
        dtInstruments.Columns.Add("DisplayType", GetType(System.Int32))
        ' New dictionaries are created on each call, so a second call drops every entry from the
        ' first.
        mInstDisplayType = New Dictionary(Of Integer, Integer)
        mInstCurrency = New Dictionary(Of Integer, String)
        For Each anInst As pcInstrument In mPortfolio.Instruments
            ' Only instruments the portfolio trades enter the table and the lookups. For any other
            ' instrument, ActionDescription falls back to display type 0 and the user's currency.
            If mPortfolio.IsTradingInstrument(anInst.InstrumentID) Then
                Dim row As DataRow = dtInstruments.NewRow
                row("InstrumentID") = anInst.InstrumentID
                row("Symbol") = anInst.Symbol
                row("DisplayType") = anInst.DisplayType
                ' An instrument that appears twice in the portfolio's list keeps its first display
                ' type and currency, though each occurrence still adds a table row.
                If Not mInstDisplayType.ContainsKey(anInst.InstrumentID) Then
                    mInstDisplayType.Add(anInst.InstrumentID, anInst.DisplayType)
                End If
                If Not mInstCurrency.ContainsKey(anInst.InstrumentID) Then
                    mInstCurrency.Add(anInst.InstrumentID, anInst.CurrencyCode)
                End If
                dtInstruments.Rows.Add(row)
            End If
        Next
        Return dtInstruments
    End Function

    Private Function MakeRunupTable() As DataTable
        Return MakeRUDDTable(mPortfolio.Equity.Runups)
    End Function
    Private Function MakeDrawdownTable() As DataTable
        Return MakeRUDDTable(mPortfolio.Equity.Drawdowns)
    End Function
    ''' <summary>
    ''' Shared by the run-up and drawdown tables, which have the same five columns. It writes one
    ''' row per record in the given array, and an empty array gives an empty table.
    ''' </summary>
    Private Function MakeRUDDTable(ByVal dds As pcEquity.RunupDrawdown()) As DataTable
        Dim dt As New DataTable
        initGridRUDD(dt)
        For Each dd As pcEquity.RunupDrawdown In dds
            Dim row As DataRow = dt.NewRow
            row("StartDate") = dd.StartDate
            row("EndDate") = dd.EndDate
            row("RecoveryDate") = dd.RecoveryDate
            row("High") = dd.High
            row("Low") = dd.Low
            dt.Rows.Add(row)
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Writes one row per position, open or closed, including the last processed date and price for
    ''' each.
    ''' </summary>
    Private Function MakePositionTable() As DataTable
        Dim dt As New DataTable
        initGridPositions(dt)
        Dim pos As pcPositions.Position
        For i As Integer = 0 To mPortfolio.Positions.Count - 1
            pos = mPortfolio.Positions.Items(i)
            Dim entryDate As Date = pos.EntryDate
            Dim exitDate As Date = pos.ExitDate
            Dim isOpen As Boolean = pos.IsOpen
            Dim instId As Integer = pos.InstrumentId
            Dim symbol As String = pos.PriceObj.Instrument.Symbol
            ' Open profit is stored net of costs. A current profit of 1,500 with 20 commission and
            ' 10 slippage is stored as 1,470.
            Dim openProfit As Double = pos.CurrentProfit(False) - pos.Commission - pos.Slippage
            ' mInstDisplayType must already exist here, so MakeInstrumentTable has to run first.
            ' An instrument missing from the lookup maps to 0.
            Dim type As Integer = If(mInstDisplayType.ContainsKey(instId), mInstDisplayType(instId), 0)
            Dim currency As String = pos.PriceObj.Instrument.CurrencyCode
            Dim row As DataRow = dt.NewRow
            row("Symbol") = symbol
            row("InstrumentID") = instId
            row("EntryDate") = entryDate
            row("IsOpen") = isOpen
            ' Open positions have no exit date yet, so ExitDate is stored as DBNull instead of the
            ' value that ExitDate holds.
            If isOpen Then
                row("ExitDate") = DBNull.Value
            Else
                row("ExitDate") = exitDate
            End If
            row("OpenProfit") = openProfit
            row("Type") = pos.Type
            row("Price") = pos.Price
            row("Quantity") = pos.Contracts
            row("Strategy") = pos.StrategyName
            row("Group") = pos.Group.Name
            row("CurrentDate") = pos.LastDateProcessed
            row("CurrentPrice") = pos.LastPriceProcessed
            dt.Rows.Add(row)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Returns the display type used for price formatting, or 0 when the instrument is not in the
    ''' lookup, because Nothing assigned to an Integer is 0.
    ''' </summary>
    Private Function GetInstrumentDisplayType(ByVal instID As Integer) As Integer
        Dim displayType As Integer = Nothing
        ' this should never happen, but why not
        If mInstDisplayType.ContainsKey(instID) Then
            displayType = mInstDisplayType(instID)
        End If
        Return displayType
    End Function
    ''' <summary>
    ''' Starts from the user's ISO currency symbol and replaces it with the instrument's own code
    ''' when the lookup has one.
    ''' </summary>
    Private Function GetInstrumentCurrencyCode(ByVal instID As Integer) As String
        Dim currencyCode As String = tsiCustomization.Instance().UserISOCurrencySymbol
        ' this should never happen, but why not
        If mInstCurrency.ContainsKey(instID) Then
            currencyCode = mInstCurrency(instID)
        End If
        Return currencyCode
    End Function

    ''' <summary>
    ''' Lists report orders with reason Executed or Cancelled whose bar date is within a day of the
    ''' last price bar, with a readable description of each. Records are read by index and cast to
    ''' OrderReportRecord.
    ''' </summary>
    Private Function MakeActivityTable() As DataTable
        Dim dt As New DataTable
        initGridActivities(dt)
        For i As Integer = 0 To mPortfolio.ReportOrders.Count - 1
            Dim rec As pcPortfolio.OrderReportRecord = DirectCast(mPortfolio.ReportOrders(i), pcPortfolio.OrderReportRecord)
            Dim row As DataRow = dt.NewRow
            Dim dayVal As Integer = 0
            If rec.Reason = "Executed" Then
                dayVal = 0
            Else
                dayVal = 0 ' Orders Placed do not need to be in signal Date - 1
            End If
            ' TimeSpan.Days counts whole days and drops the remainder. With the last bar at 16:00,
            ' a record stamped 18 hours earlier gives 0 and is kept, while one 30 hours earlier
            ' gives 1 and is left out. A record later than the last bar gives a negative count and
            ' is also kept.
            If mPortfolio.GetLastPriceBarDate().Subtract(rec.BarDate).Days <= dayVal AndAlso (rec.Reason = "Executed" Or rec.Reason = "Cancelled") Then
                row("Symbol") = rec.Symbol
                row("InstrumentID") = rec.InstrumentID
                row("ActivityType") = rec.TypeString
                ' ActionDescription reads the instrument lookups, so this table depends on
                ' MakeInstrumentTable having run.
                row("Description") = ActionDescription(CType(rec.Type, pmData.ActionType), rec.Amount, rec.InstrumentID, rec.LimitPrice, rec.PosType, rec.IsFuture)
                row("SystemGroupName") = rec.SystemGroupName
                row("Price") = rec.LimitPrice
                row("Quantity") = rec.Amount
                row("Interval") = dspBase.PriceInterval(rec.DataCompression, rec.IntradayMinutes)
                row("SignalName") = rec.SignalName
                row("ActionDate") = rec.BarDate
                row("Reason") = rec.Reason
                dt.Rows.Add(row)
            End If
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Builds the readable order text from a resource format string chosen by action type. Most
    ''' formats receive the quantity and a unit word, and price orders also receive the price
    ''' formatted in the instrument's currency and display type. A quantity equal to Double.MaxValue
    ''' is treated as the whole position. An action type with no case returns an empty string.
    ''' </summary>
    Private Function ActionDescription(ByVal typ As pmData.ActionType, ByVal quantity As Double, ByVal instID As Integer, ByVal price As Double, _
                                       ByVal pt As pmStruct.pmData.PositionType, ByVal isFuture As Boolean) As String
        Dim str As String
        Dim quantityStr = pmResources.Properties.Resources.STR_QUANTITY_SHARES
        ' Quantities up to 1 take the singular word and larger ones the plural, with contract or
        ' share chosen by isFuture. So 0.5 and 1 are both singular, and 2 is plural.
        If quantity <= 1 Then
            If isFuture Then quantityStr = pmResources.Properties.Resources.STR_QUANTITY_CONTRACT Else quantityStr = pmResources.Properties.Resources.STR_QUANTITY_SHARE
        Else
            If isFuture Then quantityStr = pmResources.Properties.Resources.STR_QUANTITY_CONTRACTS Else quantityStr = pmResources.Properties.Resources.STR_QUANTITY_SHARES
        End If
        Dim quantStr As String = String.Empty
        Select Case typ
            Case pmData.ActionType.CoverShortNextOpen
                str = String.Format(pmResources.Properties.Resources.STR_BUY_NEXT_OPEN_FORMAT, quantity, quantityStr)
            Case pmData.ActionType.ExitLong ' Market Order
                str = String.Format(pmResources.Properties.Resources.STR_BUY_NEXT_OPEN_FORMAT, quantity, quantityStr)
            Case pmData.ActionType.EnterShortOnStop
                Dim displayType As Integer = GetInstrumentDisplayType(instID)
                Dim LocaleCurrencyCode As String = GetInstrumentCurrencyCode(instID)
                str = String.Format(pmResources.Properties.Resources.STR_BUY_LIMIT_HIGHER_FORMAT, quantity, quantityStr, mReportFormatter.GetFormattedPrice(LocaleCurrencyCode, displayType, price))

            Case pmData.ActionType.EnterShortOnLimit
                Dim displayType As Integer = GetInstrumentDisplayType(instID)
                Dim LocaleCurrencyCode As String = GetInstrumentCurrencyCode(instID)
                str = String.Format(pmResources.Properties.Resources.STR_BUY_LIMIT_LOWER_FORMAT, quantity, quantityStr, mReportFormatter.GetFormattedPrice(LocaleCurrencyCode, displayType, price))
            Case pmData.ActionType.ExitShortNextOpen ' Market Order
                ' For a quantity of Double.MaxValue, a fixed whole-position message replaces the
                ' formatted quantity, so the huge number is never printed.
                If quantity = Double.MaxValue Then
                    str = pmResources.Properties.Resources.STR_EXIT_AT_MARKET_OPEN
                Else
                    str = String.Format(pmResources.Properties.Resources.STR_SELL_NEXT_OPEN_FORMAT, quantity, quantityStr)
                End If

            Case pmData.ActionType.EnterLongNextOpen ' Market Order
                If quantity = Double.MaxValue Then
                    str = pmResources.Properties.Resources.STR_EXIT_SHORT_POS_AT_MARKET_OPEN
                Else
                    str = String.Format(pmResources.Properties.Resources.STR_BUY_TO_COVER_NEXT_OPEN_FORMAT, quantity, quantityStr)
                End If
            Case pmData.ActionType.ExitLongNextClose ' Market Order
                If quantity = Double.MaxValue Then
                    str = pmResources.Properties.Resources.STR_EXIT_LONG_POS_ON_CLOSE
                Else
                    str = String.Format(pmResources.Properties.Resources.STR_SELL_ON_CLOSE_FORMAT, quantity, quantityStr)
                End If
            Case pmData.ActionType.EnterLongNextClose ' Market Order
                If quantity = Double.MaxValue Then
                    str = pmResources.Properties.Resources.STR_EXIT_SHORT_POS_ON_CLOSE
                Else
                    str = String.Format(pmResources.Properties.Resources.STR_BUY_TO_COVER_ON_CLOSE_FORMAT, quantity, quantityStr)
                End If
            ' For price orders, a whole-position quantity is shown as the resource for all; any
            ' other quantity is shown as its text in the current culture.
            Case pmData.ActionType.ExitLongOnLimit
                If quantity = Double.MaxValue Then
                    quantStr = pmResources.Properties.Resources.STR_ALL
                Else
                    quantStr = quantity.ToString
                End If
                Dim displayType As Integer = GetInstrumentDisplayType(instID)
                Dim LocaleCurrencyCode As String = GetInstrumentCurrencyCode(instID)
                str = String.Format(pmResources.Properties.Resources.STR_SELL_AT_PRICE_OR_LOWER_FORMAT, quantStr, quantityStr, mReportFormatter.GetFormattedPrice(LocaleCurrencyCode, displayType, price))

            Case pmData.ActionType.EnterLongOnLimit
                If quantity = Double.MaxValue Then
                    quantStr = pmResources.Properties.Resources.STR_ALL
                Else
                    quantStr = quantity.ToString
                End If
                Dim displayType As Integer = GetInstrumentDisplayType(instID)
                Dim LocaleCurrencyCode As String = GetInstrumentCurrencyCode(instID)
                str = String.Format(pmResources.Properties.Resources.STR_BUY_TO_COVER_AT_PRICE_OR_HIGHER_FORMAT, quantStr, quantityStr, mReportFormatter.GetFormattedPrice(LocaleCurrencyCode, displayType, price))

            Case pmData.ActionType.ExitLongOnStop
                If quantity = Double.MaxValue Then
                    quantStr = pmResources.Properties.Resources.STR_ALL
                Else
                    quantStr = quantity.ToString
                End If
                Dim displayType As Integer = GetInstrumentDisplayType(instID)
                Dim LocaleCurrencyCode As String = GetInstrumentCurrencyCode(instID)
                str = String.Format(pmResources.Properties.Resources.STR_SELL_AT_PRICE_OR_HIGHER_FORMAT, quantStr, quantityStr, mReportFormatter.GetFormattedPrice(LocaleCurrencyCode, displayType, price))

            Case pmData.ActionType.EnterLongOnStop
                If quantity = Double.MaxValue Then
                    quantStr = pmResources.Properties.Resources.STR_ALL
                Else
                    quantStr = quantity.ToString
                End If
                Dim displayType As Integer = GetInstrumentDisplayType(instID)
                Dim LocaleCurrencyCode As String = GetInstrumentCurrencyCode(instID)
                str = String.Format(pmResources.Properties.Resources.STR_BUY_TO_COVER_AT_PRICE_OR_LOWER_FORMAT, quantStr, quantityStr, mReportFormatter.GetFormattedPrice(LocaleCurrencyCode, displayType, price))

            Case pmData.ActionType.SellShort
                str = String.Format(pmResources.Properties.Resources.STR_SELL_SHORT_AT_OPEN_FORMAT, quantity, quantityStr)
            Case pmData.ActionType.ExitShortNextClose
                str = String.Format(pmResources.Properties.Resources.STR_SELL_SHORT_AT_CLOSE_FORMAT, quantity, quantityStr)
            Case pmData.ActionType.ExitShortOnLimit
                Dim displayType As Integer = GetInstrumentDisplayType(instID)
                Dim LocaleCurrencyCode As String = GetInstrumentCurrencyCode(instID)
                str = String.Format(pmResources.Properties.Resources.STR_SELL_SHORT_AT_PRICE_OR_LOWER_FORMAT, quantity, quantityStr, mReportFormatter.GetFormattedPrice(LocaleCurrencyCode, displayType, price))
            Case pmData.ActionType.ExitShortOnStop
                Dim displayType As Integer = GetInstrumentDisplayType(instID)
                Dim LocaleCurrencyCode As String = GetInstrumentCurrencyCode(instID)
                str = String.Format(pmResources.Properties.Resources.STR_SELL_SHORT_AT_PRICE_OR_HIGHER_FORMAT, quantity, quantityStr, mReportFormatter.GetFormattedPrice(LocaleCurrencyCode, displayType, price))
            Case Else
                str = String.Empty
        End Select
        Return str
    End Function

    ''' <summary>
    ''' Lists report orders with reason New whose bar date is less than one whole day before the
    ''' last price bar. Reason is not filled in this table, so it stays DBNull.
    ''' </summary>
    Private Function MakeOrderTable() As DataTable
        Dim dt As New DataTable
        initGridOrders(dt)
        For i As Integer = 0 To mPortfolio.ReportOrders.Count - 1
            Dim rec As pcPortfolio.OrderReportRecord = DirectCast(mPortfolio.ReportOrders(i), pcPortfolio.OrderReportRecord)
            Dim row As DataRow = dt.NewRow
            ' Days is a whole number, so Days < 1 selects the same dates as the activity table's
            ' Days <= 0 test.
            If mPortfolio.GetLastPriceBarDate().Subtract(rec.BarDate).Days < 1 AndAlso rec.Reason = "New" Then
                row("Symbol") = rec.Symbol
                row("InstrumentID") = rec.InstrumentID
                row("ActivityType") = rec.TypeString
                row("Description") = ActionDescription(CType(rec.Type, pmData.ActionType), rec.Amount, rec.InstrumentID, rec.LimitPrice, rec.PosType, rec.IsFuture)
                row("SystemGroupName") = rec.SystemGroupName
                row("Price") = rec.LimitPrice
                row("Quantity") = rec.Amount
                row("Interval") = dspBase.PriceInterval(rec.DataCompression, rec.IntradayMinutes)
                row("SignalName") = rec.SignalName
                row("ActionDate") = rec.BarDate
                dt.Rows.Add(row)
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Returns True when a position with more than zero contracts exists for this instrument and
    ''' group on the requested side. Positions with zero contracts are ignored.
    ''' </summary>
    Private Function HasPosition(ByVal InstrumentID As Integer, ByVal GroupId As Integer, ByVal isShort As Boolean) As Boolean
        Dim pos As pcPositions.Position
        For i As Integer = 0 To mPortfolio.Positions.Count - 1
            pos = mPortfolio.Positions.Items(i)
            If pos.Contracts > 0 AndAlso _
                    pos.InstrumentId = InstrumentID AndAlso _
                    pos.Group.GroupID = GroupId AndAlso _
                    pos.IsShortPosition = isShort Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns True when any report order for this instrument and group is an entry whose
    ''' short-entry flag matches. Exit orders are ignored.
    ''' </summary>
    Private Function EntryOrderPlaced(ByVal InstrumentID As Integer, ByVal GroupId As Integer, ByVal isShortEntry As Boolean) As Boolean
        For Each rec As pcPortfolio.OrderReportRecord In mPortfolio.ReportOrders
            If rec.GroupId = GroupId AndAlso rec.InstrumentID = InstrumentID AndAlso Not rec.IsExit AndAlso rec.IsShortEntry = isShortEntry Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns True when any report order for this instrument and group is an exit whose short-exit
    ''' flag matches. Entry orders are ignored.
    ''' </summary>
    Private Function ExitOrderPlaced(ByVal InstrumentID As Integer, ByVal GroupId As Integer, ByVal isShortExit As Boolean) As Boolean
        For Each rec As pcPortfolio.OrderReportRecord In mPortfolio.ReportOrders
            If rec.GroupId = GroupId AndAlso rec.InstrumentID = InstrumentID AndAlso rec.IsExit AndAlso rec.IsShortExit = isShortExit Then
                Return True
            End If
        Next
        Return False
    End Function
    Private Sub test()
        Dim sw As New System.IO.StreamWriter("C:\test.txt")
        sw.WriteLine("symbol" & vbTab & vbTab & vbTab & "Reason" & vbTab & "instid" & vbTab & "TypeString" & vbTab & "ActionDes" & vbTab & "Group.NameLimitPrice" & vbTab & "Amount" & vbTab & "PriceInterval" & vbTab & "SignalName" & vbTab & "BarDate")
        For i As Integer = 0 To mPortfolio.ReportOrders.Count - 1
            Dim rec As pcPortfolio.OrderReportRecord = DirectCast(mPortfolio.ReportOrders(i), pcPortfolio.OrderReportRecord)
            Dim row As String = rec.Symbol
            row &= vbTab & rec.Reason
            row &= vbTab & Convert.ToString(rec.InstrumentID)
            row &= vbTab & rec.TypeString
            row &= vbTab & ActionDescription(CType(rec.Type, pmData.ActionType), rec.Amount, rec.InstrumentID, rec.LimitPrice, rec.PosType, rec.IsFuture)
            row &= vbTab & rec.SystemGroupName
            row &= vbTab & Convert.ToString(rec.LimitPrice)
            row &= vbTab & Convert.ToString(rec.Amount)
            row &= vbTab & dspBase.PriceInterval(rec.DataCompression, rec.IntradayMinutes)
            row &= vbTab & rec.SignalName
            row &= vbTab & Convert.ToString(rec.BarDate)
            sw.WriteLine(row)
        Next
        sw.Close()
    End Sub
    ''' <summary>
    ''' Clears and then defines the trade list columns, so a table that already had columns is left
    ''' with only this schema.
    ''' </summary>
    Private Sub initGridTradeList(ByVal dtTrades As DataTable)
        dtTrades.Columns.Clear()
        dtTrades.Columns.Add(New DataColumn("TradeDate", GetType(System.DateTime)))
        dtTrades.Columns.Add(New DataColumn("TradeTime", GetType(System.TimeSpan)))
        dtTrades.Columns.Add(New DataColumn("SignalDate", GetType(System.DateTime)))
        dtTrades.Columns.Add(New DataColumn("Symbol", GetType(System.String)))
        dtTrades.Columns.Add(New DataColumn("InstrumentCategory", GetType(System.Int32)))
        dtTrades.Columns.Add(New DataColumn("AssetClass", GetType(System.Int32)))
        dtTrades.Columns.Add(New DataColumn("Type", GetType(System.String)))
        dtTrades.Columns.Add(New DataColumn("Price", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("Quantity", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("Commissions", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("Profit", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("Bars", GetType(System.Int32)))
        dtTrades.Columns.Add(New DataColumn("TradeNumber", GetType(System.Int32)))
        ' next tradenumber value
        dtTrades.Columns.Add(New DataColumn("Non-ZeroID", GetType(System.Int32)))
        ' next position value
        dtTrades.Columns.Add(New DataColumn("Strategy", GetType(System.String)))
        dtTrades.Columns.Add(New DataColumn("SubStrategy", GetType(System.String)))
        dtTrades.Columns.Add(New DataColumn("WL", GetType(System.String)))
        dtTrades.Columns.Add(New DataColumn("Efficiency", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("EntryEfficiency", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("ExitEfficiency", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("Drawdown", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("DrawdownPct", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("Runup", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("RunupPct", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("HighPrice", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("LowPrice", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("OpenPrice", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("InstrumentID", GetType(System.Int32)))
        dtTrades.Columns.Add(New DataColumn("TimeInTrade", GetType(System.Double)))
        dtTrades.Columns.Add(New DataColumn("DrawdownDate", GetType(System.DateTime)))
        dtTrades.Columns.Add(New DataColumn("DrawdownPctDate", GetType(System.DateTime)))
        dtTrades.Columns.Add(New DataColumn("RunupDate", GetType(System.DateTime)))
        dtTrades.Columns.Add(New DataColumn("RunupPctDate", GetType(System.DateTime)))
        dtTrades.Columns.Add(New DataColumn("RollAmount", GetType(System.Double)))
    End Sub
    ''' <summary>
    ''' Column names must match the keys MakePositionTable writes. RollAmount is defined but not
    ''' filled there, so it stays DBNull.
    ''' </summary>
    Private Sub initGridPositions(ByVal dt As DataTable)
        dt.Columns.Add("Symbol", GetType(System.String))
        dt.Columns.Add("InstrumentID", GetType(System.Int32))
        dt.Columns.Add("EntryDate", GetType(System.DateTime))
        dt.Columns.Add("ExitDate", GetType(System.DateTime))
        dt.Columns.Add("OpenProfit", GetType(System.Double))
        dt.Columns.Add("IsOpen", GetType(System.Boolean))
        dt.Columns.Add("Type", GetType(System.String))
        dt.Columns.Add("Price", GetType(System.Double))
        dt.Columns.Add("Quantity", GetType(System.Double))
        dt.Columns.Add("Strategy", GetType(System.String))
        dt.Columns.Add("Group", GetType(System.String))
        dt.Columns.Add("CurrentDate", GetType(System.DateTime))
        dt.Columns.Add("CurrentPrice", GetType(System.Double))
        dt.Columns.Add("RollAmount", GetType(System.Double))
    End Sub
    ''' <summary>
    ''' Clears existing columns first. The names defined here are the keys MakeEquityCurveTable
    ''' writes.
    ''' </summary>
    Private Sub initGridEqCurve(ByVal dtEqCurve As DataTable)
        dtEqCurve.Columns.Clear()
        dtEqCurve.Columns.Add("EquityDate", GetType(System.DateTime))
        dtEqCurve.Columns.Add("AmtChg", GetType(System.Double))
        dtEqCurve.Columns.Add("PctChg", GetType(System.Double))
        dtEqCurve.Columns.Add("PctFromPrev", GetType(System.Double))
        dtEqCurve.Columns.Add("Equity", GetType(System.Double))
        dtEqCurve.Columns.Add("Cash", GetType(System.Double))
        dtEqCurve.Columns.Add("EqOpenNet", GetType(System.Double))
        dtEqCurve.Columns.Add("EqOpenLong", GetType(System.Double))
        dtEqCurve.Columns.Add("EqOpenShort", GetType(System.Double))
        dtEqCurve.Columns.Add("EqOpenGross", GetType(System.Double))
        dtEqCurve.Columns.Add("EqOpenProfit", GetType(System.Double))
        dtEqCurve.Columns.Add("RowID", GetType(System.Int32))
    End Sub
    ''' <summary>
    ''' Column set shared by the run-up and drawdown tables through MakeRUDDTable.
    ''' </summary>
    Private Sub initGridRUDD(ByVal dt As DataTable)
        dt.Columns.Add("StartDate", GetType(System.DateTime))
        dt.Columns.Add("EndDate", GetType(System.DateTime))
        dt.Columns.Add("RecoveryDate", GetType(System.DateTime))
        dt.Columns.Add("High", GetType(System.Double))
        dt.Columns.Add("Low", GetType(System.Double))
    End Sub
    ''' <summary>
    ''' Same columns as initGridOrders. MakeActivityTable fills all of them, including Reason.
    ''' </summary>
    Private Sub initGridActivities(ByVal dt As DataTable)
        dt.Columns.Add("Symbol", GetType(System.String))
        dt.Columns.Add("InstrumentID", GetType(System.Int32))
        dt.Columns.Add("Description", GetType(System.String))
        dt.Columns.Add("ActivityType", GetType(System.String))
        dt.Columns.Add("SystemGroupName", GetType(System.String))
        dt.Columns.Add("Price", GetType(System.Double))
        dt.Columns.Add("Quantity", GetType(System.Double))
        dt.Columns.Add("SignalName", GetType(System.String))
        dt.Columns.Add("Interval", GetType(System.String))

        dt.Columns.Add("Reason", GetType(System.String))
        dt.Columns.Add("ActionDate", GetType(System.DateTime))
    End Sub
    ''' <summary>
    ''' Same schema as the activity table. MakeOrderTable fills every column except Reason.
    ''' </summary>
    Private Sub initGridOrders(ByVal dt As DataTable)
        dt.Columns.Add("Symbol", GetType(System.String))
        dt.Columns.Add("InstrumentID", GetType(System.Int32))
        dt.Columns.Add("Description", GetType(System.String))
        dt.Columns.Add("ActivityType", GetType(System.String))
        dt.Columns.Add("SystemGroupName", GetType(System.String))
        dt.Columns.Add("Price", GetType(System.Double))
        dt.Columns.Add("Quantity", GetType(System.Double))
        dt.Columns.Add("SignalName", GetType(System.String))
        dt.Columns.Add("Interval", GetType(System.String))

        dt.Columns.Add("Reason", GetType(System.String))
        dt.Columns.Add("ActionDate", GetType(System.DateTime))
    End Sub
#End Region

End Class
