' Defines request kinds numbered from one and backtest modes numbered from zero.
Option Explicit On
Option Strict On
Public Enum RequestType
    Normal = 1
    LookingInsideBar
    AdditionalData
End Enum

Friend Enum enumBacktestType
    Standard = 0
    Optimization = 1
    WalkForward = 2
    Genetic = 3
End Enum
