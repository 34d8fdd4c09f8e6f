' Turns trade, position and equity data into statistics for one pcCalculations instance. Trade
' statistics live in a list of result records: index 0 is the all-instrument total, and
' instIdToIndex maps each instrument ID to its own slot, so most updates are applied twice. The
' order matters: OneTimeUpdate turns first-pass sums into averages, then CalcTradeResultsPass2
' adds squared deviations from those averages, and then CalcStdDevAvg turns those sums into
' standard deviations. Open positions are added through CalcTradeResultsPosPass.
' CalculatePeriodData builds the periodic report kept in mRP, and the AddTitleRow and AddDataRow
' overloads add rows to result tables.
#Region "Imports"
Imports pmError
#End Region

Partial Public Class pcCalculations


#Region "Trade Results"

#Region "Calculations Trade Results"


	''' <summary>
	''' Divides the totals gathered in the record, in place, to get ratios and averages, so it must
	''' run exactly once per record; a second call would divide again. Example: NumTrades 4 and
	''' NumWinningTrades 3 give PercentProfitable 0.75, a fraction rather than 75.
	''' </summary>
	Private Sub OneTimeUpdate(ByRef rec As pmStruct.pmData.TradeResultRecord)

		' Calcs whose expression uses field values that could (and do) change
		' while we're iterating needs to be done only once -- this should
		' handle percent profitable, profit factor, tratio, and average losses

		If (rec.NumTrades = 0) Then
			rec.PercentProfitable = 0.0
		Else
			rec.PercentProfitable = CDbl(rec.NumWinningTrades) / rec.NumTrades
		End If


		' A zero GrossLoss gives 0 instead of infinity. Abs keeps the factor positive whatever
		' sign the loss total has, so 1500 and -500 give 3.
		If (rec.GrossLoss = 0) Then
			rec.ProfitFactor = 0.0
		Else
			rec.ProfitFactor = Math.Abs(rec.GrossProfit / rec.GrossLoss)
		End If

		' This is a ratio of trade counts, not of money: 3 wins and 1 loss give 3. With no losses
		' the result is 0.
		If (rec.NumLosingTrades = 0) Then
			rec.WinLossRatio = 0.0
		Else
			rec.WinLossRatio = CDbl(rec.NumWinningTrades) / rec.NumLosingTrades
		End If

		' Each efficiency average uses its own counter rather than NumTrades. When a counter is
		' zero, the field is left holding its unchanged sum.
		If (rec.tmpNumEntryEfficiency <> 0) Then
			rec.AverageEntryEfficiency /= rec.tmpNumEntryEfficiency
		End If

		If (rec.tmpNumExitEfficiency <> 0) Then
			rec.AverageExitEfficiency /= rec.tmpNumExitEfficiency
		End If

		If (rec.tmpNumEfficiency <> 0) Then
			rec.AverageTotalEfficiency /= rec.tmpNumEfficiency
		End If

		' The average seconds are rounded by CInt before the TimeSpan is built; 7200 seconds over
		' 2 losing trades gives 3600, or one hour. If CInt or TimeSpan throws, the time falls back
		' to zero and the error is logged.
		Try
			If (rec.NumLosingTrades = 0) Then
				rec.AverageLoseTradeTime = New TimeSpan(0)
			Else
				rec.AverageLoseTradeTime = New TimeSpan(0, 0, CInt(rec.AverageLoseTradeSeconds / rec.NumLosingTrades))
			End If
		Catch Ex As Exception
			rec.AverageLoseTradeTime = New TimeSpan(0)
			PexErrorLog.Write("Error calculating AverageLoseTradeTime Timespan: " & Ex.Message)
		End Try

		Try
			If (rec.NumWinningTrades = 0) Then
				rec.AverageWinTradeTime = New TimeSpan(0)
			Else
				rec.AverageWinTradeTime = New TimeSpan(0, 0, CInt(rec.AverageWinTradeSeconds / rec.NumWinningTrades))
			End If
		Catch Ex As Exception
			rec.AverageWinTradeTime = New TimeSpan(0)
			PexErrorLog.Write("Error calculating AverageWinTradeTime Timespan: " & Ex.Message)
		End Try

		' Both totals are captured before AverageTrade is divided below, because
		' AverageTradePercent is computed from the undivided total.
		Dim avgTrade As Double
		Dim avgTradePCT As Double

		avgTrade = rec.AverageTrade
		avgTradePCT = rec.AverageTradePercent

		If (rec.NumTrades = 0) Then
			rec.AverageTrade = 0.0
		Else
			rec.AverageTrade /= rec.NumTrades
		End If

		If (rec.NumTrades = 0) Then
			rec.AverageTradeBars = 0.0
		Else
			rec.AverageTradeBars /= rec.NumTrades
		End If

		If (rec.NumTrades = 0) Then
			rec.AverageTradeDrawdown = 0.0
		Else
			rec.AverageTradeDrawdown /= rec.NumTrades
		End If

		If (rec.NumTrades = 0) Then
			rec.AverageTradeDrawdownPct = 0.0
		Else
			rec.AverageTradeDrawdownPct /= rec.NumTrades
		End If

		' AverageTradePercent becomes the captured AverageTrade total divided by its own
		' accumulated value, not by NumTrades; for example, 2000 over 40000 gives 0.05. The zero
		' guard therefore checks that accumulated value.
		If (avgTradePCT = 0) Then
			rec.AverageTradePercent = 0.0
		Else
			rec.AverageTradePercent = avgTrade / avgTradePCT
		End If

		If (rec.NumTrades = 0) Then
			rec.AverageTradeRunup = 0.0
		Else
			rec.AverageTradeRunup /= rec.NumTrades
		End If

		If (rec.NumTrades = 0) Then
			rec.AverageTradeRunupPct = 0.0
		Else
			rec.AverageTradeRunupPct /= rec.NumTrades
		End If

		' The same rounding and fallback as for the losing-trade time apply here, using all
		' trades.
		Try
			If (rec.NumTrades = 0) Then
				rec.AverageTradeTime = New TimeSpan(0)
			Else
				rec.AverageTradeTime = New TimeSpan(0, 0, CInt(rec.AverageTradeSeconds / rec.NumTrades))
			End If
		Catch Ex As Exception
			rec.AverageTradeTime = New TimeSpan(0)
			PexErrorLog.Write("Error calculating AverageTradeTime Timespan: " & Ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Second pass for one trade: adds its squared deviations to its instrument's record and to the
	''' total at index 0. Assumes the instrument ID is a key in instIdToIndex. Elements are passed
	''' ByRef through the list indexer, so VB copies any changes back into the list after each call.
	''' </summary>
	Private Sub CalcTradeResultsPass2(ByVal t As pmStruct.pmData.TradeRecord, ByRef iv As List(Of pmStruct.pmData.TradeResultRecord), ByRef instIdToIndex As Hashtable)

		Dim instID As Integer
		Dim symbolIndex As Integer

		'we need to add the number of Instruments traded

		instID = t.InstrumentID
		symbolIndex = CInt(instIdToIndex(instID))
		CalcStdDevSum(iv(symbolIndex), t)
		CalcStdDevSum(iv(0), t)
		' Overwritten on every trade with the same count of mapped instruments, so repeated calls
		' are harmless.
		CalcNumSymbolsTraded(iv(0), instIdToIndex)


	End Sub

	Private Sub CalcNumSymbolsTraded(ByRef rec As pmStruct.pmData.TradeResultRecord, ByRef instIDToIndex As Hashtable)
		rec.NumSymbolsTraded = instIDToIndex.Count
	End Sub

	''' <summary>
	''' Only exit records count. Each field adds the squared gap from the averages left by
	''' OneTimeUpdate, which must therefore already have run. NaN or infinite efficiencies are
	''' skipped, so one bad value cannot turn a whole sum into NaN.
	''' </summary>
	Private Sub CalcStdDevSum(ByRef rec As pmStruct.pmData.TradeResultRecord, ByRef t As pmStruct.pmData.TradeRecord)

		If (t.IsExit) Then
			If (Not Double.IsNaN(t.EntryEfficiency) AndAlso Not Double.IsInfinity(t.EntryEfficiency)) Then
				rec.StdDevEntryEfficiency += Math.Pow(t.EntryEfficiency - rec.AverageEntryEfficiency, 2)
			End If
			If (Not Double.IsNaN(t.ExitEfficiency) AndAlso Not Double.IsInfinity(t.ExitEfficiency)) Then
				rec.StdDevExitEfficiency += Math.Pow(t.ExitEfficiency - rec.AverageExitEfficiency, 2)
			End If
			If (Not Double.IsNaN(t.Efficiency) AndAlso Not Double.IsInfinity(t.Efficiency)) Then
				rec.StdDevTotalEfficiency += Math.Pow(t.Efficiency - rec.AverageTotalEfficiency, 2)
			End If

			rec.StdDevTrade += Math.Pow(t.Profit - rec.AverageTrade, 2)
			rec.StdDevTradeDrawdown += Math.Pow(t.DrawDown - rec.AverageTradeDrawdown, 2)
			rec.StdDevTradeDrawdownPct += Math.Pow(t.DrawdownPct - rec.AverageTradeDrawdownPct, 2)
			' Compares each trade's PercentProfit with the AverageTradePercent computed in
			' OneTimeUpdate.
			rec.StdDevTradePct += Math.Pow(t.PercentProfit - rec.AverageTradePercent, 2)
			rec.StdDevTradeRunup += Math.Pow(t.Runup - rec.AverageTradeRunup, 2)
			rec.StdDevTradeRunupPct += Math.Pow(t.RunupPct - rec.AverageTradeRunupPct, 2)
		End If

	End Sub


	''' <summary>
	''' Turns each sum of squares into a sample standard deviation using n-1. Example: a sum of 18
	''' with NumTrades 3 gives sqrt(18/2) = 3. The guard only catches n = 1, where dividing by zero
	''' would occur; that case gives 0.
	''' </summary>
	Private Sub CalcStdDevAvg(ByRef rec As pmStruct.pmData.TradeResultRecord)

		If (rec.tmpNumEntryEfficiency - 1 = 0) Then
			rec.StdDevEntryEfficiency = 0
		Else
			rec.StdDevEntryEfficiency = Math.Sqrt(rec.StdDevEntryEfficiency / (rec.tmpNumEntryEfficiency - 1))
		End If


		If (rec.tmpNumExitEfficiency - 1 = 0) Then
			rec.StdDevExitEfficiency = 0
		Else
			rec.StdDevExitEfficiency = Math.Sqrt(rec.StdDevExitEfficiency / (rec.tmpNumExitEfficiency - 1))
		End If

		If (rec.tmpNumEfficiency - 1 = 0) Then
			rec.StdDevTotalEfficiency = 0
		Else
			rec.StdDevTotalEfficiency = Math.Sqrt(rec.StdDevTotalEfficiency / (rec.tmpNumEfficiency - 1))
		End If

		If (rec.NumTrades - 1 = 0) Then
			rec.StdDevTrade = 0
		Else
			rec.StdDevTrade = Math.Sqrt(rec.StdDevTrade / (rec.NumTrades - 1))
		End If

		If (rec.NumTrades - 1 = 0) Then
			rec.StdDevTradePct = 0
		Else
			rec.StdDevTradePct = Math.Sqrt(rec.StdDevTradePct / (rec.NumTrades - 1))
		End If

		If (rec.NumTrades - 1 = 0) Then
			rec.StdDevTradeDrawdown = 0
		Else
			rec.StdDevTradeDrawdown = Math.Sqrt(rec.StdDevTradeDrawdown / (rec.NumTrades - 1))
		End If

		If (rec.NumTrades - 1 = 0) Then
			rec.StdDevTradeDrawdownPct = 0
		Else
			rec.StdDevTradeDrawdownPct = Math.Sqrt(rec.StdDevTradeDrawdownPct / (rec.NumTrades - 1))
		End If

		If (rec.NumTrades - 1 = 0) Then
			rec.StdDevTradeRunup = 0
		Else
			rec.StdDevTradeRunup = Math.Sqrt(rec.StdDevTradeRunup / (rec.NumTrades - 1))
		End If

		If (rec.NumTrades - 1 = 0) Then
			rec.StdDevTradeRunupPct = 0
		Else
			rec.StdDevTradeRunupPct = Math.Sqrt(rec.StdDevTradeRunupPct / (rec.NumTrades - 1))
		End If

	End Sub

