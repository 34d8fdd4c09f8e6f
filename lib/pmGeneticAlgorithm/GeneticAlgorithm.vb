Namespace pmGeneticAlgorithm

 ''' <summary>
 ''' Steady-state genetic search over parameters that each run from a minimum to a maximum by a
 ''' step. A solution holds one value per parameter, always min + k * step and never above max.
 ''' Each round breeds two children (binary tournament selection, uniform crossover, mutation of a
 ''' value to a random one of its grid at the given rate); once their fitness is known they join the
 ''' population, which then drops its worst members to keep its size. Children already tried are
 ''' not bred again.
 ''' </summary>
 Public Class GeneticAlgorithm

  Private Class Member
   Public Genes As Integer()
   Public Fitness As Double
  End Class

  Private mMin As Double()
  Private mStep As Double()
  Private mMax As Double()
  Private mLast As Integer()          ' highest grid index of each parameter
  Private mGridSize As Double         ' number of distinct solutions
  Private mMinimize As Boolean
  Private mMutationRate As Double
  Private mRandom As Random
  Private mPop As New List(Of Member)  ' ranked best first
  Private mSize As Integer
  Private mTried As New HashSet(Of String)
  Private mRounds As Integer

  ''' <param name="minimize">True when a smaller fitness is better</param>
  ''' <param name="mutationRate">chance that a child's value is replaced by a random one (0.05 = 5 %)</param>
  ''' <param name="seed">seed of the random numbers, so the same fitnesses give the same search</param>
  Public Sub New(maxValues As Double(), minValues As Double(), stepValues As Double(), minimize As Boolean, mutationRate As Double, seed As Integer)
   mMax = maxValues
   mMin = minValues
   mStep = stepValues
   mMinimize = minimize
   mMutationRate = mutationRate
   mRandom = New Random(seed)
   ReDim mLast(mMin.Length - 1)
   For i As Integer = 0 To mMin.Length - 1
    If mStep(i) > 0 Then mLast(i) = CInt(Math.Floor((mMax(i) - mMin(i)) / mStep(i) + 0.000000001))
   Next
   mGridSize = mLast.Aggregate(1.0, Function(a, l) a * (l + 1))
  End Sub

  Public ReadOnly Property TotalRounds As Integer
   Get
    Return mRounds
   End Get
  End Property

  Public ReadOnly Property PopulationSize As Integer
   Get
    Return mPop.Count
   End Get
  End Property

  Public ReadOnly Property BestFitness As Double
   Get
    Return mPop(0).Fitness
   End Get
  End Property

  ''' <summary>The k-th best solution, k = 0 for the best.</summary>
  Public Function KthBestSolution(k As Integer) As Double()
   Return ToValues(mPop(k).Genes)
  End Function

  ''' <summary>count random solutions, all different while the grid has room.</summary>
  Public Function CreatePop(count As Integer) As Double()()
   Dim pop(count - 1)() As Double
   Dim seen As New HashSet(Of String)
   For n As Integer = 0 To count - 1
    Dim g As Integer() = RandomGenes()
    While Not seen.Add(Key(g)) AndAlso seen.Count < mGridSize
     g = RandomGenes()
    End While
    pop(n) = ToValues(g)
   Next
   Return pop
  End Function

  Private Function RandomGenes() As Integer()
   Dim g(mLast.Length - 1) As Integer
   For i As Integer = 0 To g.Length - 1
    g(i) = mRandom.Next(mLast(i) + 1)
   Next
   Return g
  End Function

  ''' <summary>The first population with the fitness measured for each; its size is kept from now on.</summary>
  Public Sub SetInitialPop(pop As Double()(), fitness As Double())
   mPop.Clear()
   For n As Integer = 0 To pop.Length - 1
    Add(pop(n), fitness(n))
   Next
   mSize = mPop.Count
   Rank()
  End Sub

  ''' <summary>
  ''' Two new children, or Nothing when maxTries breedings gave no two untried ones (or every
  ''' point of the grid has been tried).
  ''' </summary>
  Public Function GetNextTwoSolutions(maxTries As Integer) As Double()()
   Dim found As New List(Of Integer())
   Dim tries As Integer = 0
   While found.Count < 2 AndAlso tries < maxTries AndAlso mTried.Count + found.Count < mGridSize
    tries += 1
    Dim a As Integer() = Tournament().Genes, b As Integer() = Tournament().Genes
    Dim c1(a.Length - 1) As Integer, c2(a.Length - 1) As Integer
    For i As Integer = 0 To a.Length - 1
     Dim swap As Boolean = mRandom.Next(2) = 0
     c1(i) = If(swap, b(i), a(i))
     c2(i) = If(swap, a(i), b(i))
     If mRandom.NextDouble() < mMutationRate Then c1(i) = mRandom.Next(mLast(i) + 1)
     If mRandom.NextDouble() < mMutationRate Then c2(i) = mRandom.Next(mLast(i) + 1)
    Next
    For Each c As Integer() In {c1, c2}
     If found.Count < 2 AndAlso Not mTried.Contains(Key(c)) AndAlso Not found.Any(Function(f) Key(f) = Key(c)) Then found.Add(c)
    Next
   End While
   If found.Count < 2 Then Return Nothing
   Return {ToValues(found(0)), ToValues(found(1))}
  End Function

  ''' <summary>Puts the two children with their fitness into the population (dropping the worst) and counts the round.</summary>
  Public Sub SetFitnessForForTwoSolutions(solutions As Double()(), fitness As Double())
   For n As Integer = 0 To solutions.Length - 1
    Add(solutions(n), fitness(n))
   Next
   Rank()
   If mPop.Count > mSize Then mPop.RemoveRange(mSize, mPop.Count - mSize)
   mRounds += 1
  End Sub

  Private Sub Add(values As Double(), fitness As Double)
   Dim g(values.Length - 1) As Integer
   For i As Integer = 0 To g.Length - 1
    If mStep(i) > 0 Then g(i) = CInt(Math.Round((values(i) - mMin(i)) / mStep(i)))
   Next
   mPop.Add(New Member With {.Genes = g, .Fitness = fitness})
   mTried.Add(Key(g))
  End Sub

  ''' <summary>Larger is better; NaN ranks last.</summary>
  Private Function Score(m As Member) As Double
   If Double.IsNaN(m.Fitness) Then Return Double.NegativeInfinity
   Return If(mMinimize, -m.Fitness, m.Fitness)
  End Function

  Private Sub Rank()
   ' A stable sort, so among equal fitnesses the earlier member stays ahead.
   mPop = mPop.OrderByDescending(AddressOf Score).ToList()
  End Sub

  Private Function Tournament() As Member
   Dim a As Member = mPop(mRandom.Next(mPop.Count)), b As Member = mPop(mRandom.Next(mPop.Count))
   Return If(Score(b) > Score(a), b, a)
  End Function

  Private Function ToValues(g As Integer()) As Double()
   Dim v(g.Length - 1) As Double
   For i As Integer = 0 To g.Length - 1
    v(i) = Math.Min(mMax(i), Math.Round(mMin(i) + g(i) * mStep(i), 10))
   Next
   Return v
  End Function

  Private Shared Function Key(g As Integer()) As String
   Return String.Join(",", g)
  End Function

 End Class

End Namespace
