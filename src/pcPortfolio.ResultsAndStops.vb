' Exposes a portfolio's running results to the trading engine through IDataProviderPortfolio, and
' defines three helper types used around a backtest. The interface members read realized and open
' figures from the equity tracker at the current bar, and open counts from the position list, and
' hand them back through ByRef summary structures. OrderReportRecord flattens an engine order
' event, its group, its instrument and the current position into one report row with a numeric
' action code. PortfolioResults holds the scores and parameter sets of one backtest or walkforward
' iteration and can render the parameters as XML. pcPortfolioStop loads a portfolio stop
' calculation from a DLL by reflection, keeps its parameter list in step with it and forwards
' per-bar calls to it.
Imports TSEngineWrapper
Imports pmInterface
Imports pmStruct
Imports pmStruct.pmData
Imports pmError
Imports System.Reflection
Imports System.IO
Imports pmDataSetProviders
Imports pmReports
Partial Public Class pcPortfolio
    Implements IDataProviderPortfolio


#Region "Member"

    'Book keeping

#End Region

    ''' <summary>
    ''' Handler signatures for backtest, walkforward iteration, genetic-algorithm and data-load
    ''' progress notifications; each only fixes the arguments a subscriber receives, such as an
    ''' iteration number or a bar date.
    ''' </summary>
    Public Delegate Sub BacktestCompleteEventHandler()
    Public Delegate Sub BarComplete2EventHandler(ByVal barDate As Date)
    Public Delegate Sub BarCompleteEventHandler(ByVal barID As Integer)
    Public Delegate Sub BeginBacktestEventHandler(ByVal iterations As Integer)
    Public Delegate Sub BeginGAIterationEventHandler(ByVal iteration As Integer)
    Public Delegate Sub BeginGARoundEventHandler()
    Public Delegate Sub BeginGeneticAlgorithmEventHandler(ByVal i As Integer, ByVal dBeginDate As Date, ByVal dEndDate As Date)
    Public Delegate Sub BeginIteration2EventHandler(ByVal iteration As Integer, ByVal dBeginDate As Date, ByVal dEndDate As Date)
    Public Delegate Sub BeginIterationEventHandler(ByVal iteration As Integer, ByVal iBeginBar As Integer, ByVal iEndBar As Integer)
    Public Delegate Sub CompleteGAIterationEventHandler(ByVal iteration As Integer)
    Public Delegate Sub CompleteGARoundEventHandler(ByVal i As Integer, ByVal v As Double)
    Public Delegate Sub CompleteGeneticAlgorithmEventHandler()
    Public Delegate Sub CompleteIterationEventHandler(ByVal iteration As Integer)
    Public Delegate Sub DataLoadProgressEventEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub GABarCompleteEventHandler(ByVal barDate As Date)
    Public Delegate Sub SaveIterationResultsEventHandler(ByVal iteration As Integer, ByVal currentStep As Integer, ByVal totalSteps As Integer, ByVal stepname As String)

    'callback frm engine wrapper
    Private ReadOnly Property IDataProviderPortfolio_PortfolioID As Integer Implements IDataProviderPortfolio.PortfolioID
        Get
            ' Explicit implementation, so the engine sees the id through the interface while class
            ' code uses the field directly.
            Return mPortfolioId
        End Get
    End Property

    ''' <summary>
    ''' The engine's view of the public InitialCapital, Name and PortfolioID (pcPortfolio.vb).
    ''' </summary>
    Private ReadOnly Property IDataProviderPortfolio_InitialCapital As Double Implements IDataProviderPortfolio.InitialCapital
        Get
            Return mInitialCapital

        End Get
    End Property
    ''' <summary>
    ''' Unlike the other interface properties, this one is also public on the class and returns the
    ''' portfolio's base currency unchanged.
    ''' </summary>
    Public ReadOnly Property Currency As String Implements IDataProviderPortfolio.Currency
        Get
            Return mBaseCurrency
        End Get
    End Property
    Public Function getStrategyGroup(ByVal theStrategyGroupID As UInt32) As IDataProviderStrategyGroup Implements IDataProviderPortfolio.getStrategyGroup
        ' The lookup itself is left to GroupById; whatever it returns for an unknown id reaches
        ' the engine as is.
        Return GroupById(theStrategyGroupID)
    End Function
    Private ReadOnly Property IDataProviderPortfolio_Name As String Implements IDataProviderPortfolio.Name
        Get
            Return mName
        End Get
    End Property
    ''' <summary>
    ''' Every figure is read from the equity tracker at mCurrentBar, so the summary reflects trades
    ''' closed up to the bar being processed, not the final result. It fills the caller's structure
    ''' in place and returns True on every path.
    ''' </summary>
    Public Function GetRealizedSummary(ByRef Param As RealizedTradeSummary) As Boolean Implements IDataProviderPortfolio.GetRealizedSummary
        Param.GrossLoss = Me.mEquity.RealizedGrossLoss(Me.mCurrentBar)
        Param.GrossProfit = Me.mEquity.RealizedGrossProfit(Me.mCurrentBar)
        Param.NetProfit = Me.mEquity.RealizedGain(Me.mCurrentBar)
        Param.NumLosTrades = Me.mEquity.NumLossTrades(Me.mCurrentBar)
        Param.NumWinTrades = Me.mEquity.NumWinTrades(Me.mCurrentBar)
        Param.TotalTrades = Me.mEquity.NumTrades(Me.mCurrentBar)

        Return True
    End Function
    ''' <summary>
    ''' Same as GetRealizedSummary but restricted to long trades, from the tracker's long-only
    ''' series at the current bar; it also returns True on every path.
    ''' </summary>
    Public Function GetRealizedSummaryLong(ByRef Param As RealizedTradeSummary) As Boolean Implements IDataProviderPortfolio.GetRealizedSummaryLong
        Param.GrossLoss = Me.mEquity.RealizedLongGrossLoss(Me.mCurrentBar)
        Param.GrossProfit = Me.mEquity.RealizedLongGrossProfit(Me.mCurrentBar)
        Param.NetProfit = Me.mEquity.RealizedLongGain(Me.mCurrentBar)
        Param.NumLosTrades = Me.mEquity.NumLongLossTrades(Me.mCurrentBar)
        Param.NumWinTrades = Me.mEquity.NumLongWinTrades(Me.mCurrentBar)
        Param.TotalTrades = Me.mEquity.NumLongTrades(Me.mCurrentBar)

        Return True
    End Function
    ''' <summary>
    ''' Short-side counterpart of GetRealizedSummaryLong, with the same current-bar reading and
    ''' constant True result.
    ''' </summary>
    Public Function GetRealizedSummaryShort(ByRef Param As RealizedTradeSummary) As Boolean Implements IDataProviderPortfolio.GetRealizedSummaryShort
        Param.GrossLoss = Me.mEquity.RealizedShortGrossLoss(Me.mCurrentBar)
        Param.GrossProfit = Me.mEquity.RealizedShortGrossProfit(Me.mCurrentBar)
        Param.NetProfit = Me.mEquity.RealizedShortGain(Me.mCurrentBar)
        Param.NumLosTrades = Me.mEquity.NumShortLossTrades(Me.mCurrentBar)
        Param.NumWinTrades = Me.mEquity.NumShortWinTrades(Me.mCurrentBar)
        Param.TotalTrades = Me.mEquity.NumShortTrades(Me.mCurrentBar)

        Return True
    End Function
    ''' <summary>
    ''' Open position count comes from the live position collection, while open equity and open
    ''' profit are read from the equity tracker at the current bar, so both describe the state as of
    ''' mCurrentBar.
    ''' </summary>
    Public Function GetUnrealizedSummary(ByRef Param As UnrealizedTradeSummary) As Boolean Implements IDataProviderPortfolio.GetUnrealizedSummary
        Param.Count = Me.mPositions.Count
        Param.Equity = Me.mEquity.OpenAmt(Me.mCurrentBar)
        Param.NetProfit = Me.mEquity.OpenProfit(Me.mCurrentBar)

        Return True
    End Function
    ''' <summary>
    ''' Long-only view of GetUnrealizedSummary: the count comes from the positions' long tally, and
    ''' equity and profit from the tracker's long series.
    ''' </summary>
    Public Function GetUnrealizedSummaryLong(ByRef Param As UnrealizedTradeSummary) As Boolean Implements IDataProviderPortfolio.GetUnrealizedSummaryLong
        Param.Count = Me.mPositions.NumberOfLongPositions
        Param.Equity = Me.mEquity.OpenLong(Me.mCurrentBar)
        Param.NetProfit = Me.mEquity.OpenLongProfit(Me.mCurrentBar)

        Return True
    End Function
    ''' <summary>
    ''' Short-only view of GetUnrealizedSummary, built the same way from the short tally and short
    ''' series.
    ''' </summary>
    Public Function GetUnrealizedSummaryShort(ByRef Param As UnrealizedTradeSummary) As Boolean Implements IDataProviderPortfolio.GetUnrealizedSummaryShort
        Param.Count = Me.mPositions.NumberOfShortPositions
        Param.Equity = Me.mEquity.OpenShort(Me.mCurrentBar)
        Param.NetProfit = Me.mEquity.OpenShortProfit(Me.mCurrentBar)

        Return True
    End Function

    ''' <summary>
    ''' One row of an order report, built from an engine order event together with the group and
    ''' price objects it belongs to. All fields are public and filled once in the constructor.
    ''' </summary>
    Public Class OrderReportRecord
        Public GroupId As Integer
        Public InstrumentID As Integer
        Public IsExit As Boolean
        Public IsShort As Boolean
        Public IsShortEntry As Boolean
        Public IsShortExit As Boolean
        Public Reason As String = ""
        Public LimitPrice As Double
        Public BarDate As Date = Date.MinValue
        Public Symbol As String
        Public Type As Integer
        Public TypeString As String
        Public SystemGroupName As String
        Public Amount As Double
        Public DataCompression As Integer
        Public IntradayMinutes As Integer
        Public SignalName As String
        Public PosType As pmStruct.pmData.PositionType
        Public IsFuture As Boolean
        ''' <summary>
        ''' Takes the portfolio to look up the open position for the same group and instrument, so
        ''' the row can carry the position type alongside the order details.
        ''' </summary>
        Sub New(ByRef grp As pcGroup, ByRef prc As pcPrice, ByRef theOrder As TSEngineWrapper.CTradeOrderEvent, ByRef inReason As String, ByRef inbarDate As Date, ByRef port As pcPortfolio)

            Me.GroupId = grp.GroupID
            Me.InstrumentID = prc.Instrument.InstrumentID
            ' Only the first current position is used for PosType; when none exists, PosType keeps
            ' its default enum value.
            Dim posList() As pcPositions.Position = port.Positions.CurrentPositions(Me.GroupId, Me.InstrumentID)
            If Not posList Is Nothing AndAlso posList.Length > 0 Then
                Me.PosType = posList(0).Type
            End If
            ' An order is an exit whenever it is not an entry, and short whenever it is not long,
            ' so the two flags below cover all four combinations.
            Me.IsExit = Not theOrder.IsEntryOrder
            Me.IsShort = Not theOrder.IsLongOrder
            ' Short entry means entry and not long. For example, an entry order that is not long
            ' gives IsShort True, IsExit False, IsShortEntry True and IsShortExit False.
            If theOrder.IsEntryOrder And Not theOrder.IsLongOrder Then
                Me.IsShortEntry = True
            Else
                Me.IsShortEntry = False
            End If
            If Not theOrder.IsEntryOrder And Not theOrder.IsLongOrder Then
                Me.IsShortExit = True
            Else
                Me.IsShortExit = False
            End If
            ' Uses the flags set above, so those assignments must come first.
            Me.Type = SetActionType(Me.IsShort, Me.IsExit, theOrder.OrderFillType)
            Me.Reason = inReason
            Me.BarDate = inbarDate
            Me.Symbol = prc.Instrument.Symbol
            Me.Amount = theOrder.RequestedQty
            Me.LimitPrice = theOrder.TargetPrice
            ' Any target price above zero marks the order as a limit; zero or a negative price is
            ' shown as Market.
            If Me.LimitPrice > 0 Then
                Me.TypeString = "Limit"
            Else
                Me.TypeString = "Market"
            End If
            Me.IsFuture = prc.Instrument.IsFuture
            Me.SystemGroupName = grp.Name
            Me.SignalName = theOrder.SignalName
            ' The group's compression is stored as its integer value so the record carries no
            ' dependency on the enum type.
            Me.DataCompression = CInt(grp.DataCompression)
            Me.IntradayMinutes = grp.IntradayMinutes
        End Sub

        ''' <summary>
        ''' Maps side, direction and fill type to a report action code. The result starts as
        ''' ENTER_LONG, so any fill type not listed in the selected branch falls through to
        ''' ENTER_LONG.
        ''' </summary>
        Private Function SetActionType(ByRef isShort As Boolean, ByRef isExit As Boolean, ByRef fillType As OrderFillTypeEnum) As Integer

            SetActionType = CInt(BarBackReportAction.ENTER_LONG)
            ' Four branches: short exit, short entry, long exit and long entry, each with the same
            ' six fill-type cases.
            If isShort Then
                If isExit Then
                    ' FullExitOrder maps to the STOP variant, OpenPriceExitOrder to the OPEN
                    ' variant and LimitExitOrder to the LIMIT variant, while the close-price and
                    ' both stop-price fills map to the plain action. For example, a short exit
                    ' filled as LimitExitOrder gives LIMIT_EXIT_SHORT.
                    Select Case fillType
                        Case OrderFillTypeEnum.FullExitOrder
                            Return CInt(BarBackReportAction.STOP_EXIT_SHORT)
                        Case OrderFillTypeEnum.ClosePriceExitOrder
                            Return CInt(BarBackReportAction.EXIT_SHORT)
                        Case OrderFillTypeEnum.OpenPriceExitOrder
                            Return CInt(BarBackReportAction.OPEN_EXIT_SHORT)
                        Case OrderFillTypeEnum.OpenStopExitOrder
                            Return CInt(BarBackReportAction.EXIT_SHORT)
                        Case OrderFillTypeEnum.CloseStopExitOrder
                            Return CInt(BarBackReportAction.EXIT_SHORT)
                        Case OrderFillTypeEnum.LimitExitOrder
                            Return CInt(BarBackReportAction.LIMIT_EXIT_SHORT)
                    End Select
                Else
                    ' The entry branch reuses the exit-named fill types; for example, a short
                    ' entry filled as OpenPriceExitOrder gives OPEN_ENTER_SHORT.
                    Select Case fillType
                        Case OrderFillTypeEnum.FullExitOrder
                            Return CInt(BarBackReportAction.STOP_ENTER_SHORT)
                        Case OrderFillTypeEnum.ClosePriceExitOrder
                            Return CInt(BarBackReportAction.ENTER_SHORT)
                        Case OrderFillTypeEnum.OpenPriceExitOrder
                            Return CInt(BarBackReportAction.OPEN_ENTER_SHORT)
                        Case OrderFillTypeEnum.OpenStopExitOrder
                            Return CInt(BarBackReportAction.ENTER_SHORT)
                        Case OrderFillTypeEnum.CloseStopExitOrder
                            Return CInt(BarBackReportAction.ENTER_SHORT)
                        Case OrderFillTypeEnum.LimitExitOrder
                            Return CInt(BarBackReportAction.LIMIT_ENTER_SHORT)
                    End Select
                End If
            Else
                If isExit Then
                    ' Long exits follow the same pattern with the LONG actions, so a
                    ' CloseStopExitOrder exit gives plain EXIT_LONG.
                    Select Case fillType
                        Case OrderFillTypeEnum.FullExitOrder
                            Return CInt(BarBackReportAction.STOP_EXIT_LONG)
                        Case OrderFillTypeEnum.ClosePriceExitOrder
                            Return CInt(BarBackReportAction.EXIT_LONG)
                        Case OrderFillTypeEnum.OpenPriceExitOrder
                            Return CInt(BarBackReportAction.OPEN_EXIT_LONG)
                        Case OrderFillTypeEnum.OpenStopExitOrder
                            Return CInt(BarBackReportAction.EXIT_LONG)
                        Case OrderFillTypeEnum.CloseStopExitOrder
                            Return CInt(BarBackReportAction.EXIT_LONG)
                        Case OrderFillTypeEnum.LimitExitOrder
                            Return CInt(BarBackReportAction.LIMIT_EXIT_LONG)
                    End Select
                Else
                    ' Long entries give plain ENTER_LONG for the close-price and stop fills, which
                    ' is the same value the default returns.
                    Select Case fillType
                        Case OrderFillTypeEnum.FullExitOrder
                            Return CInt(BarBackReportAction.STOP_ENTER_LONG)
                        Case OrderFillTypeEnum.ClosePriceExitOrder
                            Return CInt(BarBackReportAction.ENTER_LONG)
                        Case OrderFillTypeEnum.OpenPriceExitOrder
                            Return CInt(BarBackReportAction.OPEN_ENTER_LONG)
                        Case OrderFillTypeEnum.OpenStopExitOrder
                            Return CInt(BarBackReportAction.ENTER_LONG)
                        Case OrderFillTypeEnum.CloseStopExitOrder
                            Return CInt(BarBackReportAction.ENTER_LONG)
                        Case OrderFillTypeEnum.LimitExitOrder
                            Return CInt(BarBackReportAction.LIMIT_ENTER_LONG)
                    End Select
                End If
            End If

        End Function

    End Class

End Class

''' <summary>
''' Instance of the class contains the results of backtest and walkforward
''' </summary>
Public Class PortfolioResults

    ''' <summary>
    ''' The four score fields are fixed at construction and read by Objective.
    ''' </summary>
    Private mNetProfit As Double
    Private mAverageTrade As Double
    Private mProfitFactor As Double
    Private mSharpeRatio As Double
    ''' <summary>
    ''' The arrays are stored as passed, not copied, so later changes to their elements by the
    ''' caller show through the properties.
    ''' </summary>
    Private mParameters As pcParameter()
    Private mMMParameters As pcParameter()

    ''' <summary>
    ''' Constructor of the instance
    ''' </summary>
    ''' <param name="pft">net profit value</param>
    ''' <param name="avgTrade">average trade value</param>
    ''' <param name="pftFactor">profit factor vallue</param>
    ''' <param name="sharpe">sharpe ratio</param>
    ''' <param name="params">array of paramters</param>
    ''' <param name="mmparams">array of money management paramters (position sizers)</param>
    Public Sub New(ByVal pft As Double, ByVal avgTrade As Double,
                   ByVal pftFactor As Double, ByVal sharpe As Double, ByVal params As pcParameter(), ByVal mmparams As pcParameter())
        mNetProfit = pft
        mAverageTrade = avgTrade
        mProfitFactor = pftFactor
        mSharpeRatio = sharpe
        mParameters = params
        mMMParameters = mmparams
    End Sub

    ''' <summary>
    ''' Sets the start and end dates for a historical walkforward of the strategy which produced
    ''' this set of results under the current parameters at the time. These dates are the start
    ''' and end date of the walkforward and not the contained iterations.
    ''' </summary>
    ''' <param name="startDate">The start of the walkforward or MinValue if the date is not applicable.</param>
    ''' <param name="endDate">The end of the walkforward or MinValue if the date is not applicable.</param>
    Public Sub SetWalkForwardDates(ByVal startDate As Date, ByVal endDate As Date)
        Me.startForWalkForward = startDate
        Me.endForWalkForward = endDate
    End Sub

    ''' <summary>
    ''' Nothing for a Date is Date.MinValue, so until SetWalkForwardDates is called both dates read
    ''' as MinValue and no date attributes are written in ParameterXML.
    ''' </summary>
    Private startForWalkForward As Date = Nothing
    Private endForWalkForward As Date = Nothing

    ''' <summary>
    ''' For a walkforward iteration result returns the start of the iteration. For backtest
    ''' result returns MinValue.
    ''' </summary>
    Public ReadOnly Property WalkForwardStartDate() As DateTime
        Get
            Return Me.startForWalkForward
        End Get
    End Property

    ''' <summary>
    ''' For a walkforward iteration result returns the end of the iteration date. For
    ''' backtest result returns MinValue.
    ''' </summary>
    Public ReadOnly Property WalkForwardEndDate() As DateTime
        Get
            Return Me.endForWalkForward
        End Get
    End Property

    ''' <summary>
    ''' A net profit for backtest or walkforward iteration result.
    ''' </summary>
    Public ReadOnly Property NetProfit() As Double
        Get
            Return Me.mNetProfit
        End Get
    End Property

    ''' <summary>
    ''' An average trade for backtest or walkforward iteration result.
    ''' </summary>
    Public ReadOnly Property AverageTrade() As Double
        Get
            Return Me.mAverageTrade
        End Get
    End Property

    ''' <summary>
    ''' A profit factor for backtest or walkforward iteration result.
    ''' </summary>
    Public ReadOnly Property ProfitFactor() As Double
        Get
            Return Me.mProfitFactor
        End Get
    End Property

    ''' <summary>
    ''' A sharpe ratio for backtest or walkforward iteration result.
    ''' </summary>
    Public ReadOnly Property SharpeRatio() As Double
        Get
            Return Me.mSharpeRatio
        End Get
    End Property

    ''' <summary>
    ''' Gives a value for the objective functions that can be used in a
    ''' walkforward.
    ''' </summary>
    Public Function Objective( _
       ByVal objectiveType As pmData.enumWalkForwardObjectiveType) _
        As Double
        ' Picks the score the walkforward optimizes on. Any objective type not listed here scores
        ' 0.0, so every result ties under it.
        Select Case objectiveType
            Case pmData.enumWalkForwardObjectiveType.AvgTrade
                Return Me.AverageTrade
            Case pmData.enumWalkForwardObjectiveType.NetProfit
                Return Me.NetProfit
            Case pmData.enumWalkForwardObjectiveType.ProfitFactor
                Return Me.ProfitFactor
            Case pmData.enumWalkForwardObjectiveType.SharpeRatio
                Return Me.SharpeRatio
            Case Else
                Return 0.0
        End Select
    End Function

    ''' <summary>
    ''' Array of the parameters for result iteration
    ''' </summary>
    Public ReadOnly Property Parameters() As pcParameter()
        Get
            Return mParameters
        End Get
    End Property

    ''' <summary>
    ''' Array of the money management parameters (position sizers) for result
    ''' iteration
    ''' </summary>
    Public ReadOnly Property MoneyManagementParameters() As pcParameter()
        Get
            Return mMMParameters
        End Get
    End Property

    ''' <summary>
    ''' Parameters in XML format. Includes both signal and money
    ''' management parameters.
    ''' </summary>
    Public ReadOnly Property ParameterXML() As String
        Get
            ' Joins the signal and money-management fragments under one ParameterSet element. An
            ' empty or missing array adds nothing, so with no parameters at all the result is
            ' "<ParameterSet></ParameterSet>".
            Dim strXml As New System.Text.StringBuilder

            strXml.Append("<ParameterSet>")
            ' Both fragments receive the same walkforward dates, so each carries its own StartDate
            ' and EndDate attributes when they are set.
            strXml.Append(ParametersToXML( _
                Me.startForWalkForward, Me.endForWalkForward, False))
            strXml.Append(ParametersToXML( _
                Me.startForWalkForward, Me.endForWalkForward, True))
            strXml.Append("</ParameterSet>")
            Return strXml.ToString

        End Get
    End Property

    ''' <summary>
    ''' Builds one XML fragment for either the signal or the money-management parameters. It returns
    ''' an empty string for a missing or empty array, so the caller can concatenate without checks.
    ''' </summary>
    Private Function ParametersToXML( _
        Optional ByVal startdate As Date = Nothing, _
        Optional ByVal enddate As Date = Nothing, _
        Optional ByVal isMoneyManagement As Boolean = False) As String

        Dim oDoc As Xml.XmlDocument
        oDoc = New Xml.XmlDocument

        ' Loops through a collection of pcParameters and
        ' dumps them to a string.

        Dim name As String = ""
        Dim params As pcParameter() = Nothing

        ' The flag selects both the element name and the array, so the two fragments differ only
        ' in root name and content.
        If isMoneyManagement Then
            name = "MoneyManagementParameters"
            params = Me.mMMParameters
        Else
            name = "Parameters"
            params = mParameters
        End If

        If params Is Nothing Then
            Return ""
        ElseIf params.Length = 0 Then
            Return ""
        End If


        Dim root As Xml.XmlElement

        ' The root element is created from oDoc but never appended to it; OuterXml of the detached
        ' element is all that is returned.
        root = oDoc.CreateElement(name)

        ' MinValue marks a date as not applicable and suppresses the attribute. Dates are written
        ' with Date.ToString, so their text follows the current culture.
        If Not startdate = Date.MinValue Then
            root.SetAttribute("StartDate", startdate.ToString)
        End If
        If Not enddate = Date.MinValue Then
            root.SetAttribute("EndDate", enddate.ToString)
        End If

        Dim par As pcParameter
        Dim n As Xml.XmlNode
        Dim t As Xml.XmlNode

        ' Each parameter's node comes from its own document, so it must be imported into oDoc
        ' before it can be appended; the deep import copies all of its children too.
        For Each par In params
            n = par.ToXML
            t = oDoc.ImportNode(n, True)
            root.AppendChild(t)
        Next

        ParametersToXML = root.OuterXml

    End Function