#End Region

#Region "Calculations Trade Results - Existing Position"

	''' <summary>
	''' Gathers the rows whose IsOpen bit is set into an array that grows in blocks and is trimmed
	''' at the end. Returns Nothing when no row is open, so callers must check for it. Commission
	''' and slippage are zero because OpenProfit is taken as it stands.
	''' </summary>
	Private Function LoadtrPositionConversion(ByVal dtPos As DataTable) As trPositionConversion()

		Dim Result() As trPositionConversion = Nothing

		Dim iRec As Integer

		'Load the posConversion structure with the open positions
		Result = Nothing
		Dim Drow As DataRow

		' ReDim(100) makes 101 slots. iRec starts at zero by default and counts the rows filled so
		' far.
		ReDim Result(100)
		Drow = Nothing
		For i As Integer = 0 To dtPos.Rows.Count - 1 Step 1
			Drow = dtPos.Rows(i)
			If GetDBBit(Drow, "IsOpen") Then
				' Grows the array by 100 slots when the next write would fall past its end.
				If iRec >= Result.Length Then
					ReDim Preserve Result(Result.Length + 100)
				End If
				Result(iRec).PositionID = GetDBInteger(Drow, "PositionID")
				Result(iRec).InstrumentId = GetDBInteger(Drow, "InstrumentID")
				Result(iRec).CurrentProfit = GetDBDouble(Drow, "OpenProfit")
				Result(iRec).Commission = 0
				Result(iRec).Slippage = 0
				iRec += 1
			End If
		Next i

		' Trims the unused slots, so Length equals the number of open positions.
		If iRec = 0 Then
			Result = Nothing
		Else
			ReDim Preserve Result(iRec - 1)
		End If

		Return Result

	End Function

	''' <summary>
	''' Net open profit is current profit minus commission minus slippage; 250, 10 and 5 give 235.
	''' The result goes to the instrument's record and to the total.
	''' </summary>
	Private Sub CalcTradeResultsPosPass(ByVal instrumentID As Integer, ByVal CurrentProfit As Double, ByVal Commission As Double, ByVal Slippage As Double, ByRef iv As List(Of pmStruct.pmData.TradeResultRecord), ByRef instIdToIndex As Hashtable)


		' A missing key yields Nothing, which CInt turns into 0, the total slot.
		Dim symbolIndex As Integer = CInt(instIdToIndex(instrumentID))

		' Given a position (long or short), calculated the amount of profit on it

		Dim profit As Double = CurrentProfit - Commission - Slippage

		CalcOpenPos(iv(symbolIndex), profit)
		CalcOpenPos(iv(0), profit)

	End Sub

	''' <summary>
	''' Acts only when commission is positive and the instrument is mapped. The commission is then
	''' taken off both the instrument's record and the total.
	''' </summary>
	Private Sub CalcComissionOpenTrade(ByVal position As pcPositions.Position, ByRef iv As List(Of pmStruct.pmData.TradeResultRecord), ByRef instIdToIndex As Hashtable)
		If position.Commission > 0 Then

			If instIdToIndex.ContainsKey(position.InstrumentId) Then
				Dim symbolIndex As Integer = CInt(instIdToIndex(position.InstrumentId))

				' Given a position (long or short), calculated the amount of profit on it

				SubstractComissionOpenTrade(position, iv(symbolIndex))

				SubstractComissionOpenTrade(position, iv(0))
			End If

		End If
	End Sub

	''' <summary>
	''' CommissionPaid is always reduced. Each per-class commission total is reduced only while it
	''' is above zero, so a class that shows no commission is not driven negative.
	''' </summary>
	Private Sub SubstractComissionOpenTrade(ByVal position As pcPositions.Position, ByRef tradeRecord As pmStruct.pmData.TradeResultRecord)
		tradeRecord.CommissionPaid -= position.Commission
		If (tradeRecord.CommissionPaidOnFutures > 0) Then
			tradeRecord.CommissionPaidOnFutures -= position.Commission
		End If
		If (tradeRecord.CommissionPaidOnCurrencies > 0) Then
			tradeRecord.CommissionPaidOnCurrencies -= position.Commission
		End If
		If (tradeRecord.CommissionPaidOnEquities > 0) Then
			tradeRecord.CommissionPaidOnEquities -= position.Commission
		End If
	End Sub

	''' <summary>
	''' Zero counts as gross profit. Every amount, gain or loss, also goes into OpenPositionProfit;
	''' for example, -40 adds -40 to both the loss total and the net total.
	''' </summary>
	Private Sub CalcOpenPos(ByRef rec As pmStruct.pmData.TradeResultRecord, ByVal profit As Double)

		' Given a position (long or short), calculated the amount of profit on it

		If profit >= 0.0 Then
			rec.OpenPositionGrossProfit += profit
		Else
			rec.OpenPositionGrossLoss += profit
		End If

		rec.OpenPositionProfit += profit

	End Sub

#End Region

#Region "Report Results"

	''' <summary>
	''' Returns the report built by the most recent CalculatePeriodData call.
	''' </summary>
	Public ReadOnly Property RepPeriodic As pmReports.ReportPeriodic
		Get
			RepPeriodic = mRP
		End Get
	End Property

	''' <summary>
	''' Builds per-bar equity changes plus runup and drawdown records, hands them to a new
	''' ReportPeriodic, and returns its period figures. With no equity bars it returns an empty
	''' result and leaves mRP unchanged.
	''' </summary>
	Public Function CalculatePeriodData(ByVal eq As pcEquity, ByVal initCap As Double, ByVal annualRiskFreeRate As Double, ByVal sharpePeriod As pmStruct.Data.PeriodType, Optional ByRef pcCustObj As pcCustomObjective = Nothing) As pmStruct.pmData.PeriodResult

		Dim eqBarCount As Integer = eq.EquityBarCount

		If eqBarCount = 0 Then
			Dim blank As New pmStruct.pmData.PeriodResult
			Return blank
		End If

		Dim eArr() As pmStruct.pmData.EquityCalcRecord = Nothing
		ReDim eArr(eqBarCount - 1)
		' The first bar is measured against initCap. With initCap 10000 and a first equity of
		' 10500, the change is 500 and the percent change is 0.05.
		Dim PrevValue As Double = initCap
		Dim Change As Double = 0
		Dim PctChange As Double = 0

		Dim logThis As Boolean = pmDataSetProviders.dspLogCfg.IsEnabledWriteTTestDebugInfo
		Dim logFile As String = "Equity.txt"
		Dim sArr As New List(Of String)

		' When debug logging is on, the file is cleared and given a header, and then each bar adds
		' one tab-separated row.
		If logThis = True Then
			pmError.PexErrorLog.ClearLog(Nothing, logFile)
			sArr.Clear()
			sArr.Add("BarDate")
			sArr.Add("Equity")
			sArr.Add("Change")
			sArr.Add("PctChange")
			pmError.PexErrorLog.WriteTabbedData(sArr, logFile)
		End If

		For i As Integer = 0 To eqBarCount - 1
			' The equity series is read starting at index 1, so bar i of eArr comes from i + 1.
			eArr(i).BarDate = eq.BarDate(i + 1)
			eArr(i).Equity = eq.Equity(i + 1)
			Change = eq.Equity(i + 1) - PrevValue
			eArr(i).Change = Change

			' A previous value of zero gives 0 percent change instead of a division by zero.
			If PrevValue = 0 Then
				PctChange = 0
			Else
				PctChange = Change / PrevValue
			End If
			eArr(i).PctChange = PctChange

			PrevValue = eArr(i).Equity

			If logThis = True Then
				sArr.Clear()
				sArr.Add(eArr(i).BarDate.ToString("yyyyMMdd HHmm"))
				sArr.Add(eArr(i).Equity.ToString("#0.000000000"))
				sArr.Add(Change.ToString("#0.000000000"))
				sArr.Add(PctChange.ToString("#0.000000000"))
				pmError.PexErrorLog.WriteTabbedData(sArr, logFile)
			End If
		Next i


		' Copies the equity runups into the calculation record type. An empty source gives
		' ReDim(-1), which is an empty array.
		Dim r() As pcEquity.RunupDrawdown = eq.Runups
		Dim rCount As Integer = r.Length
		Dim runups() As pmStruct.pmData.RunupDrawdownCalcRecord = Nothing
		ReDim runups(rCount - 1)

		For i As Integer = 0 To rCount - 1
			runups(i).StartDate = r(i).StartDate
			runups(i).EndDate = r(i).EndDate
			runups(i).RecoveryDate = r(i).RecoveryDate
			runups(i).High = r(i).High
			runups(i).Low = r(i).Low
		Next



		' Copies the drawdowns in the same way as the runups.
		Dim d() As pcEquity.RunupDrawdown = eq.Drawdowns
		Dim dCount As Integer = d.Length
		Dim drawdowns() As pmStruct.pmData.RunupDrawdownCalcRecord = Nothing
		ReDim drawdowns(dCount - 1)

		For i As Integer = 0 To dCount - 1
			drawdowns(i).StartDate = d(i).StartDate
			drawdowns(i).EndDate = d(i).EndDate
			drawdowns(i).RecoveryDate = d(i).RecoveryDate
			drawdowns(i).High = d(i).High
			drawdowns(i).Low = d(i).Low
		Next

		' Replaces mRP. RepPeriodic, and the Daily, Weekly, Monthly and Annual data read below,
		' all come from this new report.
		mRP = New pmReports.ReportPeriodic(eArr, runups, drawdowns, initCap, annualRiskFreeRate, sharpePeriod, mFormatter)

		Dim pp As pmStruct.pmData.PeriodResult = mRP.CalculatePeriodReturnData()
		' Fills only the outputs the custom objective asks for. Any error is logged and swallowed,
		' so the period result is still returned.
		Try
			If (Not pcCustObj Is Nothing) Then
				If (pcCustObj.PeriodicResultsRequired) Then
					pcCustObj.PeriodicResults = GetOptPeriodResults(pp)
				End If

				If (pcCustObj.DailyReturnsRequired) Then
					pcCustObj.DailyReturns = PeriodToExPeriodReturnArray(mRP.DailyData)
				End If

				If (pcCustObj.WeeklyReturnsRequired) Then
					pcCustObj.WeeklyReturns = PeriodToExPeriodReturnArray(mRP.WeeklyData)
				End If

				If (pcCustObj.MonthlyReturnsRequired) Then
					pcCustObj.MonthlyReturns = PeriodToExPeriodReturnArray(mRP.MonthlyData)
				End If

				If (pcCustObj.AnnualReturnsRequired) Then
					pcCustObj.AnnualReturns = PeriodToExPeriodReturnArray(mRP.AnnualData)
				End If
			End If
		Catch ex As Exception
			PexErrorLog.Write("Error CalculatePeriodData - Cust Obj - " & ex.Message)
		End Try
		Return pp
	End Function

	''' <summary>
	''' Nothing in gives Nothing out. An empty list gives a zero-length array, because arr is
	''' dimensioned to -1.
	''' </summary>
	Private Function PeriodToExPeriodReturnArray(ByRef p As List(Of pmReports.ReportPeriodic.EquityPeriod)) As pmInterface.pmExData.exPeriodReturn()
		If (p Is Nothing) Then
			Return Nothing
		End If
		Dim arr(p.Count - 1) As pmInterface.pmExData.exPeriodReturn
		For i As Integer = 0 To p.Count - 1
			arr(i) = New pmInterface.pmExData.exPeriodReturn(p(i).StartDate, p(i).Equity, p(i).Change, p(i).PctChange, p(i).PctChangeFixed)
		Next
		Return arr
	End Function

	''' <summary>
	''' Copies the period result field by field into the exchange type used by custom objectives.
	''' </summary>
	Private Function GetOptPeriodResults(ByVal pp As pmStruct.pmData.PeriodResult) As pmInterface.pmExData.exPeriodResult
		Dim res As New pmInterface.pmExData.exPeriodResult
		res.AverageDailyReturn = pp.AverageDailyReturn
		res.StdDevDailyReturn = pp.StdDevDailyReturn
		res.AverageMonthlyReturn = pp.AverageMonthlyReturn
		res.StdDevMonthlyReturn = pp.StdDevMonthlyReturn
		res.AverageAnnualReturn = pp.AverageAnnualReturn
		res.StdDevAnnualReturn = pp.StdDevAnnualReturn
		res.AverageWeeklyReturn = pp.AverageWeeklyReturn
		res.StdDevWeeklyReturn = pp.StdDevWeeklyReturn
		res.AverageDailyReturnPct = pp.AverageDailyReturnPct
		res.StdDevDailyReturnPct = pp.StdDevDailyReturnPct
		res.AverageMonthlyReturnPct = pp.AverageMonthlyReturnPct
		res.StdDevMonthlyReturnPct = pp.StdDevMonthlyReturnPct
		res.AverageAnnualReturnPct = pp.AverageAnnualReturnPct
		res.StdDevAnnualReturnPct = pp.StdDevAnnualReturnPct
		res.AverageWeeklyReturnPct = pp.AverageWeeklyReturnPct
		res.StdDevWeeklyReturnPct = pp.StdDevWeeklyReturnPct
		res.PctYearsProfitable = pp.PctYearsProfitable
		res.PctMonthsProfitable = pp.PctMonthsProfitable
		res.PctWeeksProfitable = pp.PctWeeksProfitable
		res.PctDaysProfitable = pp.PctDaysProfitable
		res.BestTwelveMonthReturn = pp.BestTwelveMonthReturn
		res.BestTwelveMonthReturnPct = pp.BestTwelveMonthReturnPct
		res.BestTwelveMonthReturnStart = pp.BestTwelveMonthReturnStart
		res.BestTwelveMonthReturnEnd = pp.BestTwelveMonthReturnEnd
		res.BestTwelveMonthReturnPctStart = pp.BestTwelveMonthReturnPctStart
		res.BestTwelveMonthReturnPctEnd = pp.BestTwelveMonthReturnPctEnd
		res.WorstTwelveMonthReturn = pp.WorstTwelveMonthReturn
		res.WorstTwelveMonthReturnPct = pp.WorstTwelveMonthReturnPct
		res.WorstTwelveMonthReturnStart = pp.WorstTwelveMonthReturnStart
		res.WorstTwelveMonthReturnEnd = pp.WorstTwelveMonthReturnEnd
		res.WorstTwelveMonthReturnPctStart = pp.WorstTwelveMonthReturnPctStart
		res.WorstTwelveMonthReturnPctEnd = pp.WorstTwelveMonthReturnPctEnd
		res.NumMonths = pp.NumMonths
		res.NumYears = pp.NumYears
		res.NumWeeks = pp.NumWeeks
		res.NumDays = pp.NumDays
		res.CompoundAnnualReturn = pp.CompoundAnnualReturn
		res.CompoundMonthlyReturn = pp.CompoundMonthlyReturn
		res.AnnualizedSharpeRatio = pp.AnnualizedSharpeRatio
		res.ReturnNDaysOut = pp.ReturnNDaysOut
		res.KRatio = pp.KRatio
		res.RRR = pp.RRR
		res.SharpeRatio = pp.SharpeRatio
		res.MaxEquityDrawdown = pp.MaxEquityDrawdown
		res.AvgEquityDrawdown = pp.AvgEquityDrawdown
		res.StdDevEquityDrawdown = pp.StdDevEquityDrawdown
		res.MaxEquityDrawdownDate = pp.MaxEquityDrawdownDate
		res.MaxEquityPctDrawdown = pp.MaxEquityPctDrawdown
		res.AvgEquityPctDrawdown = pp.AvgEquityPctDrawdown
		res.StdDevEquityPctDrawdown = pp.StdDevEquityPctDrawdown
		res.MaxEquityPctDrawdownDate = pp.MaxEquityPctDrawdownDate
		res.MaxEquityRunup = pp.MaxEquityRunup
		res.AvgEquityRunup = pp.AvgEquityRunup
		res.StdDevEquityRunup = pp.StdDevEquityRunup
		res.MaxEquityRunupDate = pp.MaxEquityRunupDate
		res.MaxEquityPctRunup = pp.MaxEquityPctRunup
		res.AvgEquityPctRunup = pp.AvgEquityPctRunup
		res.StdDevEquityPctRunup = pp.StdDevEquityPctRunup
		res.MaxEquityPctRunupDate = pp.MaxEquityPctRunupDate
		res.AverageTimeToRecovery = pp.AverageTimeToRecovery
		res.AverageTimeBetweenEquityPeaks = pp.AverageTimeBetweenEquityPeaks
		res.LongestTimeBetweenEquityPeaks = pp.LongestTimeBetweenEquityPeaks
		Return res
	End Function

