' Holds a constraint's type and converts between types, display names and a kind label. The type
' is set only through SetType, and Type and TypeName read it back. ConstraintTypeName and
' TypeFromStr repeat the mappings in ConstraintMaker, so a new constraint type has to be added to
' both classes to round-trip.
#Region " Imports "
Imports pmStruct
Imports pmStruct.pmData
#End Region

Public Class pcConstraintBase

#Region " Members "
    Private mType As enumConstraintType
#End Region

#Region " Methods.Constraint specific "

    ''' <summary>
    ''' Takes a display name, not an enum. Every ratio name, including the forms without "Net",
    ''' gives "Ratio", and the two count names give "Limit". "None" or any unknown string gives an
    ''' empty string, while "Gross Open Position to Fixed Capital", for example, gives "Ratio".
    ''' </summary>
    Public Function ConstraintLimitDesc(ByVal styp As String) As String
        Select Case styp
            Case "Margin to Equity"
                Return "Ratio"
            Case "Margin to Fixed Capital"
                Return "Ratio"
            Case "Open Position to Equity", "Net Open Position to Equity", "Gross Open Position to Equity"
                Return "Ratio"
            Case "Open Position to Fixed Capital", "Net Open Position to Fixed Capital", "Gross Open Position to Fixed Capital"
                Return "Ratio"
            Case "Long Position to Equity"
                Return "Ratio"
            Case "Long Position to Fixed Capital"
                Return "Ratio"
            Case "Short Position to Equity"
                Return "Ratio"
            Case "Short Position to Fixed Capital"
                Return "Ratio"
            Case "Maximum Number of Open Positions", "Maximum Number of Open Positions per Symbol"
                Return "Limit"
            Case "None"
                Return ""
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' For every listed value, TypeFromStr(ConstraintTypeName(t)) returns t again. For example,
    ''' ctOpenPosToEquity becomes "Net Open Position to Equity" and maps back to ctOpenPosToEquity.
    ''' Values outside the list throw.
    ''' </summary>
    Public Shared Function ConstraintTypeName(ByVal typ As enumConstraintType) As String
        Select Case typ
            Case enumConstraintType.ctMarginToEquity
                Return "Margin to Equity"
            Case enumConstraintType.ctMarginToFixed
                Return "Margin to Fixed Capital"
            Case enumConstraintType.ctOpenPosToEquity
                Return "Net Open Position to Equity"
            Case enumConstraintType.ctOpenPosToFixed
                Return "Net Open Position to Fixed Capital"
            Case enumConstraintType.ctLongPosToEquity
                Return "Long Position to Equity"
            Case enumConstraintType.ctLongPosToFixed
                Return "Long Position to Fixed Capital"
            Case enumConstraintType.ctShortPosToEquity
                Return "Short Position to Equity"
            Case enumConstraintType.ctShortPosToFixed
                Return "Short Position to Fixed Capital"
            Case enumConstraintType.ctMaxNumOpenPos
                Return "Maximum Number of Open Positions"
            Case enumConstraintType.ctGrossPosToEquity
                Return "Gross Open Position to Equity"
            Case enumConstraintType.ctGrossPosToFixed
                Return "Gross Open Position to Fixed Capital"
            Case enumConstraintType.ctMaxNumPosPerSym
                Return "Maximum Number of Open Positions per Symbol"
            Case enumConstraintType.ctNone
                Return "None"
            Case Else
                Throw New Exception("Unknown Constraint Type")
        End Select
    End Function

    ''' <summary>
    ''' The names without "Net" are aliases of the net types. Unknown input, including Nothing,
    ''' falls to ctNone without an error, so a misspelt name cannot be told apart from "None".
    ''' </summary>
    Public Shared Function TypeFromStr(ByVal sTyp As String) As enumConstraintType
        Select Case sTyp
            Case "Margin to Equity"
                Return enumConstraintType.ctMarginToEquity
            Case "Margin to Fixed Capital"
                Return enumConstraintType.ctMarginToFixed
            Case "Open Position to Equity", "Net Open Position to Equity"
                Return enumConstraintType.ctOpenPosToEquity
            Case "Open Position to Fixed Capital", "Net Open Position to Fixed Capital"
                Return enumConstraintType.ctOpenPosToFixed
            Case "Long Position to Equity"
                Return enumConstraintType.ctLongPosToEquity
            Case "Long Position to Fixed Capital"
                Return enumConstraintType.ctLongPosToFixed
            Case "Short Position to Equity"
                Return enumConstraintType.ctShortPosToEquity
            Case "Short Position to Fixed Capital"
                Return enumConstraintType.ctShortPosToFixed
            Case "Maximum Number of Open Positions"
                Return enumConstraintType.ctMaxNumOpenPos
            Case "Gross Open Position to Equity"
                Return enumConstraintType.ctGrossPosToEquity
            Case "Gross Open Position to Fixed Capital"
                Return enumConstraintType.ctGrossPosToFixed
            Case "Maximum Number of Open Positions per Symbol"
                Return enumConstraintType.ctMaxNumPosPerSym
            Case "None"
                Return enumConstraintType.ctNone
            Case Else
                Return enumConstraintType.ctNone
        End Select
    End Function

#End Region

#Region " Properties.Constraint specific "

    ''' <summary>
    ''' A fixed label, the same for every instance.
    ''' </summary>
    Public ReadOnly Property TradingLogicObjectType() As String
        Get
            Return "Constraint"
        End Get
    End Property

    ''' <summary>
    ''' Until SetType is called, this holds the enum's default value.
    ''' </summary>
    Public ReadOnly Property Type() As enumConstraintType
        Get
            Return Me.mType
        End Get
    End Property

    Public ReadOnly Property TypeName() As String
        Get
            ' Throws when the stored value is not one of the members ConstraintTypeName lists.
            Return pcConstraintBase.ConstraintTypeName(Me.mType)
        End Get
    End Property

    ''' <summary>
    ''' The value is not checked, so any enumConstraintType value can be stored, including one that
    ''' makes TypeName throw.
    ''' </summary>
    Public Sub SetType(ByVal typ As enumConstraintType)
        Me.mType = typ
    End Sub

#End Region

End Class
