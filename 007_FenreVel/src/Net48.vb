''' <summary>
''' What newer .NET holds and .NET Framework 4.8 (and Mono) does not, done the net48 way,
''' for FenreVel and the programs that use it.
''' </summary>
Public Module Net48

    ''' <summary>Compares objects by reference alone, as ReferenceEqualityComparer.Instance does.</summary>
    Public ReadOnly Property SameObjects As IEqualityComparer(Of Object) = New ByReference()

    Private NotInheritable Class ByReference
        Implements IEqualityComparer(Of Object)

        Public Shadows Function Equals(X As Object, Y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return X Is Y
        End Function

        Public Shadows Function GetHashCode(Item As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Item)
        End Function
    End Class

End Module