End Class


''' <summary>
''' Wraps a portfolio stop calculation loaded from a DLL by class name. rCalc is set only by
''' InitializeDLL, and every forwarding member below reads it directly.
''' </summary>
Public Class pcPortfolioStop
    Dim mSG As pcGroup = Nothing
    Private rCalc As IpmPortfolioStopCalculation = Nothing

    'DLL information regarding the Portfolio Stop strategy
    Private mName As String = String.Empty
    ''' <summary>
    ''' Both constructors call InitializeDLL, which overwrites mName and mDescription with the
    ''' values reported by the loaded calculation.
    ''' </summary>
    Private mDescription As String = String.Empty
    Private mDLLName As String = String.Empty
    Private mDLLClass As String = String.Empty

    Private mFirstBarOfPeriod As Boolean = False

    Private mComponentID As Integer

    ''' <summary>
    ''' Builds the stop from a stored strategy record. The stored parameter values are pushed into
    ''' the calculation as strings and copied into the bindable list, so the record's values
    ''' override the DLL's own defaults.
    ''' </summary>
    Public Sub New(ByVal stopstrategy As PortfolioStopStrategy)
        mName = stopstrategy.ComponentName
        mDescription = stopstrategy.ComponentDescr
        mDLLClass = stopstrategy.DLLClass
        mDLLName = stopstrategy.DLLName
        mComponentID = stopstrategy.ComponentID
        m_BindableParameters = New List(Of pcParameter)
        ' Must run before the parameter loop, because SetParameterValue needs the calculation it
        ' creates; if loading fails, the exception leaves the constructor here.
        InitializeDLL()
        If Not stopstrategy.Parms Is Nothing Then
            For Each parm As ParameterRecord In stopstrategy.Parms
                rCalc.SetParameterValue(parm.Name, parm.Value.ToString())
                m_BindableParameters.Add(New pcParameter(parm.Name, parm.Description, parm.Type, parm.Value, False, False))
            Next
        End If

    End Sub
    ''' <summary>
    ''' Builds the stop from a component id, class and DLL path alone, taking its parameter list and
    ''' current values from the calculation itself.
    ''' </summary>
    Public Sub New(ByVal componentID As Integer, ByVal dllClass As String, ByVal dllName As String)
        mName = String.Empty
        mDescription = String.Empty
        mDLLClass = dllClass
        ' This constructor stores the resolved path, whereas the record constructor keeps the
        ' stored name and only resolves it inside InitializeDLL; ConvertToPortfolioStopStrategy
        ' writes back whichever form was kept.
        mDLLName = FixDLLName(dllName)
        mComponentID = componentID
        m_BindableParameters = New List(Of pcParameter)
        InitializeDLL()
        'build bindable parameter list
        For Each param As pmInterface.pmExData.exParameterRecord In rCalc.ParameterList
            ' A parameter type the converter does not know throws InvalidCastException and ends
            ' construction.
            Me.m_BindableParameters.Add(New pcParameter(param.Name, param.Description, ConvertExParamTypeToParamType(param.PType), param.Value, False, False))
        Next

    End Sub
    ''' <summary>
    ''' Resolves the DLL path, loads the assembly, creates the named class and initializes it. A
    ''' missing file raises DLLNameNotFoundException before any loading.
    ''' </summary>
    Private Sub InitializeDLL()
        Dim DLLAssembly As Assembly = Nothing
        Dim fixedDllName As String = FixDLLName(mDLLName)

        If Not (New FileInfo(fixedDllName)).Exists Then
            Throw New DLLNameNotFoundException(fixedDllName)
        End If

        ' Any failure here raises DLLNameInvalidException after logging: a load error, a class
        ' that is not found (CreateInstance returns Nothing, so Initialize then fails) or a class
        ' that does not implement the interface.
        Try
            'Load the DLL and instantiate the class
            DLLAssembly = Assembly.LoadFrom(fixedDllName)
            rCalc = CType(DLLAssembly.CreateInstance(mDLLClass), IpmPortfolioStopCalculation)
            rCalc.Initialize()

            'Set Name and description
            mName = rCalc.Name
            mDescription = rCalc.Description

        Catch ex As Exception
            ' Cleared so the object holds no half-initialized calculation before the exception
            ' propagates.
            rCalc = Nothing
            PexErrorLog.WriteArgs(New Object() _
                {"Filed to load PortfolioStop component from a DLL ", fixedDllName})
            PexErrorLog.Write(ex)
            Throw New DLLNameInvalidException(fixedDllName)
        End Try

    End Sub

    ''' <summary>
    ''' Reuturns a Deep copy of the current object.
    ''' </summary>
    Public Function Clone() As pcPortfolioStop

        ' The constructor loads a fresh instance of the same DLL class, so the copy shares no
        ' calculation object with the original.
        Clone = New pcPortfolioStop(Me.ComponentID, mDLLClass, mDLLName)
        Clone.mName = Me.Name
        Clone.mDescription = Me.Description
        ' The list built by the constructor from the DLL's defaults is replaced with copies of
        ' this instance's values. The new calculation receives them on its next Refresh, which
        ' reading Description triggers.
        Clone.m_BindableParameters = New List(Of pcParameter)
        For Each p As pcParameter In Me.m_BindableParameters
            Clone.m_BindableParameters.Add(New pcParameter(p.Name, p.Description, p.Type, p.Value, False, False))
        Next

    End Function

    Private Function FixDLLName(ByRef sDLLName As String) As String
        Dim return_FixDLLName As String = sDLLName
        ' A name starting with "." is taken as relative to the component directory, so ".\Stop.dll"
        ' becomes "Stop.dll" there and "..\Stop.dll" its parent. Calling this again on a fixed name
        ' leaves it unchanged, which lets the second constructor and InitializeDLL both apply it.
        ' A Nothing name throws here.
        If sDLLName.StartsWith(".") AndAlso Not sDLLName.StartsWith(dspDirectoryMapper.Instance.ComponentDir) Then
            return_FixDLLName = Path.GetFullPath(Path.Combine(dspDirectoryMapper.Instance.ComponentDir, sDLLName.Replace("\"c, Path.DirectorySeparatorChar)))
        End If
        Return return_FixDLLName
    End Function

    ''' <summary>
    ''' Updates a bindable parameter, matched by name without regard to case, then pushes the value
    ''' to the calculation and refreshes the cached description. An unknown name throws
    ''' ArgumentException and changes nothing.
    ''' </summary>
    Public Sub UpdateParameter(ByVal name As String, ByVal val As String)
        Dim param As pcParameter = _
            (From p In Me.m_BindableParameters _
                Where String.Compare(p.Name, name, True) = 0).FirstOrDefault
        If Not IsNothing(param) Then
            param.Value = val
            ' The name is forwarded exactly as the caller gave it, not as stored in the list, so
            ' the calculation sees the caller's casing.
            rCalc.SetParameterValue(name, val)
            Me.mDescription = rCalc.Description
        Else
            Throw New ArgumentException("Unable to set value for the unknown parameter " + name)
        End If
    End Sub

    Private m_BindableParameters As List(Of pcParameter)
    ''' <summary>
    ''' The setter replaces the list without touching the calculation; the new values reach it only
    ''' through Refresh.
    ''' </summary>
    Public Property Parameters() As List(Of pcParameter)
        Get
            Return Me.m_BindableParameters
        End Get
        Set(ByVal value As List(Of pcParameter))
            Me.m_BindableParameters = value
        End Set
    End Property

    ''' <summary>
    ''' Produces a storable record from the current state; the record constructor can rebuild an
    ''' equivalent stop from it.
    ''' </summary>
    Public Function ConvertToPortfolioStopStrategy() As pmData.PortfolioStopStrategy

        Dim parameter_Parameters As List(Of ParameterRecord) = New List(Of ParameterRecord)
        For Each b As pcParameter In Me.m_BindableParameters
            ' Current values are saved as defaults too, and the range fields are zeroed because
            ' portfolio stop parameters are never ranged here.
            parameter_Parameters.Add(New ParameterRecord() With {.Name = b.Name,
                                                                      .Type = b.Type,
                                                                      .Value = b.Value,
                                                                      .Description = b.Description,
                                                                      .DefaultValue = b.Value,
                                                                      .Ranged = False,
                                                                      .Max = 0,
                                                                      .Min = 0,
                                                                      .ParmStep = 0,
                                                                      .CurVal = 0})
        Next

        With ConvertToPortfolioStopStrategy
            .ComponentID = Me.ComponentID
            .ComponentName = Me.Name
            .ComponentDescr = Me.Description
            .DLLClass = Me.mDLLClass
            .DLLName = Me.mDLLName
            .Parms = parameter_Parameters.ToArray
        End With
    End Function

    ''' <summary>
    ''' Pushes every bindable value to the calculation as a string, keeping it in step after the
    ''' list or its values were changed directly.
    ''' </summary>
    Public Sub Refresh()
        For Each p As pcParameter In Me.m_BindableParameters
            rCalc.SetParameterValue(p.Name, Convert.ToString(p.Value))
        Next
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return Me.mName
        End Get
    End Property

    Public ReadOnly Property ComponentID() As Integer
        Get
            Return Me.mComponentID
        End Get
    End Property

    ''' <summary>
    ''' Reading this has a side effect: all parameters are pushed to the calculation first, since
    ''' its description may depend on them. Only when no calculation is loaded is the cached text
    ''' returned unchanged.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            If Not IsNothing(Me.rCalc) Then
                Me.Refresh()
                Me.mDescription = Me.rCalc.Description
            End If

            Return Me.mDescription
        End Get
    End Property

    ''' <summary>
    ''' Contains information about why the trading block occured.
    ''' </summary>
    Public ReadOnly Property TraceValues() As pmExData.exTraceValue()
        Get
            Return Me.rCalc.TraceValues
        End Get
    End Property

    ''' <summary>
    ''' Indicates that portfolio stop level is exceeded and block trading is enabled.
    ''' </summary>
    Public ReadOnly Property BlockTrading() As Boolean
        Get
            Return Me.rCalc.BlockTrading
        End Get
    End Property

    ''' <summary>
    ''' Reads the calculation's flag, not the mFirstBarOfPeriod field.
    ''' </summary>
    Public ReadOnly Property FirstBarOfPeriod() As Boolean
        Get
            Return Me.rCalc.FirstBarOfPeriod
        End Get
    End Property

    ''' <summary>
    ''' Passes one portfolio equity record to the calculation and returns its string result as is;
    ''' BlockTrading and TraceValues then read the calculation's state.
    ''' </summary>
    Public Function Apply(ByVal portEq As pmExData.exPortfolioEquityRecord) As String
        Return Me.rCalc.ProcessPortfolioBar(portEq)
    End Function

    ''' <summary>
    ''' Exception for a DLL path that does not exist; the message is built on each read from a
    ''' localized resource format with the file name inserted.
    ''' </summary>
    Public Class DLLNameNotFoundException : Inherits System.Exception
        Private dllFileName As String
        Sub New(ByVal dllName As String)
            Me.dllFileName = dllName
        End Sub
        Overrides ReadOnly Property Message As String
            Get
                Return String.Format(pmResources.Properties.Resources.ERROR_PORTFOLIO_STOP_STRATEGY_DOES_NOT_EXIST, Me.dllFileName)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Exception is raised attempt is made to load a PortfolioStop strategy DLL but the
    ''' class in the DLL does not support the expected interfaces.
    ''' </summary>
    Public Class DLLNameInvalidException : Inherits System.Exception
        Private dllFileName As String
        Sub New(ByVal dllName As String)
            Me.dllFileName = dllName
        End Sub
        Overrides ReadOnly Property Message As String
            Get
                ' Same lazy message as the not-found exception, using the interface-not-supported
                ' resource text.
                Return String.Format(pmResources.Properties.Resources.ERROR_PORTFOLIO_STOP_INTERFACE_NOT_SUPPORTED, Me.dllFileName)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Hands the bar's date to the calculation, which keeps its own notion of the current date for
    ''' period handling.
    ''' </summary>
    Public Sub initializeBar(ByVal d As Date)
        Me.rCalc.SetCurrentPortStopDate(d)
    End Sub

    ''' <summary>
    ''' Maps the calculation's parameter types to the application's: integer, real and string only.
    ''' Any other value throws InvalidCastException.
    ''' </summary>
    Private Shared Function ConvertExParamTypeToParamType(ByVal x As pmExData.exParamType) As pmData.enumParamType
        Select Case x
            Case pmExData.exParamType.EX_INT_PARAM
                Return pmData.enumParamType.INT
            Case pmExData.exParamType.EX_REAL_PARAM
                Return pmData.enumParamType.REAL
            Case pmExData.exParamType.EX_STRING_PARAM
                Return pmData.enumParamType.STRING
            Case Else
                Throw New InvalidCastException("ExParamType can't be converted into enumParamType")
        End Select
    End Function
End Class
