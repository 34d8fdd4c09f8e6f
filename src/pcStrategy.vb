' Holds the data types a portfolio backtest uses for its strategies. pcWalkForwardResults stores
' four performance figures and a date window, and Objective picks one of the figures by enum. For
' a DLL_INTERFACE type, pcStrategy loads an assembly by reflection, creates the named class as
' IpmTrading, initializes it and sends it parameter values. ClearMemory terminates that object and
' drops every reference, so it belongs after FinalizeSystem. StrategyBase is the abstract base for
' strategy implementations, and StrategyGroupSymbolPerformance adds up realized and unrealized
' investment, return, trades and quantity for one instrument.
Option Strict On
Imports pmStruct.pmData
Imports pmInterface
Imports pmInterface.pmExData
Imports pmError
Imports pmDataSetProviders

''' <summary>
''' The four metrics are fixed at construction and have no setters; only the walk-forward window can
''' be changed later.
''' </summary>
Public Class pcWalkForwardResults

    Enum WalkForwardObjectiveType
        NetProfit
        AverageTrade
        ProfitFactor
        SharpeRatio
    End Enum

    Private mNetProfit As Double
    Private mAverageTrade As Double
    Private mProfitFactor As Double
    Private mSharpeRatio As Double

    ''' <summary>
    ''' Assigning Nothing to a Date gives Date.MinValue, so both window properties return that value
    ''' until SetWalkForwardDates is called.
    ''' </summary>
    Private startForWalkForward As Date = Nothing
    Private endForWalkForward As Date = Nothing

    ' Constructor
    Public Sub New(pft As Double, avgTrade As Double, pftFactor As Double, sharpe As Double)
        mNetProfit = pft
        mAverageTrade = avgTrade
        mProfitFactor = pftFactor
        mSharpeRatio = sharpe
    End Sub

    Public Sub SetWalkForwardDates(startDate As Date, endDate As Date)
        startForWalkForward = startDate
        endForWalkForward = endDate
    End Sub

    Public ReadOnly Property WalkForwardStartDate As Date
        Get
            Return startForWalkForward
        End Get
    End Property

    Public ReadOnly Property WalkForwardEndDate As Date
        Get
            Return endForWalkForward
        End Get
    End Property

    Public ReadOnly Property NetProfit As Double
        Get
            Return mNetProfit
        End Get
    End Property

    Public ReadOnly Property AverageTrade As Double
        Get
            Return mAverageTrade
        End Get
    End Property

    Public ReadOnly Property ProfitFactor As Double
        Get
            Return mProfitFactor
        End Get
    End Property

    Public ReadOnly Property SharpeRatio As Double
        Get
            Return mSharpeRatio
        End Get
    End Property

    ''' <summary>
    ''' Maps the enum to the matching property. Case Else returns 0.0 for any integer cast to the
    ''' enum that is none of the four members, for example CType(9, WalkForwardObjectiveType).
    ''' </summary>
    Public Function Objective(objectiveType As WalkForwardObjectiveType) As Double
        Select Case objectiveType
            Case WalkForwardObjectiveType.AverageTrade
                Return AverageTrade
            Case WalkForwardObjectiveType.NetProfit
                Return NetProfit
            Case WalkForwardObjectiveType.ProfitFactor
                Return ProfitFactor
            Case WalkForwardObjectiveType.SharpeRatio
                Return SharpeRatio
            Case Else
                Return 0.0
        End Select
    End Function

End Class

