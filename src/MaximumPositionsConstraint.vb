''' <summary>
''' Rejects an order when it would push the number of open positions past a configured limit,
''' counted across the whole portfolio or, when built for per-symbol use, for the order's instrument
''' alone. The limit is a single long parameter that InitParameters registers and MaxPositionCount
''' reads back. Disallowed adds the current positions, the queued open orders that would open new
''' positions and the checked order itself. It compares that sum with the limit and builds the
''' message that is returned and optionally logged. Because mPrevOrderReversal persists between
''' calls, the order in which orders are checked changes the counts.
''' </summary>
Friend Class MaximumPositionsConstraint
    Inherits pcConstraint

    ''' <summary>
    ''' Fixed by the constructor; when True, open orders are filtered to the checked instrument and
    ''' an over-limit total is recounted for that instrument alone.
    ''' </summary>
    Private mConstrainBySymbol As Boolean
    ''' <summary>
    ''' Persists between Disallowed calls: a checked ReversalEntry order sets it, so the next
    ''' checked non-reversal order counts as that reversal's entry rather than as a new position.
    ''' </summary>
    Private mPrevOrderReversal As Boolean = False

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="bConstrainBySymbol">True if separate symbol constraints are required.</param>
    ''' <param name="thePortfolio">The portfolio.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal bConstrainBySymbol As Boolean, ByVal thePortfolio As pcPortfolio)
        MyBase.New(thePortfolio)
        mConstrainBySymbol = bConstrainBySymbol
    End Sub

    Private ReadOnly Property MaxPositionCount As Double
        Get
            Return MyBase.ParameterValue(pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_LIMIT)
        End Get
    End Property

    ''' <summary>
    ''' Method to initialize the custom parameters for the constraint
    ''' The constraint need only override this and call AddParameter() for each custom paramter.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub InitParameters()
        ' Registered under the same resource key that MaxPositionCount reads back, with a default
        ' of 10.
        MyBase.AddParameter(pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_LIMIT, pmStruct.pmData.enumParamType.LongParam, 10, "")
    End Sub

    Protected Overrides Function Disallowed(ByVal portBar As Integer, ByRef grp As pcGroup, ByRef prc As pcPrice, ByRef ord As TSEngineWrapper.CTradeOrderEvent, ByRef infoString As String) As Boolean
        Dim bDisallow As Boolean = False
        infoString = ""
        ' Fix truncates toward zero, so a stored value of 10.7 gives a limit of 10.
        Dim iMaxCount As Integer = CInt(Fix(MaxPositionCount))
        Dim pos As pcPositions = mPortfolio.Positions
        ' Counts every portfolio position, even in per-symbol mode.
        Dim portfolioPositionCount As Integer = pos.Count
        Dim potentialPositionCount As Integer = 0
        Dim bPreceedingOrderReversal As Boolean = False
        Dim po As pmStruct.pmData.PortfolioOpenOrder

        ' A reversal order adds nothing and makes the next non-reversal order count as its entry,
        ' so the pair adds no position; for example, with a limit of 10, 8 positions and open
        ' orders reversal, entry, entry, the potential count is 1.
        For Each po In mPortfolio.OpenOrders
            If Not mConstrainBySymbol Or (mConstrainBySymbol And po.InstrumentID = prc.InstrumentID) Then

                If po.IsReversal Then
                    'Flag that there is preceeding reversal for next entry
                    bPreceedingOrderReversal = True
                Else
                    If Not bPreceedingOrderReversal Then
                        'Count this as a new position if:
                        ' 1. the ordre is not an entry of a reversal
                        ' 2. and there isn't a preceeding reversal order for the same instrument"
                        potentialPositionCount += 1
                    End If

                    ' Cleared so that only the first order after a reversal is skipped.
                    bPreceedingOrderReversal = False
                End If
            End If
        Next

        Dim wouldBeTotalPositionCount As Integer = portfolioPositionCount + potentialPositionCount

        ' Continuing the example, a plain checked order brings the total to 10, which equals the
        ' limit and so passes the strict test below.
        If ord.OrderFillType = TSEngineWrapper.OrderFillTypeEnum.ReversalEntry Then    'This is an entry reversal order
            'If it is a reversal - set for future orders
            mPrevOrderReversal = True
        Else
            If Not mPrevOrderReversal Then      'New Position
                wouldBeTotalPositionCount += 1
            End If

            'Reset incase subsequent reversal exit preceeds another entry
            mPrevOrderReversal = False
        End If

        If wouldBeTotalPositionCount > iMaxCount Then
            If mConstrainBySymbol Then
                ' Recounts from scratch using only the positions and orders on the checked
                ' instrument.
                portfolioPositionCount = 0
                potentialPositionCount = 0
                Dim symbol As String = prc.Instrument.Symbol
                Dim insId As Integer = prc.InstrumentID

                wouldBeTotalPositionCount = 0

                For i As Integer = 0 To pos.Count - 1
                    If pos.Items(i).InstrumentId = insId Then
                        portfolioPositionCount += 1

                        If wouldBeTotalPositionCount >= iMaxCount Then
                            bDisallow = True

                            infoString = String.Format(pmResources.Properties.Resources.DISPLAY_MAX_OPEN_POSITION_COUNT_REACHED, iMaxCount, symbol)

                            Exit For
                        End If
                    End If
                Next

                For Each po In mPortfolio.OpenOrders
                    ' Here every entry order for the instrument counts, without reversal pairing.
                    If po.InstrumentID = insId AndAlso po.IsEntry Then
                        potentialPositionCount += 1
                    End If
                Next

                ' The 1 is the checked order itself, whatever its fill type.
                wouldBeTotalPositionCount = portfolioPositionCount + potentialPositionCount + 1

                If wouldBeTotalPositionCount > iMaxCount Then
                    bDisallow = True

                    infoString = String.Format(pmResources.Properties.Resources.DISPLAY_MAX_NUMBER_OPEN_POSITIONS_PER_SYMBOL,
                                               portfolioPositionCount, potentialPositionCount, wouldBeTotalPositionCount, iMaxCount, symbol)
                Else
                    'Not disallowed or max reached - record max position violation even though only closeout is allowed.
                    infoString = String.Format(pmResources.Properties.Resources.DISPLAY_OPEN_POSITION_COUNT_PER_SYMBOL,
                                               portfolioPositionCount, potentialPositionCount, wouldBeTotalPositionCount, iMaxCount, symbol)
                End If
            Else
                bDisallow = True

                infoString = String.Format(pmResources.Properties.Resources.DISPLAY_MAX_NUMBER_OPEN_POSITIONS, portfolioPositionCount, potentialPositionCount, wouldBeTotalPositionCount, iMaxCount)
            End If
        Else
            infoString = String.Format(pmResources.Properties.Resources.DISPLAY_OPEN_POSITION_COUNT, portfolioPositionCount, potentialPositionCount, wouldBeTotalPositionCount, iMaxCount)
        End If

        If pmDataSetProviders.dspLogCfg.DebugLogsEnabled Then
            Dim str As String = "********* " & _
                                pmDataSetProviders.PortfolioConstraint.ConstraintTypeNameToString(Type) & " check " & _
                                prc.Instrument.Symbol & " on "

            If prc.IsIntraday Then
                ' Intraday bars log the time to the minute; daily bars log only the short date.
                str &= prc.BarDate(0).ToString("yyyyMMdd HHmm")
            Else
                str &= prc.BarDate(0).ToShortDateString
            End If

            If pmDataSetProviders.dspLogCfg.DebugLogsEnabled Then pmError.PexErrorLog.WriteWithoutTimestamp(str, pmDataSetProviders.dspLogCfg.ConstraintLog)

            If bDisallow Then
                str = "Order Cancelled for Constraint Violation: " & infoString
            Else
                str = "Order Accepted: " & infoString
            End If

            If pmDataSetProviders.dspLogCfg.DebugLogsEnabled Then
                pmError.PexErrorLog.WriteWithoutTimestamp(str, pmDataSetProviders.dspLogCfg.ConstraintLog)
            End If
        End If

        Return bDisallow
    End Function

End Class
