''' <summary>Whether an item on a desktop picture can keep the parts of
''' the background showing through it, which depends on what it is made
''' of, not on the item itself.</summary>
Friend NotInheritable Class SeeThrough
  Private Sub New()
  End Sub

  ''' <summary>The file name of the picture an item displays, the way the
  ''' catalog names it.</summary>
  Private Shared Function NameOf_(Part As Thing_OfPicture) As String
    ' For a butterfly editor only the extension is known, so "x" goes in front of it to give a
    ' name that the format checks can read.
    If Part.Editor.IsButterfly Then Return "x" & Part.Editor.Extension
    Return Part.Editor.Item.FullName
  End Function

  ''' <summary>True when the things can keep the parts of the background
  ''' showing through them, which only the pictures of a picture format
  ''' that supports transparency can.</summary>
  Public Shared Function Kept(Subject As Thing_Base) As Boolean
    Dim Part As Thing_OfPicture = TryCast(Subject, Thing_OfPicture)
    ' Things that are not pictures, and pictures with no item, count as keeping see-through
    ' parts, so nothing is flagged for them.
    If Part Is Nothing OrElse Part.Editor.Item Is Nothing Then Return True
    Return PictureFile.HoldsSeeThrough(NameOf_(Part))
  End Function

  ''' <summary>What is wrong when the things cannot keep the parts of the
  ''' background showing through them, in words that say what to do, or
  ''' nothing at all when they are not pictures.</summary>
  Public Shared Function Why(Subject As Thing_Base) As String
    Dim Part As Thing_OfPicture = TryCast(Subject, Thing_OfPicture)
    ' An empty string is returned in exactly the cases where Kept returns True without checking
    ' a format.
    If Part Is Nothing OrElse Part.Editor.Item Is Nothing Then Return ""
    Dim Kind = FenreVel.PictureConvert.KindOf(NameOf_(Part))
    ' A kind the converter does not recognise gets the general wording "This kind of file".
    Return If(Kind Is Nothing, "This kind of", "A " & Kind.Caption) &
      " file cannot keep see-through parts. Convert it to PNG first."
  End Function

End Class