Public Class pcStrategy
    Private Const NEW_EASYLANGUAGE_STRATEGY As Integer = -1
    Private Const NEW_DLL_STRATEGY As Integer = -2

    Private mGroup As pcGroup
    Private mStrategyId As Integer
    Private mName As String
    Private mType As enumStrategyType
    Private mStrategyVersion As String
    Private mDLLPath As String
    Private mDLLClass As String
    Private mDLLClassDescription As String = ""
    Private mMMStrategyID As Integer = 0
    Private mELMoneyManagementDefined As Boolean
    Private mParameters As List(Of pcParameter) = Nothing
    ''' <summary>
    ''' Created only in the DLL_INTERFACE branches of the constructors and released through
    ''' Terminate in ClearMemory; otherwise it stays Nothing.
    ''' </summary>
    Private DLLObject As IpmTrading = Nothing
    Private mPortfolio As pcPortfolio = Nothing
    Private bInitialized As Boolean = False
    ''' <summary>
    ''' Starts at 0 and only ever grows, through the MaxInstrumentCount setter.
    ''' </summary>
    Private mMaxInstrumentCount As Integer = 0
    ''' <summary>
    ''' Both dates stay Date.MinValue unless the portfolio constructor receives a DetailTraceBegin.
    ''' </summary>
    Private mDetailDebuggingBeginDate As Date = Nothing
    Private mDetailDebuggingEndDate As Date = Nothing
    Private mSL As StrategyLog = Nothing
    ''' <summary>
    ''' The entry and exit logs are created only in the portfolio constructor's DLL branch, and only
    ''' while the portfolio has trace enabled.
    ''' </summary>
    Private mSLentry As StdStrategyLog = Nothing
    Private mSLexit As StdStrategyLog = Nothing
    Private mFirstTradableDate As Date

    ' Eliminate use of this constructor when possible
    Public Sub New(sType As String, sVersion As String, stratDllPath As String, stratClass As String)
        ' assumes that this is for ActionFactor DDL strategy only
        mPortfolio = Nothing
        mGroup = Nothing
        mStrategyId = 0
        mStrategyVersion = sVersion
        mName = String.Empty
        mParameters = Nothing
        mMMStrategyID = 0

        ' Both sides are upper-cased, so "dll_interface" also matches; any other type string skips
        ' the whole load.
        If sType.ToUpper = enumStrategyType.DLL_INTERFACE.ToString.ToUpper Then
            mDLLPath = stratDllPath
            ' A path starting with "." is resolved against the Base directory, so ".\x.dll" becomes
            ' "x.dll" under Base and "..\x.dll" its parent. The portfolio constructor resolves the
            ' same kind of path against ComponentDir instead.
            If mDLLPath.StartsWith(".") Then mDLLPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(dspDirectoryMapper.Instance.Base, mDLLPath.Replace("\"c, System.IO.Path.DirectorySeparatorChar)))
            mDLLClass = stratClass
            ' The class name passed to CreateInstance must be the full type name inside the
            ' assembly found at the resolved path.
            Dim assm As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(mDLLPath)
            DLLObject = CType(assm.CreateInstance(mDLLClass), IpmTrading)        ' create new type (IpmDLLClass)
            ' This constructor has no group or strategy instance, so the DLL is initialized with
            ' zero for both ids.
            DLLObject.Initialize(0, 0)
            ' The parameter list comes from the DLL itself. Each record becomes a pcParameter with
            ' Ranged False, and its PType is cast to enumParamType.
            Dim exParmList As exParameterRecord() = DLLObject.ParameterList
            If exParmList Is Nothing Then
                mParameters = Nothing
            Else
                mParameters = New List(Of pcParameter)(exParmList.Length)
                For i As Integer = 0 To exParmList.Length - 1
                    mParameters.Add(New pcParameter(exParmList(i).Name, exParmList(i).Description, CType(exParmList(i).PType, enumParamType), exParmList(i).Value, False, True))
                Next
            End If
            mType = enumStrategyType.DLL_INTERFACE
            mDLLClassDescription = DLLObject.Descr
        End If

    End Sub

    ' created instance of pcsStrategy when in strategy action deployed mode
    Public Sub New(theStrategyName As String, theInputParameters() As ParameterRecord)
        mPortfolio = Nothing
        mGroup = Nothing
        mStrategyId = 0
        mStrategyVersion = "TS 8 or above"
        mName = theStrategyName
        mParameters = Nothing
        mParameters = ConvertParameters(theInputParameters)
    End Sub

    ''' <summary>
    ''' A Nothing array returns Nothing, not an empty list, and an empty array returns an empty
    ''' list. Ranged is copied from each record.
    ''' </summary>
    Private Function ConvertParameters(ByRef sParms() As ParameterRecord) As List(Of pcParameter)
        If sParms Is Nothing Then Return Nothing

        Dim parms As New List(Of pcParameter)(sParms.Length)
        For d As Integer = 0 To sParms.Length - 1
            parms.Add(New pcParameter(sParms(d).Name, sParms(d).Description, sParms(d).Type, sParms(d).Value, sParms(d).Ranged, True))
        Next
        Return parms
    End Function

    ' Creates a new strategy for a given portfolio
    Public Sub New(ByRef pcPort As pcPortfolio, ByRef grp As pcGroup, sName As String, strategyInstID As Integer, sType As String, sVersion As String, dllName As String, dllClass As String, parms As List(Of pcParameter), EnableTrace As Boolean, Optional DetailTraceBegin As Date = Nothing, Optional DetailTraceEnd As Date = Nothing)
        mPortfolio = pcPort
        mGroup = grp
        mStrategyId = strategyInstID
        mName = sName
        mParameters = parms
        ' Comparing against Nothing tests for Date.MinValue. The end date is stored only when a
        ' begin date is given, even if an end date was passed.
        If DetailTraceBegin <> Nothing Then
            mDetailDebuggingBeginDate = DetailTraceBegin
            mDetailDebuggingEndDate = DetailTraceEnd
        End If

        If sType.ToUpper = enumStrategyType.DLL_INTERFACE.ToString.ToUpper Then
            mDLLPath = dllName
            If mDLLPath.StartsWith(".") Then mDLLPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(dspDirectoryMapper.Instance.ComponentDir, mDLLPath.Replace("\"c, System.IO.Path.DirectorySeparatorChar)))
            mDLLClass = dllClass
            Dim assm As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(mDLLPath)
            DLLObject = CType(assm.CreateInstance(mDLLClass), IpmTrading)        ' create new type (IpmDLLClass)

            ' CreateInstance returns Nothing when the class name is not found, and this turns that
            ' into an exception that names the DLL path.
            If DLLObject Is Nothing Then Throw New Exception("Unable to access trading dll - " & mDLLPath)

            ' DLL trading objects can have their own parameters used in the custom GA.
            ' set the the parameter set
            ' Initialize DLL assembly
            DLLObject.Initialize(mGroup.GroupID, mStrategyId)
            ' Values are sent by name as strings, and only after Initialize, so the DLL already
            ' has its group and strategy ids when it receives them.
            If parms Is Nothing = False Then
                For Each par As pcParameter In parms
                    DLLObject.SetParameterValue(par.Name, par.ValueAsString)
                Next
            End If

            mDLLClassDescription = DLLObject.Descr
            mType = enumStrategyType.DLL_INTERFACE
            ' The DLL branch reads mGroup and mPortfolio here, so this constructor needs both to
            ' be non-Nothing for DLL strategies.
            If mPortfolio.TraceEnabled = True Then
                mSLentry = New StdStrategyLog("Entry", mPortfolio.ExecutionID, mPortfolio.Name, mGroup.GroupID, mStrategyId, mPortfolio.BacktestingRange.StartDate, mPortfolio.BacktestingRange.EndDate)
                mSLexit = New StdStrategyLog("Exit", mPortfolio.ExecutionID, mPortfolio.Name, mGroup.GroupID, mStrategyId, mPortfolio.BacktestingRange.StartDate, mPortfolio.BacktestingRange.EndDate)
            End If
        Else
            ' Any type string other than DLL_INTERFACE is treated as EasyLanguage. sVersion is
            ' stored only in this branch.
            mType = enumStrategyType.EasyLanguage
            mStrategyVersion = sVersion
        End If
    End Sub

#Region " Properties "
    Public Property Version As String
        Get
            Return mStrategyVersion
        End Get
        Set(value As String)
            mStrategyVersion = value
        End Set
    End Property
    Public Property DLLClass As String
        Get
            Return mDLLClass
        End Get
        Set(value As String)
            mDLLClass = value
        End Set
    End Property
    Public Property DLLName As String
        Get
            Return mDLLPath
        End Get
        Set(value As String)
            mDLLPath = value
        End Set
    End Property
    Public ReadOnly Property Group As pcGroup
        Get
            Return mGroup
        End Get
    End Property
    Public ReadOnly Property StrategyId As Integer
        Get
            Return mStrategyId
        End Get
    End Property
    Public ReadOnly Property StrategyName As String
        Get
            Return mName
        End Get
    End Property
    ''' <summary>
    ''' For non-DLL strategies this is always an empty string.
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            Dim desc As String = ""
            If mType = enumStrategyType.DLL_INTERFACE Then
                desc = mDLLClassDescription
            End If
            Return desc
        End Get
    End Property
    Public ReadOnly Property Parameters As List(Of pcParameter)
        Get
            Return mParameters
        End Get
    End Property

    ' Returns the Parameters as an array of pmStruct ParameterRecords
    Public ReadOnly Property ParameterRecs As ParameterRecord()
        Get
            If mParameters Is Nothing Then Return Nothing
            Dim list As New List(Of ParameterRecord)
            For Each parm As pcParameter In mParameters
                Dim prec As ParameterRecord
                prec.Name = parm.Name
                prec.Type = parm.Type
                prec.DefaultValue = parm.Value
                prec.Value = parm.Value
                prec.Ranged = False
                prec.Description = parm.Description
                If prec.Type = enumParamType.IntegerType Then
                    Dim val As Double = 0.0
                    Try
                        val = Convert.ToDouble(parm.Value)
                    Catch ex As Exception
                    End Try
                    prec.Min = val
                    prec.Max = val
                    prec.CurVal = val
                    prec.ParmStep = 1
                End If
                list.Add(prec)
            Next
            Return list.ToArray
        End Get
    End Property

    ''' <summary>
    ''' The setter ignores any value not above the current one: setting 5 then 3 leaves 5, and
    ''' negative values never replace the starting 0.
    ''' </summary>
    Public Property MaxInstrumentCount As Integer
        Get
            Return mMaxInstrumentCount
        End Get
        Set(value As Integer)
            If value > mMaxInstrumentCount Then
                mMaxInstrumentCount = value
            End If
        End Set
    End Property

    Public Property Initialized As Boolean
        Get
            Return bInitialized
        End Get
        Set(value As Boolean)
            bInitialized = value
        End Set
    End Property

    ''' <summary>
    ''' Joins name and value pairs with a comma and no space, so two parameters give "Len: 14,Stop:
    ''' 2.5". The result is empty when the parameter list is Nothing or empty.
    ''' </summary>
    Public ReadOnly Property ValueSetString As String
        Get
            Dim valueStr As String = String.Empty
            Dim delimiter As String = String.Empty
            If mParameters Is Nothing = False Then
                For idx As Integer = 0 To mParameters.Count - 1
                    valueStr &= delimiter & mParameters(idx).Name & ": " & mParameters(idx).ValueAsString
                    delimiter = ","
                Next
            End If
            Return valueStr
        End Get
    End Property

    Public ReadOnly Property Type As enumStrategyType
        Get
            Return mType
        End Get
    End Property

    ''' <summary>
    ''' Returns the array length minus one, so a group with three trading instruments gives 2, which
    ''' is the highest valid index.
    ''' </summary>
    Public ReadOnly Property TradeInstrumentCount As Integer
        Get
            Return mGroup.TradingInstruments.Length - 1
        End Get
    End Property

    ' These arrays could be accessed directly from the group object but
    ' they are provided here for performance reasons.
    Public Function TradePrices(trdIdx As Integer) As pcPrice
        Return mGroup.Prices(mGroup.TradingInstruments(trdIdx))
    End Function

#End Region
    ''' <summary>
    ''' Terminate runs before the reference is dropped. Afterwards mPortfolio is Nothing, so
    ''' FinalizeSystem would throw if called; call it first.
    ''' </summary>
    Public Sub ClearMemory()
        mGroup = Nothing
        mParameters = Nothing
        If DLLObject IsNot Nothing Then DLLObject.Terminate()
        DLLObject = Nothing
        mPortfolio = Nothing
        mFirstTradableDate = Nothing
        mSL = Nothing
        mSLentry = Nothing
        mSLexit = Nothing
    End Sub

    ''' <summary>
    ''' Sends the current parameter values to the DLL again, and only for DLL strategies. Any
    ''' exception is swallowed, including one from a Nothing list or a cleared DLL object. A failure
    ''' partway through leaves the values already sent in place.
    ''' </summary>
    Public Sub ReloadStrategy()
        Select Case mType
            Case enumStrategyType.DLL_INTERFACE
                Try
                    For Each par As pcParameter In mParameters
                        DLLObject.SetParameterValue(par.Name, par.ValueAsString)
                    Next
                Catch ex As Exception
                End Try
        End Select

    End Sub

    ''' <summary>
    ''' Reads mPortfolio.TraceEnabled, so the portfolio must still be set; the log is finalized only
    ''' when trace is on and mSL exists.
    ''' </summary>
    Public Sub FinalizeSystem()
        If mPortfolio.TraceEnabled = True Then
            If mSL Is Nothing = False Then
                mSL.FinalizeLog()
            End If
        End If
    End Sub
End Class

''' <summary>
''' Derived classes supply parameter setup and the per-bar, entry and exit checks; the portfolio is
''' passed in through Initialize.
''' </summary>
Public MustInherit Class StrategyBase
    Protected StrategyIndex As Integer
    Protected GroupIndex As Integer
    Protected Params() As pcParameter = Nothing
    Protected Portfolio As pcPortfolio
    Protected AppPath As String

    Public MustOverride ReadOnly Property SeperateEntryExit As Boolean
    Public MustOverride Sub InitParameters()

    Public MustOverride Function ProcessEntryCheck(currentDate As Date, InstrumentId As Integer) As Integer
    Public MustOverride Function ProcessExitCheck(currentDate As Date, PositionIndex As Integer) As Integer
    Public MustOverride Function ProcessBar(currentdate As Date, instrumentid As Integer) As Integer
    Public ReadOnly Property Parameters() As pcParameter()
        Get
            Return Params
        End Get
    End Property

    ''' <summary>
    ''' Portfolio is set before InitParameters, so an override can read it. AppPath is assigned
    ''' afterwards and is still unset while InitParameters runs on the first call.
    ''' </summary>
    Public Overridable Sub Initialize(port As pcPortfolio, datapath As String)
        Portfolio = port
        InitParameters()
        AppPath = datapath
    End Sub

    ''' <summary>
    ''' The group index comes first in the argument list, the reverse of the order in which the
    ''' fields are assigned.
    ''' </summary>
    Public Sub SetStrategyIndex(grpIdx As Integer, StratIndex As Integer)
        StrategyIndex = StratIndex
        GroupIndex = grpIdx
    End Sub

    ''' <summary>
    ''' Does nothing by default; derived classes override it for end-of-run work.
    ''' </summary>
    Public Overridable Sub FinalizeSystem()
    End Sub
End Class

''' <summary>
''' Holds running totals for one instrument and symbol. Positions are added one call at a time, and
''' the unrealized side can be reset between evaluations while the realized side keeps adding up.
''' </summary>
Public Class StrategyGroupSymbolPerformance
    Dim mInstrumentID As Integer
    Dim mSymbol As String

    Dim mRealizedInvestment As Double
    Dim mRealizedReturn As Double
    Dim mRealizedTradeCount As Integer
    Dim mRealizedQuantity As Integer

    Dim mUnrealizedInvestment As Double
    Dim mUnrealizedReturn As Double
    Dim mUnrealizedTradeCount As Integer
    Dim mUnrealizedQuantity As Integer

    ''' <summary>
    ''' Set once adding a quantity throws, for example on Integer overflow, which Visual Basic
    ''' checks by default. From then on that quantity stays frozen while investment, return and
    ''' trade count keep growing.
    ''' </summary>
    Dim mRealizedEquityAtLimit As Boolean = False
    Dim mUnRealizedEquityAtLimit As Boolean = False

    Public Sub New(iInstrumentID As Integer, sSymbol As String)
        mInstrumentID = iInstrumentID
        mSymbol = sSymbol
        mRealizedInvestment = 0
        mRealizedReturn = 0
        mRealizedTradeCount = 0
        mRealizedQuantity = 0
        InitializeUnrealized()
    End Sub
    ''' <summary>
    ''' Resets only the unrealized totals. mUnRealizedEquityAtLimit is not cleared, so a quantity
    ''' frozen earlier stays frozen after the reset.
    ''' </summary>
    Public Sub InitializeUnrealized()
        mUnrealizedInvestment = 0
        mUnrealizedReturn = 0
        mUnrealizedTradeCount = 0
        mUnrealizedQuantity = 0
    End Sub
    ''' <summary>
    ''' The trade count rises by one on every call, whatever the quantity, even once the quantity is
    ''' frozen.
    ''' </summary>
    Public Sub AddUnrealizedPosition(dInvestment As Double, dReturn As Double, iQty As Integer)
        mUnrealizedInvestment += dInvestment
        mUnrealizedReturn += dReturn
        mUnrealizedTradeCount += 1
        Try
            If mUnRealizedEquityAtLimit = False Then
                mUnrealizedQuantity += iQty
            End If
        Catch ex As Exception
            mUnRealizedEquityAtLimit = True
        End Try
    End Sub
    Public Sub AddRealizedPosition(dInvestment As Double, dReturn As Double, iQty As Integer)
        mRealizedInvestment += dInvestment
        mRealizedReturn += dReturn
        mRealizedTradeCount += 1
        Try
            If mRealizedEquityAtLimit = False Then
                mRealizedQuantity += iQty
            End If
        Catch ex As Exception
            mRealizedEquityAtLimit = True
        End Try
    End Sub
    Public ReadOnly Property InstrumentID As Integer
        Get
            Return mInstrumentID
        End Get
    End Property
    Public ReadOnly Property Symbol As String
        Get
            Return mSymbol
        End Get
    End Property
    Public ReadOnly Property RealizedInvestment As Double
        Get
            Return mRealizedInvestment
        End Get
    End Property
    Public ReadOnly Property RealizedReturn As Double
        Get
            Return mRealizedReturn
        End Get
    End Property
    Public ReadOnly Property RealizedTradeCount As Integer
        Get
            Return mRealizedTradeCount
        End Get
    End Property
    Public ReadOnly Property RealizedQuantity As Integer
        Get
            Return mRealizedQuantity
        End Get
    End Property
    ''' <summary>
    ''' Return as a percentage of investment: an investment of 2000 with a return of 150 gives 7.5.
    ''' Zero investment returns 0 instead of dividing.
    ''' </summary>
    Public ReadOnly Property RealizedReturnPct As Double
        Get
            Dim tInvestment As Double = mRealizedInvestment
            Return If(tInvestment = 0, 0, mRealizedReturn / tInvestment * 100)
        End Get
    End Property
    Public ReadOnly Property UnrealizedInvestment As Double
        Get
            Return mUnrealizedInvestment
        End Get
    End Property
    Public ReadOnly Property UnrealizedReturn As Double
        Get
            Return mUnrealizedReturn
        End Get
    End Property
    Public ReadOnly Property UnrealizedTradeCount As Integer
        Get
            Return mUnrealizedTradeCount
        End Get
    End Property
    Public ReadOnly Property UnrealizedQuantity As Integer
        Get
            Return mUnrealizedQuantity
        End Get
    End Property
    Public ReadOnly Property UnrealizedReturnPct As Double
        Get
            Dim tInvestment As Double = mUnrealizedInvestment
            Return If(tInvestment = 0, 0, mUnrealizedReturn / tInvestment * 100)
        End Get
    End Property
    Public ReadOnly Property TotalInvestment As Double
        Get
            Return mRealizedInvestment + mUnrealizedInvestment
        End Get
    End Property
    Public ReadOnly Property TotalReturn As Double
        Get
            Return mRealizedReturn + mUnrealizedReturn
        End Get
    End Property
    Public ReadOnly Property TotalTradeCount As Integer
        Get
            Return mRealizedTradeCount + mUnrealizedTradeCount
        End Get
    End Property
    Public ReadOnly Property TotalQuantity As Integer
        Get
            Return mRealizedQuantity + mUnrealizedQuantity
        End Get
    End Property
    ''' <summary>
    ''' Uses the combined sums, not an average of the two percentages. Realized 1000 with a return
    ''' of 100 and unrealized 3000 with a return of -60 give 40 / 4000 * 100 = 1.0.
    ''' </summary>
    Public ReadOnly Property TotalReturnPct As Double
        Get
            Dim tInvestment As Double = TotalInvestment
            Return If(tInvestment = 0, 0, TotalReturn / tInvestment * 100)
        End Get
    End Property
End Class
