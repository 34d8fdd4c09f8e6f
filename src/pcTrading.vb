' Holds trading state: an application path, group, strategy record, trading interface, price-rank
' records and several integer instrument arrays.
Option Explicit On
Option Strict On

Public Class pcTrading


    Private mAppPath As String = ""
    Private mSG As pcGroup = Nothing
    Private mStrategy As pmStruct.pmData.StrategyRecord = Nothing
    Private rTrading As pmInterface.IpmTrading = Nothing
    Private mrankValues() As pmStruct.pmData.PriceRankRecord = Nothing

    ''' <summary>
    ''' Starts at Date.MinValue, so any real time compares as later than it.
    ''' </summary>
    Private mReRankTime As Date = Date.MinValue
    Private mRankedInstruments() As Integer = Nothing
    Private mExitOnlyInstruments() As Integer = Nothing
    Private mpriceIDX() As Integer = Nothing
    Private mBarsRequired As Integer
    Private mRankDescending As Boolean = True

End Class
