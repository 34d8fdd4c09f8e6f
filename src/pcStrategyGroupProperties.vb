Imports System.Globalization
Imports pmStruct.pmData

''' <summary>
''' A strategy group's trading settings, read once from the group's setting rows in the database
''' (dspSystemGroup.GetInfoValue). A missing or empty setting takes its default. The names, their
''' meanings and defaults are listed in the README (Strategy-group settings).
''' </summary>
Public Class pcStrategyGroupProperties

    Public Class CommissionSettings
        Public Property CommissionMethod As enumCommissionMethod
        ''' <summary>Fixed amount, per trade or per share/contract as the method says.</summary>
        Public Property Amount As Double
        ''' <summary>A fraction of the trade value: 0.001 is 0.1%.</summary>
        Public Property Percent As Double
    End Class

    Public Class SlippageSettings
        ''' <summary>True: Amount per trade; False: Amount per share/contract.</summary>
        Public Property IsPerTrade As Boolean
        Public Property Amount As Double
    End Class

    Public Class TradeSizeSettings
        ''' <summary>True: a fixed Quantity per trade; False: QuantityDollars per trade.</summary>
        Public Property IsFixed As Boolean
        Public Property Quantity As Integer
        Public Property QuantityDollars As Double
        Public Property MinQuantity As Integer
        Public Property RoundDownTo As Integer
    End Class

    Public Class LookInsideBarSettings
        Public Property IsEnabled As Boolean
        Public Property Compression As enumCompressionTypes
        ''' <summary>Bar size in Compression units (ignored for Daily).</summary>
        Public Property Resolution As Integer

        Public Overrides Function ToString() As String
            Return Resolution.ToString(CultureInfo.InvariantCulture) & " " & Compression.ToString
        End Function
    End Class

    Private mGroup As pmDataSetProviders.dspSystemGroup

    Public ReadOnly Property ID As Integer
    Public ReadOnly Property AssetClass As pmStruct.AssetClass
    Public ReadOnly Property MaxBars As Integer
    Public ReadOnly Property EnablePortfolioObjects As Boolean
    Public ReadOnly Property Commission As CommissionSettings
    Public ReadOnly Property Slippage As SlippageSettings
    Public ReadOnly Property AllowPyramid As Boolean
    ''' <summary>0 one position, 1 pyramid on a different entry signal, 2 on any entry signal.</summary>
    Public ReadOnly Property PosLimPyramidType As Integer
    Public ReadOnly Property PosLimMaxOrders As Integer
    Public ReadOnly Property PosLimMaxSize As Integer
    Public ReadOnly Property LimitOrderFillType As pmStruct.pmOrderFillType
    Public ReadOnly Property LimitOrderFillReqShares As Integer
    Public ReadOnly Property LimitOrderFillReqTrades As Integer
    Public ReadOnly Property MarketOrderFillInsideBar As Boolean
    ''' <summary>Market order fill amount in ticks.</summary>
    Public ReadOnly Property MarketOrderFillAmt As Integer
    Public ReadOnly Property TradeSize As TradeSizeSettings
    Public ReadOnly Property LookInsideBarCfg As LookInsideBarSettings

    ''' <summary>
    ''' Loads the settings of the group with database ID groupId; assetClass is the group's
    ''' enumAssetClass number.
    ''' </summary>
    Public Sub New(ByVal groupId As Integer, ByVal assetClass As Integer)
        ID = groupId
        Me.AssetClass = CType(assetClass, pmStruct.AssetClass)
        mGroup = New pmDataSetProviders.dspSystemGroup
        mGroup.LoadDetails(groupId)

        MaxBars = CInt(Number("MaxBars", 50))
        EnablePortfolioObjects = Number("EnablePortfolioObjects", 0) <> 0
        Commission = New CommissionSettings With {
            .CommissionMethod = EnumValue("CommissionMethod", enumCommissionMethod.CommPerTrade),
            .Amount = Number("CommissionAmount", 0),
            .Percent = Number("CommissionPercent", 0)}
        Slippage = New SlippageSettings With {
            .IsPerTrade = Number("SlippagePerTrade", 0) <> 0,
            .Amount = Number("SlippageAmount", 0)}
        AllowPyramid = Number("AllowPyramid", 0) <> 0
        PosLimPyramidType = CInt(Number("PosLimPyramidType", 0))
        PosLimMaxOrders = CInt(Number("PosLimMaxOrders", 1))
        PosLimMaxSize = CInt(Number("PosLimMaxSize", 1000000))
        LimitOrderFillType = EnumValue("LimitOrderFillType", pmStruct.pmOrderFillType.Legacy)
        LimitOrderFillReqShares = CInt(Number("LimitOrderFillReqShares", 0))
        LimitOrderFillReqTrades = CInt(Number("LimitOrderFillReqTrades", 0))
        MarketOrderFillInsideBar = Number("MarketOrderFillInsideBar", 0) <> 0
        MarketOrderFillAmt = CInt(Number("MarketOrderFillAmt", 0))
        TradeSize = New TradeSizeSettings With {
            .IsFixed = Number("TradeSizeFixed", 1) <> 0,
            .Quantity = CInt(Number("TradeSizeQuantity", 100)),
            .QuantityDollars = Number("TradeSizeDollars", 10000),
            .MinQuantity = CInt(Number("TradeSizeMinQuantity", 1)),
            .RoundDownTo = CInt(Number("TradeSizeRoundDownTo", 1))}
        LookInsideBarCfg = New LookInsideBarSettings With {
            .IsEnabled = Number("LookInsideBar", 0) <> 0,
            .Compression = EnumValue("LookInsideBarCompression", enumCompressionTypes.Minute),
            .Resolution = CInt(Number("LookInsideBarResolution", 1))}
    End Sub

    ''' <summary>The setting as text, or Nothing when it is absent or empty.</summary>
    Private Function Text(ByVal name As String) As String
        Dim s As String = Convert.ToString(mGroup.GetInfoValue(name), CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        Return s.Trim()
    End Function

    ''' <summary>A number written with a '.' decimal point; booleans are 0 or 1.</summary>
    Private Function Number(ByVal name As String, ByVal def As Double) As Double
        Dim s As String = Text(name)
        If s Is Nothing Then Return def
        Return Double.Parse(s, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>An enum setting, by member name (any case) or number.</summary>
    Private Function EnumValue(Of T As Structure)(ByVal name As String, ByVal def As T) As T
        Dim s As String = Text(name)
        If s Is Nothing Then Return def
        Return DirectCast([Enum].Parse(GetType(T), s, True), T)
    End Function

End Class
