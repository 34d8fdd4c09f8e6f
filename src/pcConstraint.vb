Imports pmStruct.pmData
Imports pmError.PexErrorLog


''' <summary>
''' Base for trading constraints. Subclasses supply Disallowed and their parameters; this class
''' handles equity update, logging and parameter lookup.
''' </summary>
Public MustInherit Class pcConstraint
    Private mType As enumConstraintType
    Protected mPortfolio As pcPortfolio
    Protected mParameters() As pcParameter = Nothing

    ''' <summary>
    ''' InitParameters is called from the constructor and is responsible for all parameter initialization
    ''' </summary>
    Public MustOverride Sub InitParameters()

    ''' <summary>
    ''' Disallowed returns true if the trade is not allowed by this constraint
    ''' </summary>
    ''' <remarks>Should be overridden by each constaint to implement the logic</remarks>
    Protected MustOverride Function Disallowed(portBar As Integer, ByRef grp As pcGroup, ByRef prc As pcPrice, ByRef ord As TSEngineWrapper.CTradeOrderEvent, ByRef infoString As String) As Boolean

    Public Function CheckConstraint(portBar As Integer, ByRef grp As pcGroup, ByRef prc As pcPrice, ByRef ord As TSEngineWrapper.CTradeOrderEvent, ByRef infoString As String) As Boolean
        ' Cleared first so a stale message never reaches the caller when the trade is allowed.
        infoString = ""
        ' Equity is brought up to portBar with current positions before Disallowed runs, so a
        ' subclass sees up-to-date equity.
        mPortfolio.Equity.Update(portBar, mPortfolio.Positions, False)
        If Disallowed(portBar, grp, prc, ord, infoString) Then
            ' Only disallowed trades are logged, as "<symbol> = <info>".
            mPortfolio.AddTraceLog(portBar, enumBACKTESTLOG_GROUP_TYPE.BACKTESTLOG_GROUP_CONSTRAINT, enumBACKTESTLOG_ITEM_TYPE.BACKTESTLOG_LOGVALUE_STRING, prc.Instrument.Symbol & " = " & infoString)
            Return True
        End If
        Return False
    End Function

    Public Function GetConstraintDescription() As String
        If mParameters Is Nothing Then
            Return TypeName()
        Else
            ' Only the first parameter's value is shown, such as "<type name>:5".
            Return TypeName() + ":" + Convert.ToString(mParameters(0).Value)
        End If
    End Function

    Protected Function ParameterValue(pName As String) As Double
        ' Returns 0 both with no parameters and for an unknown name, so a stored 0 cannot be
        ' told apart from a missing one. Names match case-insensitively.
        If mParameters Is Nothing Then
            Return 0
        Else
            For Each p In mParameters
                If p.Name.ToUpper = pName.ToUpper Then
                    Return Convert.ToDouble(p.Value)
                End If
            Next
            Return 0
        End If
    End Function

    Public Sub AddParameter(paramName As String, paramTyp As enumParamType, initVal As Object, descrip As String)
        ' A name matching case-insensitively only updates the value, leaving type and
        ' description unchanged. Otherwise the array grows by one and the new parameter goes
        ' last.
        If mParameters Is Nothing Then
            ReDim mParameters(0)
        Else
            ' look if already exists - if so set value
            For Each p In mParameters
                If String.Compare(p.Name, paramName, True) = 0 Then
                    p.Value() = initVal
                    Return
                End If
            Next
            ReDim Preserve mParameters(mParameters.Length)
        End If
        mParameters(mParameters.Length - 1) = New pcParameter(paramName, descrip, paramTyp, initVal, False, False)
    End Sub
    Public Sub SetParameterValue(pName As String, val As Object)
        If Not mParameters Is Nothing Then
            ' Unknown names are ignored, and every case-insensitive match is set.
            For Each p In mParameters
                If String.Compare(p.Name, pName, True) = 0 Then
                    p.Value() = val
                End If
            Next
        End If
    End Sub

    Public ReadOnly Property Parameters() As pcParameter()
        Get
            ' Returns the internal array itself, which is Nothing until the first
            ' AddParameter.
            Return mParameters
        End Get
    End Property
    ''' <summary>
    ''' TradingLogicObjectType - returns the TradingLogicObjectType string
    ''' </summary>
    ''' <remarks>Overriding for future use here no need to override in specific objects</remarks>
    Public ReadOnly Property TradingLogicObjectType() As String
        Get
            Return "Constraint"
        End Get

    End Property
    Public ReadOnly Property Type() As enumConstraintType
        Get
            ' Holds the enum's default value until SetType is called.
            Return mType
        End Get
    End Property
    ''' <summary>
    ''' Return the constraint name converted from its type.
    ''' </summary>
    Public ReadOnly Property TypeName() As String
        Get
            Return pmDataSetProviders.PortfolioConstraint.ConstraintTypeNameToString(mType)
        End Get
    End Property
    Public Sub SetType(typ As enumConstraintType)
        mType = typ
    End Sub

    Public Sub New(port As pcPortfolio)
        mPortfolio = port
    End Sub
End Class 'pcConstraint
