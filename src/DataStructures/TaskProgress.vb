' Tracks a task's progress as an integer percentage. A task with no sub-tasks takes it from where
' its current value sits between its min and max. Once sub-tasks are attached, its own current
' value is ignored and the percentage is the weighted sum of theirs. Sub-tasks are held by name,
' so a tree can be built with AddSubTask and searched depth-first with GetSubTask. StepCurrent and
' the MyMin/MyMax setters clamp the current value into range, while the Current setter stores any
' value as given.
Imports System.Runtime.InteropServices

Namespace DataStructures
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' A class that manages hierarchical progress updates during a task.
    ''' 
    ''' A task is composed of one or more sub-tasks.  This class allows
    ''' defining a task that consists of other sub-tasks. The overall progress of the
    ''' task is the combined progress of all the sub-tasks,
    ''' with each sub-task weighted according to the specification of each.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class TaskProgress

        Private mMin As Integer
        Private mMax As Integer
        Private myName As String
        Private myCurrent As Integer
        ''' <summary>
        ''' Read only by a parent's GetProgress and CombinedSubtaskWeight; a task's own weight has
        ''' no effect on its own percentage.
        ''' </summary>
        Private myWeight As Single
        ''' <summary>
        ''' Keyed by each sub-task's Name, so two sub-tasks with the same name cannot sit under one
        ''' parent.
        ''' </summary>
        Private mySubTasks As Dictionary(Of String, TaskProgress)

        Public Sub New(ByVal theName As String, _
                       ByVal theWeight As Single)
            ' Set through the properties rather than the fields; with myCurrent still 0, neither
            ' setter's clamp changes anything, giving a 0..100 range starting at 0.
            MyMin = 0 : MyMax = 100
            myCurrent = MyMin
            myName = theName
            myWeight = theWeight
            mySubTasks = New Dictionary(Of String, TaskProgress)
        End Sub

        Public Sub New(ByVal theName As String, _
                       ByVal theMinValue As Integer, _
                       ByVal theMaxValue As Integer, _
                       ByVal theWeight As Single)
            mMin = theMinValue
            mMax = theMaxValue
            myName = theName
            myWeight = theWeight
            myCurrent = theMinValue
            mySubTasks = New Dictionary(Of String, TaskProgress)
        End Sub

        Public Function GetProgress() As Integer
            Dim total As Double = 0

            If mySubTasks.Count = 0 Then
                ' Leaf case: the fraction of the range covered, e.g. min 10, max 50, current 30
                ' gives 20/40 = 0.5, returned as 50. A zero-width range yields 0 instead of
                ' dividing by zero, and a Current set outside the range gives a result below 0 or
                ' above 100.
                total = If(MyMax - MyMin = 0, 0, CDbl(myCurrent - MyMin) / CDbl(MyMax - MyMin))
            Else
                For Each taskprg As TaskProgress In mySubTasks.Values
                    ' Each child's percentage is turned back into a fraction and scaled by its
                    ' weight: children of weight 0.25 at 100 and 0.75 at 40 give 0.25 + 0.30 =
                    ' 0.55, returned as 55. The parent reaches 100 only if the weights sum to 1.
                    total += (taskprg.GetProgress * 0.01) * taskprg.Weight
                Next taskprg
            End If

            ' Math.Round uses round-half-to-even by default, so a fraction of 0.125 becomes 12.5
            ' and then 12.
            Return Convert.ToInt32(Math.Round(total * 100))
        End Function

        Public Property Current() As Integer
            Get
                Return myCurrent
            End Get
            Set(ByVal Value As Integer)
                myCurrent = Value
            End Set
        End Property

        Public Function StepCurrent(Optional ByVal theStep As Integer = 1) As Integer
            ' The step may be negative. The result is clamped to [MyMin, MyMax], e.g. min 0, max
            ' 100, current 95, step 10 gives 100, and step -200 gives 0.
            If myCurrent + theStep >= MyMax Then
                myCurrent = MyMax
            ElseIf myCurrent + theStep < MyMin Then
                myCurrent = MyMin
            Else
                myCurrent += theStep
            End If

            Return myCurrent
        End Function

        Public Sub AddSubTask(ByVal theTask As TaskProgress)
            If Not IsNothing(theTask) Then
                ' Dictionary.Add throws on a duplicate name; a Nothing task is ignored.
                mySubTasks.Add(theTask.Name, theTask)
            End If
        End Sub

        Public Function GetSubTask(ByVal theName As String) As TaskProgress
            ' Direct children are checked first, then each child's subtree in dictionary
            ' enumeration order; the first match wins, and Nothing means no match anywhere below.
            If mySubTasks.ContainsKey(theName) Then
                Return mySubTasks.Item(theName)
            Else
                For Each tp As TaskProgress In mySubTasks.Values
                    Dim t As TaskProgress = tp.GetSubTask(theName)
                    If Not IsNothing(t) Then
                        Return t
                    End If
                Next tp

                Return Nothing
            End If
        End Function

        Public ReadOnly Property Name() As String
            Get
                Return myName
            End Get
        End Property

        Public Property MyMax() As Integer
            Get
                Return mMax
            End Get
            Set(ByVal Value As Integer)
                ' Lowering the max below the current value pulls current down to it. Min and max
                ' are not checked against each other.
                mMax = Value
                If myCurrent >= mMax Then
                    myCurrent = MyMax
                End If
            End Set
        End Property

        Public Property MyMin() As Integer
            Get
                Return mMin
            End Get
            Set(ByVal Value As Integer)
                mMin = Value
                ' Mirrors the max setter: raising the min above current lifts current up to it.
                If myCurrent <= mMin Then
                    myCurrent = mMin
                End If
            End Set
        End Property

        Public Property Weight() As Single
            Get
                Return myWeight
            End Get
            Set(ByVal Value As Single)
                myWeight = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the combined weight of all the subtasks
        ''' </summary>
        Public ReadOnly Property CombinedSubtaskWeight() As Single
            Get
                Dim result As Single = 0
                For Each taskP As TaskProgress In mySubTasks.Values
                    result += taskP.Weight
                Next

                ' Rounded to two places so float sums such as 0.1 + 0.2 + 0.7 compare cleanly
                ' against 1.
                Return Math.Round(CDbl(result), 2)
            End Get
        End Property
    End Class
End Namespace
