''' <summary>
''' Hosts an optimization objective calculator loaded from an external assembly. The constructor
''' looks up the component record by ID, loads its DLL by path through reflection, creates the named
''' class as IpmCustomObjectiveVariable and initializes it. SetAnalysisInfo later re-initializes it
''' with analysis details. Callers read the Required flags, pass results in through the write-only
''' properties and then call CalculateObjective. Nested exception types report a missing DLL file or
''' a failed load, creation or cast.
''' </summary>
Public Class pcCustomObjective

    Private mComponent As pmStruct.pmData.ComponentInfo = New pmStruct.pmData.ComponentInfo
    ''' <summary>
    ''' Holds the loaded calculator; any failure to create it throws out of the constructor, so a
    ''' constructed object always has one.
    ''' </summary>
    Private rCalc As pmInterface.IpmCustomObjectiveVariable = Nothing

    Private mName As String = ""
    Private mDescription As String = ""

    Private mInternalExecutionID As Integer = 0
    Private mInternalAnalysisID As Integer = 0
    Private mPortfolioName As String = ""
    Private mAnalysisName As String = ""

    Public Sub New(ByVal componentID As Integer, ByVal executionID As Integer)
        ' InitializeDLL runs before the execution ID is stored, so the first Initialize call
        ' receives 0 and empty names; the real values reach the calculator through
        ' SetAnalysisInfo.
        InitializeDLL(componentID)
        mInternalExecutionID = executionID
    End Sub

    Private Sub InitializeDLL(ByVal componentID As Integer)
        Dim theStrategy As New pmDataSetProviders.dspStrategy
        mComponent = theStrategy.ComponentByID(componentID)

        ' A ComponentID of 0 means the lookup found no component.
        If mComponent.ComponentID = 0 Then
            Throw New Exception("Optimization Objective Function Component not found")
        End If

        Dim fio As New IO.FileInfo(mComponent.DLLName)

        ' Checked before loading so that a missing file raises DLLNameNotFoundException instead of
        ' the general invalid-DLL error.
        If Not fio.Exists Then
            'Throw pmException if DLL file doesn't exist 
            Throw New DLLNameNotFoundException(mComponent.DLLName)
        End If

        Dim strategyAssembly As System.Reflection.Assembly = Nothing

        Try
            strategyAssembly = System.Reflection.Assembly.LoadFrom(mComponent.DLLName)
            ' If the class is absent, CreateInstance returns Nothing and the Initialize call then
            ' fails; a class lacking the interface fails the cast, and both cases land in the
            ' Catch below.
            rCalc = CType(strategyAssembly.CreateInstance(mComponent.DLLClass), pmInterface.IpmCustomObjectiveVariable)
            rCalc.Initialize(mInternalExecutionID, mInternalAnalysisID, mPortfolioName, mAnalysisName)
            mName = rCalc.Name
            mDescription = rCalc.Description

        Catch ex As System.Exception
            rCalc = Nothing

            ' Any failure in the Try, including one thrown by the calculator's own Initialize, is
            ' reported as DLLNameInvalidException without the original exception attached.
            Throw New DLLNameInvalidException(mComponent.DLLName) 'Or can throw invalid interface
        End Try

    End Sub

    Public Sub SetAnalysisInfo(ByVal analysisID As Integer, ByVal portfolioName As String, ByVal analysisName As String)
        mInternalAnalysisID = analysisID
        mPortfolioName = portfolioName
        mAnalysisName = analysisName

        ' The details are stored first, so they are kept even when no calculator exists, and then
        ' the calculator is re-initialized with them.
        If Not rCalc Is Nothing Then rCalc.Initialize(mInternalExecutionID, mInternalAnalysisID, mPortfolioName, mAnalysisName)
    End Sub

    Public ReadOnly Property TradeResultsRequired() As Boolean
        Get
            ' Each flag tells which result set the calculator expects to receive through the
            ' matching write-only property below.
            Return rCalc.TradeResultsRequired
        End Get
    End Property

    Public ReadOnly Property PeriodicResultsRequired() As Boolean
        Get
            Return rCalc.PeriodicResultsRequired
        End Get
    End Property

    Public ReadOnly Property DailyReturnsRequired() As Boolean
        Get
            Return rCalc.DailyReturnsRequired
        End Get
    End Property

    Public ReadOnly Property WeeklyReturnsRequired() As Boolean
        Get
            Return rCalc.WeeklyReturnsRequired
        End Get
    End Property

    Public ReadOnly Property MonthlyReturnsRequired() As Boolean
        Get
            Return rCalc.MonthlyReturnsRequired
        End Get
    End Property

    Public ReadOnly Property AnnualReturnsRequired() As Boolean
        Get
            Return rCalc.AnnualReturnsRequired
        End Get
    End Property

    Public WriteOnly Property TradeResults() As pmInterface.pmExData.exTradeResultRecord
        Set(ByVal Value As pmInterface.pmExData.exTradeResultRecord)
            rCalc.SetTradeResults = Value
        End Set
    End Property

    Public WriteOnly Property PeriodicResults() As pmInterface.pmExData.exPeriodResult
        Set(ByVal Value As pmInterface.pmExData.exPeriodResult)
            rCalc.SetPeriodicResults = Value
        End Set
    End Property

    Public WriteOnly Property DailyReturns() As pmInterface.pmExData.exPeriodReturn()
        Set(ByVal Value() As pmInterface.pmExData.exPeriodReturn)
            rCalc.SetDailyReturns = Value
        End Set
    End Property

    Public WriteOnly Property WeeklyReturns() As pmInterface.pmExData.exPeriodReturn()
        Set(ByVal Value() As pmInterface.pmExData.exPeriodReturn)
            rCalc.SetWeeklyReturns = Value
        End Set
    End Property

    Public WriteOnly Property MonthlyReturns() As pmInterface.pmExData.exPeriodReturn()
        Set(ByVal Value() As pmInterface.pmExData.exPeriodReturn)
            rCalc.SetMonthlyReturns = Value
        End Set
    End Property

    Public WriteOnly Property AnnualReturns() As pmInterface.pmExData.exPeriodReturn()
        Set(ByVal Value() As pmInterface.pmExData.exPeriodReturn)
            rCalc.SetAnnualReturns = Value
        End Set
    End Property

    Public ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return mDescription
        End Get
    End Property

    Public Function CalculateObjective() As Double
        ' Returns whatever the calculator computes from the results passed in so far.
        Return rCalc.CalcObjective()
    End Function

    <Serializable()>
    Public Class DLLNameNotFoundException
        Inherits System.Exception
        ''' <summary>
        ''' The parameterless constructor leaves this Nothing, which String.Format renders as empty
        ''' text in the message.
        ''' </summary>
        Private dllFileName As String

        Public Sub New()

        End Sub

        Public Sub New(ByVal dllName As String)
            dllFileName = dllName
        End Sub

        Public Overrides ReadOnly Property Message As String

            Get
                ' Builds the text from a resource template with the DLL path as its only argument,
                ' replacing the base exception text.
                Return String.Format(pmResources.Properties.Resources.ERROR_PORTFOLIO_STOP_STRATEGY_DOES_NOT_EXIST, dllFileName)
            End Get
        End Property

    End Class

    <Serializable()>
    Public Class DLLNameInvalidException
        Inherits System.Exception
        Private dllFileName As String

        Public Sub New()
            dllFileName = String.Empty
        End Sub

        Public Sub New(ByVal dllName As String)
            dllFileName = dllName
        End Sub

        Public Overrides ReadOnly Property Message As String
            Get
                Return String.Format(pmResources.Properties.Resources.ERROR_OPTIMIZATION_OBJECTIVE_FUNCTION_INTERFACE, dllFileName)
            End Get
        End Property

    End Class

End Class
