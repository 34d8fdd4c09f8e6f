Namespace pmStruct

 ''' <summary>A strategy group's asset class; same numbers as pmData.enumAssetClass.</summary>
 Public Enum AssetClass
  Future = 1
  Equity = 2
 End Enum

 Public Enum pmOrderFillType
  Legacy = 0
  LegacyExceeds = 1
  VolumeBased = 2
  TradeBased = 3
 End Enum

End Namespace
