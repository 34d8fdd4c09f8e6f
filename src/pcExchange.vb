Imports pmDataSetProviders
Imports pmError
Imports pmStruct.pmData

''' <summary>
''' Supports Currency Exchange for portfolio during simulation
''' </summary>
''' <remarks>
''' Initially there will be no exchange rate support. If two portfolios are trading and one is based in one currency 
''' while the other is based in another, then the trades for conversion for appropriate currencies 
''' will not be done at the current rates; instead, a conversion multiplier = 1 will be used. 
''' 
''' Once support is added for daily/intraday currency exchange rates, they will be applied by referencing the table 
''' for the trade date. This will be done in the pcPTTE classes that process the trades. Fx rates will not be used until
''' time of trade; up and down fx rates are used for those 2 scenarios.
''' </remarks>
Public Class pcExchange

    Public Class ExchangeRateSeries
        Private conversionRateID As Integer
        Private dailybars As Boolean
        Private minIdx, maxIdx, currentIdx As Integer
        Private currentDate As Date
        Private winRate, lossRate As Double
        Private currencyDSP As dspCurrency

        ''' <summary>
        ''' Rates for the whole start-to-end range load once here. Later lookups read from this
        ''' provider and do not reload.
        ''' </summary>
        Public Sub New(ByVal crID As Integer, ByVal isdailyrate As Boolean, ByVal startDate As Date, ByVal endDate As Date)
            Me.conversionRateID = crID
            Me.dailybars = isdailyrate
            currencyDSP = New dspCurrency()
            currencyDSP.InitializeExchangeRate(crID, isdailyrate, startDate, endDate)

            If dspLogCfg.DebugLogsEnabled Then
                currencyDSP.LogExchangeRates()
            End If

        End Sub
        Public ReadOnly Property ID() As Integer
            Get
                Return Me.conversionRateID
            End Get
        End Property
        Public ReadOnly Property IsDailyRate() As Boolean
            Get
                Return Me.dailybars
            End Get
        End Property

        ''' <summary>
        ''' Loads the effective rates for exchDate into the shared provider and then reads one of
        ''' them. The load must come first, or the previous date's rates are returned.
        ''' </summary>
        Public Function GetRateOnDate(ByVal exchDate As Date, ByVal bIsWinning As Boolean, ByVal bIsShort As Boolean) As Double
            currencyDSP.GetEffectiveRatesForDate(exchDate)
            If bIsWinning Then
                Return currencyDSP.WinningExchangeRate
            Else
                Return currencyDSP.LosingExchangeRate
            End If


        End Function

    End Class

    Private exchangeRates() As ExchangeRateSeries = Nothing
    Private mCurrentDate As Date = Nothing
    Private mStartDate As Date = Date.MaxValue    'start date of earliest period
    Private mEndDate As Date = Date.MinValue    'end date of latest period
    Private mPortfolioCurrency As String

    Public Sub New(portCurr As String, startDate As Date, endDate As Date)
        mPortfolioCurrency = portCurr
        mStartDate = startDate
        mEndDate = endDate
    End Sub

    ''' <summary>
    ''' Returns the multiplier for a trade result. The first series matching both crID and the
    ''' daily/intraday flag is used; with no match, 1 leaves the amount unchanged.
    ''' </summary>
    Public Function ExchangeRate(ByVal crID As Integer, ByVal isDailyRate As Boolean, ByVal dPosProfit As Double, ByVal bIsShort As Boolean, ByVal crDate As Date) As Double
        Dim bIsWinningTrade As Boolean = False
        ' Zero profit counts as a losing trade and gets the losing rate.
        If dPosProfit > 0 Then
            bIsWinningTrade = True
        End If

        If exchangeRates IsNot Nothing Then
            For j As Integer = 0 To exchangeRates.Length - 1
                If crID = exchangeRates(j).ID And isDailyRate = exchangeRates(j).IsDailyRate Then
                    'does not use roll rates that are based on short rates. These are dynamically computed 
                    Return exchangeRates(j).GetRateOnDate(crDate, bIsWinningTrade, bIsShort)
                End If
            Next
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Ids below 1 are skipped. Duplicates are not checked, and ExchangeRate only ever reaches the
    ''' first series added for a key.
    ''' </summary>
    Public Sub AddConversionRate(ByVal crID As Integer, ByVal isDailyRate As Boolean)
        If crID < 1 Then
            Return '0 and negative crIDs mean no exchange/roll rate. Do not add them to the list
        End If

        If exchangeRates Is Nothing Then
            ReDim exchangeRates(0)
        Else
            ' Grows the array by one slot per added series, copying the existing entries.
            ReDim Preserve exchangeRates(exchangeRates.Length)
        End If
        ' Each series takes the portfolio range given to New, so every series covers the same
        ' dates.
        exchangeRates(exchangeRates.Length - 1) = New ExchangeRateSeries(crID, isDailyRate, mStartDate, mEndDate)
        'give it definite range
    End Sub


End Class
