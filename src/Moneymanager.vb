''' <summary>
''' Wraps a loaded money-management component for one portfolio and group. It exposes the
''' component's name, parameter list and bar requirement, and passes parameter changes on to it.
''' ApplyMoneyManagement is the per-order path: it picks a fill price from the order type, looks up
''' an exchange rate and the portfolio equity at the current bar, gives the component the price
''' bars, and returns the component's sizing result. Most read members return Nothing or 0 when no
''' component is present, while SetParameter throws.
''' </summary>
Public Class MoneyManager
    Protected Portfolio As pcPortfolio
    Protected Group As pcGroup
    ''' <summary>
    ''' Filled only by AddParameter; MMParameters reads from the component, not from this list.
    ''' </summary>
    Protected mMMParameters As List(Of pcParameter)
    Private mComponentID As Integer
    Private MMDLLObject As pmInterface.IpmMoneyManagement = Nothing

    Public Sub New(ByVal port As pcPortfolio, ByVal grp As pcGroup, ByVal mmComponentID As Integer, ByRef mmobj As pmInterface.IpmMoneyManagement)
        Portfolio = port
        Group = grp
        mComponentID = mmComponentID
        MMDLLObject = mmobj
        mMMParameters = New List(Of pcParameter)
    End Sub

    Public Overridable ReadOnly Property Name() As String
        Get
            ' With no component loaded there is no name to report, so callers get Nothing instead
            ' of an exception.
            If MMDLLObject Is Nothing Then Return Nothing
            Return MMDLLObject.Name
        End Get
    End Property

    ''' <summary>
    ''' Load the MM Component's list of customizable parameters into the object and return it as an array of pcParameter
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MMParameters() As pcParameter()
        Get
            If Not MMDLLObject Is Nothing Then
                ' A fresh array is built on every read from the component's own records, so
                ' changing a returned item does not reach the component; SetParameter does that.
                Dim plist As New List(Of pcParameter)(MMDLLObject.ParameterList.Length)
                For Each p As pmInterface.pmExData.exParameterRecord In MMDLLObject.ParameterList
                    plist.Add(New pcParameter(p.Name, p.Description, p.PType, p.Value, False, False))
                Next
                Return plist.ToArray
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property MMType() As Integer
        Get
            Return mComponentID
        End Get
    End Property
    ' String representation of the MM Object Type
    Public ReadOnly Property TypeName() As String
        Get
            Return Name
        End Get
    End Property

    ' Append a new parameter to the parameter list
    Public Sub AddParameter(ByVal parmName As String, ByVal parmType As pmStruct.pmData.enumParamType, ByVal parmvalue As Object, ByVal parmDesc As String)
        ' Create an instance of this parameter
        mMMParameters.Add(New pcParameter(parmName, parmDesc, parmType, parmvalue, False, False))
    End Sub

    ' Set the optimizable parameters values in the instance of this MM object
    Public Sub SetParameter(ByVal theName As String, ByVal theValue As Object)
        If MMDLLObject Is Nothing Then Throw New Exception("Money Management Strategy was not initialized.")

        ' Set the opt parameter value in the money management object
        MMDLLObject.SetParameterValue(theName, theValue)
    End Sub

    Public Function ApplyMoneyManagement(ByRef grp As pcGroup, ByRef prc As pcPrice, ByRef ord As TSEngineWrapper.CTradeOrderEvent) As pmInterface.pmExData.exMMResultRecord
        If prc Is Nothing Then Return Nothing

        Dim bIsBuy As Boolean
        Dim thisBar As Integer
        Dim thisDate As DateTime
        Dim instr As pcInstrument = prc.Instrument()
        Dim rateid As Integer = instr.ConversionRateID
        Dim xRate As Double
        Dim grpEquity As Double
        Dim fillprc As Double = 0.0

        ' Defaults to the order's requested quantity with empty info text; the record returned by
        ' ApplyMM at the end replaces these.
        ApplyMoneyManagement.MMContracts = ord.RequestedQty
        ApplyMoneyManagement.MMInfo = String.Empty

        ' Limit and stop orders size at their target price; any other fill type uses the latest
        ' close, e.g. a market order with Close(0) = 101.5 sizes at 101.5.
        Select Case ord.OrderFillType
            Case TSEngineWrapper.OrderFillTypeEnum.Limit_order, TSEngineWrapper.OrderFillTypeEnum.Stop_order
                fillprc = ord.TargetPrice

            Case Else
                fillprc = prc.Close(0)
        End Select

        thisDate = Portfolio.CurrentBarDate()
        thisBar = Portfolio.CurrentBar()
        Dim thisBarIDX As Integer = prc.BarIDX()

        bIsBuy = True
        If ord.IsLongOrder Then bIsBuy = False

        xRate = Portfolio.ExchangeRates.ExchangeRate(rateid, grp.IsDaily, 0.0, bIsBuy, thisDate)
        ' A zero rate is treated as 1.0, so the sizing call never receives a zero conversion
        ' factor.
        If xRate = 0.0 Then xRate = 1.0

        Dim eqity As Double = Portfolio.Equity.Equity(thisBar)
        ' Logs the current bar's equity beside its initial, open-position and realized parts, so
        ' the sizing inputs can be checked.
        pmError.PexErrorLog.Write("MM Equity Status on " & thisDate.ToShortDateString & ": " & eqity.ToString & " = " & Portfolio.Equity.Bar(thisBar).InitialEquity.ToString & " + " & Portfolio.Equity.Bar(thisBar).OpenPositionEquity.ToString & " + " & Portfolio.Equity.Bar(thisBar).RealizedGain.ToString)
        grpEquity = Portfolio.Equity.Equity(thisBar)
        ' The component must receive the price history and current bar before ApplyMM, which sizes
        ' against them.
        MMDLLObject.SetMoneyManagementPriceBars(prc.PriceBars, instr.exInstrument, thisBar)
        ApplyMoneyManagement = MMDLLObject.ApplyMM(fillprc, grpEquity, xRate)


    End Function

    ''' <summary>
    ''' Reports 0 when no component is loaded.
    ''' </summary>
    ReadOnly Property BarsRequired() As Integer
        Get
            If MMDLLObject Is Nothing Then
                Return 0
            Else
                Return MMDLLObject.BarsRequired
            End If
        End Get
    End Property

End Class
