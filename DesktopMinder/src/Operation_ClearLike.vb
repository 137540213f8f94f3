''' <summary>
''' Makes a picked color see-through: every pixel near that color turns transparent.
''' </summary>
<Applies(GetType(Thing_Color), Order:=40)>
Public NotInheritable Class Operation_ClearLike
    Inherits Operation_Change

    ''' <summary>
    ''' The color that Aim picked. Anything other than a Thing_Color passed to Aim leaves the
    ''' earlier value here, so Changed and Summary keep using it.
    ''' </summary>
    Private Target As Integer

    Public Overrides Function Fits(Subject As Thing_Base) As Boolean
        Return SeeThrough.Kept(Subject)
    End Function

    Public Overrides Function WhyNot(Subject As Thing_Base) As String
        Return SeeThrough.Why(Subject)
    End Function

    Public Sub New()
        ' Tolerance starts at 12 and stays within 0 to 100 percent. Changed turns it into a
        ' distance with Pixels.Reach.
        Settings.Add(Setting.Numbered("Tolerance", 12, 0, 100, "%", False))
    End Sub

    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Make See-Through"
        End Get
    End Property

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Made " & Pixels.Named(Target) & " see-through"
        End Get
    End Property

    Public Overrides Sub Aim(Subject As Thing_Base)
        ' TryCast returns Nothing for any other kind of subject, so Target is only replaced when a
        ' color is passed.
        Dim Color As Thing_Color = TryCast(Subject, Thing_Color)
        If Color IsNot Nothing Then Target = Color.Value
    End Sub

    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        ' The reach is worked out once, before the pass over the pixels, not once per pixel.
        Dim Reach As Integer = Pixels.Reach(Number("Tolerance"))
        Return PixelWork.Through(Picture, Region,
            Function(Was As Integer) As Integer
                ' A matching pixel keeps its RGB bytes and only loses alpha. For example,
                ' &HFF336699 And &HFFFFFF gives &H00336699. Pixels that don't match are returned
                ' unchanged.
                Return If(Pixels.Near(Was, Target, Reach), Was And &HFFFFFF, Was)
            End Function)
    End Function
End Class
