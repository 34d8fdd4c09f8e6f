Imports pmStruct.pmData

''' <summary>
''' Refuses an entry order when, with the order added, the portfolio's margin or open position
''' value divided by equity (or by the fixed initial capital) passes the limit parameter. Exits
''' are never refused. Pending orders are not counted, only open positions and this order.
''' </summary>
Friend Class MarginOrOpenRatioConstraint
    Inherits pcConstraint

    Private mRatio As enumRatioType
    Private mDenominator As enumDenomType
    Private mDefaultLimit As Double

    ''' <param name="ratio">What is measured: margin, long, short, gross or net open value.</param>
    ''' <param name="denominator">What it is divided by: equity, fixed capital, or nothing.</param>
    ''' <param name="limit">Initial value of the limit parameter (1 = 100%).</param>
    Public Sub New(ByVal ratio As enumRatioType, ByVal denominator As enumDenomType, ByVal limit As Double, Optional ByVal thePortfolio As pcPortfolio = Nothing)
        MyBase.New(thePortfolio)
        mRatio = ratio
        mDenominator = denominator
        mDefaultLimit = limit
    End Sub

    Private ReadOnly Property Limit As Double
        Get
            Return MyBase.ParameterValue(pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_LIMIT)
        End Get
    End Property

    Public Overrides Sub InitParameters()
        MyBase.AddParameter(pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_LIMIT, enumParamType.NUMERIC, mDefaultLimit, "")
    End Sub

    Protected Overrides Function Disallowed(ByVal portBar As Integer, ByRef grp As pcGroup, ByRef prc As pcPrice, ByRef ord As TSEngineWrapper.CTradeOrderEvent, ByRef infoString As String) As Boolean
        infoString = ""
        If Not ord.IsEntryOrder() Then Return False

        Dim eq As pcEquity = mPortfolio.Equity
        Dim longAmt As Double = Math.Abs(eq.OpenLong(portBar))
        Dim shortAmt As Double = Math.Abs(eq.OpenShort(portBar))
        ' The order valued as AddPosition values it (target price or close, with costs).
        Dim orderAmt As Double = Math.Abs(mPortfolio.Positions.AddPosition(grp, prc, ord, True))
        If ord.IsLongOrder() Then longAmt += orderAmt Else shortAmt += orderAmt

        Dim numerator As Double = 0
        Select Case mRatio
            Case enumRatioType.RatioMargin, enumRatioType.rtMargin
                Dim pos As pcPositions = mPortfolio.Positions
                For i As Integer = 0 To pos.Count - 1
                    Dim p As pcPositions.Position = pos.Items(i)
                    numerator += p.Contracts * p.PriceObj.Instrument.Margin(p.Price) * p.EntryExchangeRate
                Next
                Dim px As Double = If(ord.TargetPrice = 0, prc.Close(0), ord.TargetPrice)
                numerator += ord.Quantity * prc.Instrument.Margin(px) *
                    mPortfolio.ExchangeRates.ExchangeRate(prc.Instrument.ConversionRateID, grp.IsDaily, 0, Not ord.IsLongOrder(), mPortfolio.CurrentBarDate())
            Case enumRatioType.RatioNetLong, enumRatioType.rtLongPos
                numerator = longAmt
            Case enumRatioType.RatioNetShort, enumRatioType.rtShortPos
                numerator = shortAmt
            Case enumRatioType.RatioGrossPosn, enumRatioType.rtGrossPos
                numerator = longAmt + shortAmt
            Case enumRatioType.rtNetOpenPos
                numerator = Math.Abs(longAmt - shortAmt)
            Case Else
                ' No measure for this ratio type (e.g. stop-to-close): nothing is refused.
                Return False
        End Select

        Dim denominator As Double = 1
        Select Case mDenominator
            Case enumDenomType.SystemCurrencyEquity, enumDenomType.denEquity
                denominator = eq.Equity(portBar)
            Case enumDenomType.TotalVar, enumDenomType.denFixed
                denominator = mPortfolio.InitialCapital
        End Select

        Dim ratio As Double = numerator / denominator
        If ratio > Limit Then
            infoString = String.Format("ratio {0:0.####} exceeds limit {1}", ratio, Limit)
            Return True
        End If
        infoString = String.Format("ratio {0:0.####} within limit {1}", ratio, Limit)
        Return False
    End Function

End Class
