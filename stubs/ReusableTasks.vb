' Stand-in for ReusableTasks (the package is not served here): the awaitable ReusableTask and
' ReusableTask(Of T) that MonoTorrent's tracker manager hands back. Each one carries an ordinary
' Task, so awaiting it, with or without ConfigureAwait, waits for that task.
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks

Namespace ReusableTasks

    Public Structure ReusableTask

        Private ReadOnly Work As Task

        Public Sub New(Work As Task)
            Me.Work = Work
        End Sub

        ''' <summary>A task that is already over.</summary>
        Public Shared ReadOnly Property CompletedTask As ReusableTask
            Get
                Return New ReusableTask(Task.CompletedTask)
            End Get
        End Property

        Private ReadOnly Property Carried As Task
            Get
                ' The default value of the structure stands for a task already over.
                Return If(Work, Task.CompletedTask)
            End Get
        End Property

        Public Function GetAwaiter() As TaskAwaiter
            Return Carried.GetAwaiter()
        End Function

        Public Function ConfigureAwait(ContinueOnCapturedContext As Boolean) As ConfiguredTaskAwaitable
            Return Carried.ConfigureAwait(ContinueOnCapturedContext)
        End Function

    End Structure

    Public Structure ReusableTask(Of T)

        Private ReadOnly Work As Task(Of T)

        Public Sub New(Work As Task(Of T))
            Me.Work = Work
        End Sub

        Private ReadOnly Property Carried As Task(Of T)
            Get
                Return If(Work, Task.FromResult(Of T)(Nothing))
            End Get
        End Property

        Public Function GetAwaiter() As TaskAwaiter(Of T)
            Return Carried.GetAwaiter()
        End Function

        Public Function ConfigureAwait(ContinueOnCapturedContext As Boolean) As ConfiguredTaskAwaitable(Of T)
            Return Carried.ConfigureAwait(ContinueOnCapturedContext)
        End Function

    End Structure

End Namespace
