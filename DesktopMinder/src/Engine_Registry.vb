Imports System.Reflection

''' <summary>
''' The engines the program has: one of each concrete <see cref="Engine_Base"/> class of
''' its own assembly, made once on first use, found by kind or by Key.
''' </summary>
Public NotInheritable Class Engine_Registry

    Private Shared ReadOnly All As New List(Of Engine_Base)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs on first use of the class, so every engine is there before any call is answered.
    ''' </summary>
    Shared Sub New()
        Dim Types() As Type
        Try
            Types = GetType(Engine_Base).Assembly.GetTypes()
        Catch Ex As ReflectionTypeLoadException
            ' Types that failed to load come back as Nothing; the rest are still made.
            Types = Ex.Types.Where(Function(T) T IsNot Nothing).ToArray()
        End Try
        ' Sorting by name makes the order of the engines independent of GetTypes order.
        For Each T As Type In Types.OrderBy(Function(X) X.Name)
            If T.IsAbstract OrElse Not GetType(Engine_Base).IsAssignableFrom(T) OrElse T.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
            Try
                All.Add(CType(Activator.CreateInstance(T), Engine_Base))
            Catch ex As Exception
                ' An engine that cannot be made is left out.
            End Try
        Next
    End Sub

    ''' <summary>The engines of one kind, in a new list.</summary>
    Public Shared Function Known(Of T As Engine_Base)() As List(Of T)
        Return All.OfType(Of T)().ToList()
    End Function

    ''' <summary>The engine whose Key this is, Nothing when there is none.</summary>
    Public Shared Function Named(Key As String) As Engine_Base
        If String.IsNullOrEmpty(Key) Then Return Nothing
        Return All.FirstOrDefault(Function(E) String.Equals(E.Key, Key, StringComparison.OrdinalIgnoreCase))
    End Function

End Class
