''' <summary>
''' One file or folder moving from Source to Target.
''' </summary>
Public NotInheritable Class BulkMove
    Public ReadOnly Source, Target As String
    Public ReadOnly WithFile As Boolean
    Public Sub New(NewSource As String, NewTarget As String, Optional NewWithFile As Boolean = False)
        Source = NewSource
        Target = NewTarget
        WithFile = NewWithFile
    End Sub
    ''' <summary>
    ''' Swaps Source and Target and keeps WithFile, so the result undoes this move.
    ''' </summary>
    Public Function Back() As BulkMove
        Return New BulkMove(Target, Source, WithFile)
    End Function
End Class

''' <summary>
''' One selected file.
''' </summary>
Public NotInheritable Class BulkEntry
    Public Source As String
    Public Item As BulkItem
    Public Suffix As String = ""
    Public Project As String = ""
End Class

''' <summary>
''' Everything one pass of the rename tool is working from.
''' </summary>
Public NotInheritable Class BulkJob
    Public Rules As BulkRules
    Public ReadOnly Entries As New List(Of BulkEntry)
    Public Plan As BulkPlan
    Public ReadOnly Skipped As New List(Of String)
    Public ReadOnly Moves As New List(Of BulkMove)
    Public Problem As String = ""
    ''' <summary>
    ''' How many files would actually change their name.
    ''' </summary>
    Public ReadOnly Property Changing As Integer
        Get
            ' With no plan yet, this counts zero rather than letting TargetOf fail.
            Return Entries.Where(Function(E) Plan IsNot Nothing AndAlso TargetOf(E) <> E.Source).Count
        End Get
    End Property
    ''' <summary>
    ''' Where one file ends up.
    ''' </summary>
    Public Function TargetOf(One As BulkEntry) As String
        ' Plan.Changes is matched to Entries by position, so the two lists must stay in the same
        ' order and length.
        Dim Change = Plan.Changes(Entries.IndexOf(One))
        If Not Change.Changes Then Return One.Source
        ' The new name goes in the item's own parent folder, with the entry's Suffix added after
        ' it.
        Return BulkRenamer.Join(One.Item.Parent, Change.NewName & One.Suffix)
    End Function
End Class

''' <summary>
''' How the tool's pass ended.
''' </summary>
Public NotInheritable Class BulkOutcome
    Public Enum Ended
        Done
        NothingToChange
        Refused
        Failed
        Busy
    End Enum
    Public Result As Ended
    Public Said As String = ""
    Public ReadOnly Done As New List(Of BulkMove)
End Class

''' <summary>
''' What is done with the name as a whole (2).
''' </summary>
Public Enum BulkNameMode
    Keep
    Remove
    Fixed
    Reverse
End Enum

''' <summary>
''' How the letters of the name (4), or of a number (10), are written.
''' </summary>
Public Enum BulkCaseMode
    Same
    Lower
    Upper
    Title
    Sentence
End Enum

''' <summary>
''' Which side of the crop text is taken away (5); the text itself stays.
''' </summary>
Public Enum BulkCrop
    None
    Before
    After
End Enum

''' <summary>
''' What is done with the dots at the head of the name (5).
''' </summary>
Public Enum BulkLeadDots
    None
    Remove
End Enum

''' <summary>
''' Which characters are moved or copied (6).
''' </summary>
Public Enum BulkMovePart
    None
    CopyFirst
    CopyLast
    MoveFirst
    MoveLast
End Enum

''' <summary>
''' Where the moved or copied characters go (6).
''' </summary>
Public Enum BulkMoveTo
    None
    Start
    [End]
    Position
End Enum

''' <summary>
''' Where the date goes (8).
''' </summary>
Public Enum BulkPlace
    None
    Prefix
    Suffix
    Insert
End Enum

''' <summary>
''' Which date of the item is put in its name (8).
''' </summary>
Public Enum BulkDateType
    Created
    Modified
    Accessed
    Today
End Enum

''' <summary>
''' In which order the parts of the date (and time) are written (8).
''' </summary>
Public Enum BulkDateFormat
    DMY
    MDY
    YMD
    DMYHMS
    MDYHMS
    YMDHMS
    Custom
End Enum

''' <summary>
''' Where the folder's name goes (9).
''' </summary>
Public Enum BulkFolderPlace
    None
    Prefix
    Suffix
End Enum

''' <summary>
''' Where the number goes (10): before the name, in it, after it, or at the very end,
''' after the extension.
''' </summary>
Public Enum BulkNumberPlace
    None
    Prefix
    Insert
    Suffix
    [End]
End Enum

''' <summary>
''' The kind of number (10).
''' </summary>
Public Enum BulkBase
    [Decimal]
    Binary
    Octal
    Hexadecimal
    Alpha26
    Alpha52
End Enum

''' <summary>
''' What is done with the extension (11).
''' </summary>
Public Enum BulkExtensionMode
    Same
    Lower
    Upper
    Title
    Remove
    Fixed
    Extra
End Enum