#End Region


	''' <summary>
	''' A NaN score is stored but never marked significant. The significance table is created on the
	''' first non-NaN call and then reused.
	''' </summary>
	Public Sub setTScore(ByRef rec As pmStruct.pmData.TradeResultRecord, ByVal v As Double, ByVal df As Integer, ByVal alfaLevel As Double)
		If Double.IsNaN(v) Then
			rec.tScore = v
			rec.Significance = False
		Else
			rec.tScore = v
			If (sigTable Is Nothing) Then
				sigTable = New TableOfSignificance()
			End If
			rec.Significance = sigTable.isSignificant(v, df, alfaLevel)
		End If
	End Sub
#End Region

#Region "Add to Result Grids"

	' One idea for cleaning this up (but still heterogenous) over another encapsulated class is using a List(Of object)
	' rather of an array. To illustrate:
	' Table.rows.add(New List(of object)(columnCount){row1data, row2data}.ToArray())

	Private Sub AddTitleRow(ByVal table As DataTable, ByVal titleID As Integer, ByVal columnCount As Integer)
		' Converts the integer title to a string and adds the row through the string overload.
		AddTitleRow(table, Convert.ToString(titleID), columnCount)
	End Sub

	' AddTitleRow is called from a function that returns the fields ordinal in the data table. 
	' I have to pass in the integer value of the ordinal because this will fill a row then
	' that calls useful functions such as AddRowData below. If you add a cell to a row by indexing
	' into the array, you'll need to pass in a new field (ordinal+1)
	Private Sub AddTitleRow(ByVal table As DataTable, ByVal title As String, ByVal columnCount As Integer)
		' Adds a row with the title in the first column and columnCount - 1 empty cells after it;
		' a columnCount of 1 gives the title alone.
		With New List(Of Object)(columnCount) : .Add(title)
			For i As Integer = 1 To columnCount - 1
				.Add(Nothing)
			Next
			table.Rows.Add(.ToArray())
		End With
	End Sub

	''' <summary>
	''' Adds four cells: the field ID and three values, each formatted invariantly. The list
	''' capacity is only an initial size.
	''' </summary>
	Private Sub AddDataRow(ByVal table As DataTable, ByVal iFieldID As Integer, ByVal val1 As Double, ByVal val2 As Double, ByVal val3 As Double)
		With New List(Of Object)(3) From {
				mFormatter.FormatInvariant(iFieldID, ""),
				mFormatter.FormatInvariant(val1, ""),
				mFormatter.FormatInvariant(val2, ""),
				mFormatter.FormatInvariant(val3, "")
			}
			table.Rows.Add(.ToArray())
		End With
	End Sub

	''' <summary>
	''' Dates are turned into OLE Automation numbers before formatting, so they are written the same
	''' way as the numeric overload writes its values.
	''' </summary>
	Private Sub AddDataRow(ByVal table As DataTable, ByVal iFieldID As Integer, ByVal val1 As DateTime, ByVal val2 As DateTime, ByVal val3 As DateTime)
		With New List(Of Object)(3) From {
				mFormatter.FormatInvariant(iFieldID, ""),
				mFormatter.FormatInvariant(val1.ToOADate, ""),
				mFormatter.FormatInvariant(val2.ToOADate, ""),
				mFormatter.FormatInvariant(val3.ToOADate, "")
			}
			table.Rows.Add(.ToArray())
		End With
	End Sub

	''' <summary>
	''' The field ID is formatted, but the three string cells are added exactly as passed.
	''' </summary>
	Private Sub AddDataRow(ByVal table As DataTable, ByVal iFieldID As Integer, ByVal cell1 As String, ByVal cell2 As String, ByVal cell3 As String)
		With New List(Of Object)(3) From {
				mFormatter.FormatInvariant(iFieldID, ""),
				cell1,
				cell2,
				cell3
			}
			table.Rows.Add(.ToArray())
		End With
	End Sub

	Private Sub AddDataRow(ByVal table As DataTable, ByVal cell1 As String, ByVal cell2 As String, ByVal cell3 As String,
													ByVal cell4 As String, ByVal cell5 As String, ByVal cell6 As Boolean, ByVal cell7 As Boolean)
		' Adds seven cells. The two Booleans go in unchanged rather than as text.
		With New List(Of Object)(6) From {
				cell1, cell2, cell3, cell4, cell5, cell6, cell7
			}
				table.Rows.Add(.ToArray())
		End With
	End Sub

	Private Sub AddDataRow(ByVal table As DataTable, ByVal cell1 As String, ByVal cell2 As String, ByVal cell3 As String,
														 ByVal cell4 As String, ByVal cell5 As String, ByVal cell6 As Boolean)
		' Adds six cells, with the last one a Boolean.
		With New List(Of Object)(6) From {
				cell1, cell2, cell3, cell4, cell5, cell6
			}
				table.Rows.Add(.ToArray())
		End With
	End Sub


	Private Sub AddDataRow(ByVal table As DataTable, ByVal cell1 As String, ByVal cell2 As String, ByVal cell3 As String,
														 ByVal cell4 As String, ByVal cell5 As String)
		' Adds five strings, passed as a String array.
		With New List(Of String)(5) From {
				cell1, cell2, cell3, cell4, cell5
			}
				table.Rows.Add(.ToArray())
		End With
	End Sub

	Private Sub AddDataRow(ByVal table As DataTable, ByVal cell1 As Integer, ByVal cell2 As String, ByVal cell3 As String,
														 ByVal cell4 As String, ByVal cell5 As String)
		' The integer first cell is converted with Convert.ToString, so every cell in the row is a
		' string.
		With New List(Of String)(5) From {
				Convert.ToString(cell1), cell2, cell3, cell4, cell5
			}
				table.Rows.Add(.ToArray())
		End With
	End Sub

#End Region

End Class
