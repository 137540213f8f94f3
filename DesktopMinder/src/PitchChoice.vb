''' <summary>How much higher or lower a clip is to sound, in semitones and cents (a cent is a
''' hundredth of a semitone), and whether a voice in it keeps its character.</summary>
Public NotInheritable Class PitchChoice

    Public Property Semitones As Integer
    Public Property Cents As Integer
    ''' <summary>Keeps the formants, so a voice moved up still sounds like the same person.</summary>
    Public Property KeepVoice As Boolean = True

    ''' <summary>The whole shift in semitones, up above 0 and down below it: 2 semitones and
    ''' -30 cents is 1.7.</summary>
    Public ReadOnly Property Amount As Double
        Get
            Return Semitones + Cents / 100.0
        End Get
    End Property

    ''' <summary>The shift in words, such as "1 semitone and 70 cents higher".</summary>
    Public Function Said() As String
        Dim Size As Double = Math.Abs(Amount)
        ' The amount is told in whole cents, so 1.7 reads as 1 semitone and 70 cents.
        Dim AllCents As Integer = CInt(Math.Round(Size * 100))
        Dim Whole As Integer = AllCents \ 100, Rest As Integer = AllCents Mod 100
        Dim Parts As New List(Of String)
        If Whole > 0 Then Parts.Add(Whole & If(Whole = 1, " semitone", " semitones"))
        If Rest > 0 Then Parts.Add(Rest & If(Rest = 1, " cent", " cents"))
        If Parts.Count = 0 Then Return "as it was"
        Return String.Join(" and ", Parts) & If(Amount > 0, " higher", " lower")
    End Function

End Class
