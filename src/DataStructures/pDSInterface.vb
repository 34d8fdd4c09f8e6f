Namespace DataStructures
    ''' <summary>
    ''' As a Structure, assigning it copies every field; the string fields are Nothing, not empty,
    ''' until set.
    ''' </summary>
    Public Structure SymbolInfoRec
        Public iSystemGroupID As Integer
        Public iInstrumentID As Integer
        Public sSymbol As String
        Public sBaseCurrency As String
        Public iCategoryID As Integer
        Public iPriceSourceID As Integer
    End Structure

    ''' <summary>Contains the paramaters which must be supplied to TradingWizard for a new Genetic Optimisation</summary>
    Public Structure pcGeneticOptParams
        ''' <summary>
        ''' Dim members of a Structure are Public, so callers can set every field directly; unset
        ''' Integers are 0.
        ''' </summary>
        Dim InitSize As Integer
        ''' <summary>The size of the optimising population</summary>
        Dim OptSize As Integer
        ''' <summary>The maximum number of genetic cycles before termination</summary>
        Dim MaxRuns As Integer
        ''' <summary>The name of the objective to be optimised</summary>
        Dim Objective As String
        Dim CustomObjective As String
        Dim CustomerObjectiveID As Integer
    End Structure

    ''' <summary>Contains the paramaters which define a walk-forward optimisation</summary>
    Public Structure pcWalkForwardParams
        ''' <summary>The duration in bars of the backtest period</summary>
        Dim BacktestPeriod As Integer
        ''' <summary>The time the strategy is allowed to trade before re-optimisation</summary>
        Dim TradePeriod As Integer
        ''' <summary>The objective for the backtest</summary>
        Dim Objective As String
        ''' <summary>
        ''' Unset, this is Nothing and CustomerObjectiveID is 0.
        ''' </summary>
        Dim CustomObjective As String
        Dim CustomerObjectiveID As Integer
    End Structure
End Namespace
