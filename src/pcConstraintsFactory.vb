' Turns a constraint type into a ready-to-use pcConstraint. Create first maps the type to a ratio
' and denominator pair for ratio-based constraints, or marks it as one of the two position-count
' types. It then constructs the matching class, tags it with the requested type through SetType
' and registers its parameters through InitParameters. NotSet yields Nothing.
Imports pmStruct.pmData

''' <summary>
''' The portfolio constraint factory
''' </summary>
''' <remarks></remarks>
Public Class pcConstraintsFactory

    ''' <summary>
    ''' Creates a pcConstraint object from the constraint id
    ''' </summary>
    ''' <param name="theConstraintType">The constraint</param>
    ''' <param name="thePortfolio">The portfolio</param>
    ''' <returns>A portfolio constraint object of the correct type.</returns>
    ''' <remarks></remarks>
    Public Shared Function Create(ByVal theConstraintType As pmStruct.pmData.enumConstraintType, ByVal thePortfolio As pcPortfolio) As pcConstraint
        ' Keeps the enum's zero value if the type matches no case in the first Select.
        Dim mRatio As pmStruct.pmData.enumRatioType
        Dim mDenominator As pmStruct.pmData.enumDenomType
        Dim retConstraint As pcConstraint = Nothing
        ' 0 selects the ratio-based constraint and 1 the position-count constraint; a type not
        ' listed in the first Select keeps 0 and so also gets a ratio constraint.
        Dim iConstraintType As Integer = 0

        Select Case theConstraintType
            ' Pct types divide by system-currency equity and Total types by TotalVar, while the
            ' ratio picks what is measured.
            Case enumConstraintType.ConstrainMarginPct
                mRatio = enumRatioType.RatioMargin : mDenominator = enumDenomType.SystemCurrencyEquity
            Case enumConstraintType.ConstrainMarginTotal
                mRatio = enumRatioType.RatioMargin : mDenominator = enumDenomType.TotalVar
            Case enumConstraintType.ConstrainNetLongPct
                mRatio = enumRatioType.RatioNetLong : mDenominator = enumDenomType.SystemCurrencyEquity
            Case enumConstraintType.ConstrainNetLongTotal
                mRatio = enumRatioType.RatioNetLong : mDenominator = enumDenomType.TotalVar
            Case enumConstraintType.ConstrainNetShortPct
                mRatio = enumRatioType.RatioNetShort : mDenominator = enumDenomType.SystemCurrencyEquity
            Case enumConstraintType.ConstrainNetShortTotal
                mRatio = enumRatioType.RatioNetShort : mDenominator = enumDenomType.TotalVar
            Case enumConstraintType.ConstrainGrossPosnPct
                mRatio = enumRatioType.RatioGrossPosn : mDenominator = enumDenomType.SystemCurrencyEquity
            Case enumConstraintType.ConstrainGrossPosnTotal
                mRatio = enumRatioType.RatioGrossPosn : mDenominator = enumDenomType.TotalVar
            Case enumConstraintType.MaxPositions, enumConstraintType.MaxPositionsPerSymbol
                mRatio = enumRatioType.NotSet : mDenominator = enumDenomType.NotSet
                iConstraintType = 1
            Case enumConstraintType.ConstrainStopToCloseFactor
                mRatio = enumRatioType.RatioStopToClose : mDenominator = enumDenomType.SystemCurrencyEquity
            ' Shares the stop-to-close ratio with ConstrainStopToCloseFactor but uses the TotalVar
            ' denominator.
            Case enumConstraintType.ConstrainNetWorst
                mRatio = enumRatioType.RatioStopToClose : mDenominator = enumDenomType.TotalVar
            Case enumConstraintType.NotSet
                Return Nothing
        End Select

        Select Case iConstraintType
            Case 0
                ' The ratio constraint gets a fixed value of 1; SetType runs before
                ' InitParameters, so the object is tagged before its parameters are added.
                Dim value As Double = 1 : retConstraint = New MarginOrOpenRatioConstraint(mRatio, mDenominator, value, thePortfolio) : retConstraint.SetType(theConstraintType) : retConstraint.InitParameters()
            Case 1
                Dim bConstrainBySymbol As Boolean = False
                ' Only MaxPositionsPerSymbol limits per instrument; MaxPositions limits the whole
                ' portfolio.
                If theConstraintType = enumConstraintType.MaxPositionsPerSymbol Then bConstrainBySymbol = True
                retConstraint = New MaximumPositionsConstraint(bConstrainBySymbol, thePortfolio) : retConstraint.SetType(theConstraintType) : retConstraint.InitParameters()
            Case Else
                retConstraint = Nothing
        End Select

        Return retConstraint
    End Function
End Class
