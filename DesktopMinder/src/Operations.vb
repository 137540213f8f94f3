Imports System.Reflection

''' <summary>Finds the <see cref="Operation"/>s worth showing for a
''' thing, from the classes marked <see cref="AppliesAttribute"/> wherever
''' they live. The kind of thing never names what can be done to it in
''' code; it just is what it is, and this class reads the answer from
''' the marks.</summary>
Public NotInheritable Class Operations

  ''' <summary>
  ''' One operation kind offered for one subject kind, at one place in the order.
  ''' </summary>
  Private Structure Claim
    Public Kind As Type
    Public Subject As Type
    Public Order As Integer
  End Structure

  Private Shared ReadOnly Known As New List(Of Claim)
  Private Shared ReadOnly Asked As New Object

  Private Sub New()
  End Sub

  ''' <summary>
  ''' Only the assembly that holds Operation is learned here. Operations in any other assembly
  ''' appear only after that assembly is passed to Learn.
  ''' </summary>
  Shared Sub New()
    Learn(GetType(Operation).Assembly)
  End Sub

  ''' <summary>Asks a person whether an operation should go ahead. It
  ''' stays <c>Nothing</c> until something sets it.</summary>
  Public Shared Property AnswerFor As Func(Of Operation, Boolean)

  ''' <summary>Teaches the list whatever operations an assembly carries
  ''' marks for.</summary>
  Public Shared Sub Learn(Where As Assembly)
    If Where Is Nothing Then Return
    Dim Types As Type()
    Try
      Types = Where.GetTypes()
    Catch Problem As ReflectionTypeLoadException
      ' When some types fail to load, the ones that did load are still learned.
      Types = Problem.Types.Where(Function(T) T IsNot Nothing).ToArray()
    Catch
      ' Any other failure learns nothing from the assembly.
      Return
    End Try

    Dim Base As Type = GetType(Operation)
    ' Known is shared, so every read and write of it happens under this lock.
    SyncLock Asked

      For Each Kind In Types
        ' For_ builds operations with Activator.CreateInstance, so a kind without a
        ' parameterless constructor could never be built and is skipped.
        If Kind.IsAbstract OrElse Not Base.IsAssignableFrom(Kind) Then Continue For
        If Kind.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For

        For Each Mark As AppliesAttribute In Kind.GetCustomAttributes(GetType(AppliesAttribute), False)
          If Mark.Subject Is Nothing Then Continue For
          ' Learning the same assembly twice replaces each claim rather than duplicating it, and
          ' the later Order wins.
          Known.RemoveAll(Function(C) C.Kind Is Kind AndAlso C.Subject Is Mark.Subject)
          Known.Add(New Claim With {.Kind = Kind, .Subject = Mark.Subject, .Order = Mark.Order})
        Next
      Next
    End SyncLock
  End Sub

  ''' <summary>A fresh <see cref="Operation"/> for each kind that applies
  ''' to the given thing, in the order they ask to appear, already
  ''' <see cref="Operation.Aim"/>ed at it. An empty list for nothing.</summary>
  Public Shared Function For_(Subject As Thing_Base) As List(Of Operation)
    Dim Found As New List(Of Operation)
    If Subject Is Nothing Then Return Found

    Dim Kind As Type = Subject.GetType()
    Dim Applicable As List(Of Claim)
    SyncLock Asked
      ' A mark also covers subclasses of its subject, so a mark for Thing_Base applies to every
      ' thing. The matching claims are copied under the lock, so operations are built outside
      ' it.
      Applicable = Known.Where(Function(C) C.Subject.IsAssignableFrom(Kind)).ToList()
    End SyncLock

    ' Claims with equal Order are sorted by class name, so the list comes out the same every
    ' time.
    For Each Claim In Applicable.OrderBy(Function(C) C.Order).ThenBy(Function(C) C.Kind.Name)
      Try
        Dim Operation As Operation = CType(Activator.CreateInstance(Claim.Kind), Operation)
        Operation.Aim(Subject)
        ' An operation that claims both a kind and its base appears once, at the lower Order,
        ' since that claim comes first.
        If Not Found.Any(Function(M) M.GetType() Is Claim.Kind) Then Found.Add(Operation)
      Catch
        ' An operation that will not take aim is simply not offered.
      End Try
    Next
    Return Found
  End Function

End Class
