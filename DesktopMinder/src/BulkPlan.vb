Option Strict On

''' <summary>
'''     What each thing becomes, before any of it is actually renamed,
'''     set out first so that the person who asked may look on it, and
'''     what stands in the way.
''' </summary>
Public NotInheritable Class BulkPlan

    ''' <summary>
    '''     What every thing becomes, or that it is not changed.
    ''' </summary>
    Public ReadOnly Changes As New List(Of BulkChange)

    ''' <summary>
    '''     What stands in the way of the plan.
    ''' </summary>
    Public ReadOnly Problems As New List(Of String)

    ''' <summary>
    '''     The first problem, or empty when there is none.
    ''' </summary>
    Public ReadOnly Property FirstProblem As String
        Get
            ' Problems keep the order they were added in, so this is the earliest found.
            If Problems.Count <> 0 Then Return Problems(0)
            Return ""
        End Get
    End Property

    ''' <summary>
    '''     How many of the things come to a new name.
    ''' </summary>
    Public ReadOnly Property ChangedCount As Integer
        Get
            ' An item that was considered but ends with the same name is neither changed nor
            ' left out.
            Return Changes.Where(Function(C) C.Changes).Count
        End Get
    End Property

    ''' <summary>
    '''     How many of the things the rules were not applied to.
    ''' </summary>
    Public ReadOnly Property LeftOut As Integer
        Get
            ' Counts only Considered = False, whatever NewName holds.
            Return Changes.Where(Function(C) Not C.Considered).Count
        End Get
    End Property

End Class
