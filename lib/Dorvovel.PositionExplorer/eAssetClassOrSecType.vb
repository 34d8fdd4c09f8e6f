Namespace Dorvovel.PositionExplorer

 ''' <summary>
 ''' An instrument's asset class (InstrumentRecord.AssetClass, TradeRecord.AssetClass).
 ''' Same numbers as pmStruct.pmData.enumAssetClass and InstrumentType.Currency.
 ''' </summary>
 Public Enum eAssetClassOrSecType
  Futures = 1
  Stock = 2
  ForexPair = 3
 End Enum

End Namespace
