Option Strict On

''' <summary>
''' One planned renaming: the item with the name it is to take. The new name starts as the old
''' one, so an untouched item shows no change.
''' </summary>
Public NotInheritable Class BulkChange

    ''' <summary>
    '''     The thing planned on, as it starts named.
    ''' </summary>
    Public ReadOnly Item As BulkItem

    ''' <summary>
    '''     True when the rules were applied to it.
    ''' </summary>
    Public Considered As Boolean

    ''' <summary>
    '''     What it will be named.
    ''' </summary>
    Public NewName As String

    ''' <summary>
    '''     Why there can be no change; empty otherwise.
    ''' </summary>
    Public Problem As String = ""

    ''' <summary> The thing, when it is not changed. </summary>
    Public Sub New(NewItem As BulkItem)
        ' Considered starts False, so an item the rules never reach counts as left out, not
        ' changed.
        Item = NewItem
        NewName = NewItem.Name
    End Sub

    ''' <summary>
    '''     True when it comes out any different, a change of case
    '''     counting too.
    ''' </summary>
    Public ReadOnly Property Changes As Boolean
        Get
            ' Ordinal, so a.txt becoming A.txt counts as a change.
            Return Considered AndAlso
                Not String.Equals(NewName, Item.Name, StringComparison.Ordinal)
        End Get
    End Property

    ''' <summary>
    '''     Where the thing will be after the renaming.
    ''' </summary>
    Public ReadOnly Property NewPath As String
        Get
            Return BulkRenamer.Join(Item.Parent, NewName)
        End Get
    End Property

End Class
