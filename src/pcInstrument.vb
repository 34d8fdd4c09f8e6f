' Holds one tradable instrument's identity, contract specs, margin, currency conversion and
' session settings, copied either from a stored instrument record or from another instance. Values
' are fixed after construction and read through properties. Margin computes a margin amount from a
' price. exInstrument repackages a subset of the fields into the record type handed to external
' components, such as the money-management strategy's price-bar call.
Imports TSEngineWrapper

Public Class pcInstrument

    Private mInstrumentID As Integer
    Private mSymbol As String
    Private mSymbolRoot As String
    Private mDescription As String
    Private mExchange As String
    Private mInstrumentCategoryId As Integer
    Private mPriceSourceID As Integer
    Private mQtyDesc As String
    ''' <summary>
    ''' These defaults, such as a point value and minimum move of 1, apply only until a constructor
    ''' overwrites them; both constructors set these two fields.
    ''' </summary>
    Private mPointValue As Double = 1
    Private mMinMove As Double = 1.0
    Private mDfltQtyType As Integer = 1
    Private mNumShares As Integer = 1
    Private mAmountPerTrade As Integer = 0
    Private mMarginVal As Double
    Private mbMarginPctOfShare As Boolean = False
    Private mCurrency As String
    Private mConversionRateID As Integer = 0
    Private mInvestmentType As pmStruct.pmData.ConversionTypeCode = pmStruct.pmData.ConversionTypeCode.Direct
    Private mMarginType As pmStruct.pmData.MarginTypeCode = pmStruct.pmData.MarginTypeCode.Percent
    Private mAssetClass As Integer = 0
    Private mCommissionPerContract As Double = 0.0
    Private mCommissionPerTrade As Double = 0.0
    Private mCommissionPipsPerSide As Integer = 0
    Private mSlippageContractAmount As Double = 0.0
    Private mSlippageTradeAmount As Double = 0.0
    Private mSlippagePipsPerSide As Integer = 0
    ''' <summary>
    ''' Session start and end are plain integers taken from the record and passed unchanged to
    ''' exInstrument; the raw regular-session text is stored but no property here exposes it.
    ''' </summary>
    Private mSessionStartTime As Integer = 0
    Private mSessionEndTime As Integer = 0
    Private mRawRegularSession As String = ""
    Private mDisplayType As Integer = 0

    ''' <summary>
    ''' Copies the stored record field by field. Fields not read here, such as the quantity
    ''' description and the commission and slippage amounts, keep their declared defaults.
    ''' </summary>
    Public Sub New(ByVal ir As pmStruct.pmData.InstrumentRecord)
        mInstrumentID = ir.ID
        mSymbol = ir.Symbol
        mSymbolRoot = ir.SymbolRoot
        mInstrumentCategoryId = ir.InstrumentCategory
        mPriceSourceID = ir.PriceSourceID
        mPointValue = ir.PointValue
        mMinMove = ir.MinMove
        mCurrency = ir.BaseCurrency
        mMarginVal = ir.Margin
        mMarginType = ir.MarginType
        ' Margin type 2 marks the margin value as a percentage of the price, which Margin then
        ' scales by price; any other type is treated as a flat amount.
        If ir.MarginType = 2 Then
            mbMarginPctOfShare = True
        Else : mbMarginPctOfShare = False
        End If
        mConversionRateID = ir.ConversionRateID
        mAssetClass = ir.AssetClass
        mDisplayType = ir.DisplayType
        mInvestmentType = ir.InvestmentType
        mSessionStartTime = ir.SessionStartTime
        mSessionEndTime = ir.SessionEndTime
        mRawRegularSession = ir.RegularSession
        mDescription = ir.Description
        mExchange = ir.Exchange
        mDisplayType = ir.DisplayType

    End Sub

    ''' <summary>
    ''' Reads the other instance's private fields directly where no property exists, giving a
    ''' separate instance with the same values.
    ''' </summary>
    Public Sub New(ByVal value As pcInstrument)
        mInstrumentID = value.mInstrumentID
        mInstrumentCategoryId = value.mInstrumentCategoryId
        mSymbol = value.Symbol
        mSymbolRoot = value.SymbolRoot
        mPriceSourceID = value.PriceSourceID
        mPointValue = value.PointValue
        mMinMove = value.MinMove
        mCurrency = value.mCurrency
        mMarginVal = value.mMarginVal
        mMarginType = value.mMarginType
        mbMarginPctOfShare = value.mbMarginPctOfShare
        mConversionRateID = value.ConversionRateID
        mAssetClass = value.AssetClass
        mDisplayType = value.DisplayType
        mInvestmentType = value.InvestmentType
        mSessionStartTime = value.mSessionStartTime
        mSessionEndTime = value.mSessionEndTime
        mRawRegularSession = value.mRawRegularSession
        mDescription = value.Description
        mExchange = value.Exchange
        mDisplayType = value.DisplayType
    End Sub

    Public ReadOnly Property InstrumentID() As Integer
        Get
            InstrumentID = mInstrumentID
        End Get
    End Property

    Public ReadOnly Property CurrencyCode() As String
        Get
            CurrencyCode = mCurrency
        End Get
    End Property

    Public ReadOnly Property Symbol() As String
        Get
            Symbol = mSymbol
        End Get
    End Property

    Public ReadOnly Property SymbolRoot() As String
        Get
            SymbolRoot = mSymbolRoot
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Description = mDescription
        End Get
    End Property

    Public ReadOnly Property Exchange() As String
        Get
            Exchange = mExchange
        End Get
    End Property

    Public ReadOnly Property CategoryId() As Integer
        Get
            CategoryId = mInstrumentCategoryId
        End Get
    End Property

    Public ReadOnly Property PriceSourceID() As Integer
        Get
            PriceSourceID = mPriceSourceID
        End Get
    End Property

    Public ReadOnly Property QuantityDescription() As String
        Get
            QuantityDescription = mQtyDesc
        End Get
    End Property

    ReadOnly Property PointValue() As Double
        Get
            PointValue = mPointValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as PointValue.
    ''' </summary>
    ReadOnly Property BigPointValue() As Double
        Get
            BigPointValue = PointValue
        End Get
    End Property


    ReadOnly Property MinMove() As Double
        Get
            MinMove = mMinMove
        End Get
    End Property

    ReadOnly Property AssetClass() As Integer
        Get
            AssetClass = mAssetClass
        End Get
    End Property

    ReadOnly Property DisplayType() As Integer
        Get
            DisplayType = mDisplayType
        End Get
    End Property

    ReadOnly Property InvestmentType() As pmStruct.pmData.ConversionTypeCode
        Get
            InvestmentType = mInvestmentType
        End Get
    End Property

    ''' <summary>
    ''' For percentage margin, a margin value of 25 at price 80 gives 25 / 100 * 80 = 20. For flat
    ''' margin the price is ignored and the stored amount is returned.
    ''' </summary>
    Function Margin(ByVal prc As Double) As Double
        If mbMarginPctOfShare Then
            Margin = mMarginVal / 100.0 * prc
        Else
            Margin = mMarginVal
        End If
    End Function
    ReadOnly Property ConversionRateID() As Integer
        Get
            ConversionRateID = mConversionRateID
        End Get
    End Property

    ''' <summary>
    ''' True only for category ids 0, 1, 3 and 8; every other category, including unknown ones,
    ''' counts as not a future.
    ''' </summary>
    ReadOnly Property IsFuture() As Boolean
        Get
            Select Case mInstrumentCategoryId
                Case 0, 1, 3, 8
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Builds a new record on every read. Symbol root, description, exchange, currency, conversion
    ''' rate and display type are not carried over, and Margin is the raw stored value, not a
    ''' price-scaled amount.
    ''' </summary>
    ReadOnly Property exInstrument() As pmInterface.pmExData.exInstrumentRecord
        Get
            Return New pmInterface.pmExData.exInstrumentRecord With {
                .InstrumentID = mInstrumentID,
                .Symbol = mSymbol,
                .InstrumentCategory = mInstrumentCategoryId,
                .AssetClass = mAssetClass,
                .PointValue = mPointValue,
                .MinMove = mMinMove,
                .Margin = mMarginVal,
                .MarginType = mMarginType,
                .InvestmentType = mInvestmentType,
                .SessionStartTime = mSessionStartTime,
                .SessionEndTime = mSessionEndTime}
        End Get
    End Property

End Class
