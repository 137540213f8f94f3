''' <summary>The part Colors and Exposure share: their settings are
''' numbers read by name. Saying that once is what lets the many
''' ordinary adjustments each be a small class instead of one large one
''' holding every look there is.</summary>
Public MustInherit Class Operation_Adjusting : Inherits Operation_Change

  ''' <summary>True when the operation would change nothing as settings
  ''' stand.</summary>
  Public MustOverride ReadOnly Property IsNeutral As Boolean

  ''' <summary>Reads a setting's number by name; a flag reads as 1 or 0,
  ''' and a setting that is not there as 0.</summary>
  Public Function ValueOf(Name As String) As Double
    ' Names match ignoring case, and the first setting with the name wins.
    For Each Setting In Settings
      If String.Equals(Setting.Name, Name, StringComparison.OrdinalIgnoreCase) Then
        ' CDbl cannot read a colour setting, so call this only for numbers and flags.
        Return If(Setting.Kind = SettingKind.Flag, If(CBool(Setting.Value), 1.0, 0.0),
                  CDbl(Setting.Value))
      End If
    Next
    ' A misspelled name reads as 0 rather than failing.
    Return 0
  End Function

  ''' <summary>Writes a number back into the setting of the given name,
  ''' clamped to its range; a flag is on for any number but zero. False
  ''' when there is no such setting.</summary>
  Public Function Put(Name As String, Value As Double) As Boolean
    For Each Setting In Settings
      If String.Equals(Setting.Name, Name, StringComparison.OrdinalIgnoreCase) Then
        If Setting.Kind = SettingKind.Flag Then
          ' A flag keeps holding a Boolean, the type its Kind expects.
          Setting.Value = (Value <> 0)
        Else
          ' Put("Opacity", 150) stores 100, and Put("Opacity", -5) stores 0.
          Setting.Value = Math.Max(Setting.Minimum, Math.Min(Setting.Maximum, Value))
        End If
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>Formats a number with a sign, as a listed line reads best
  ''' ("+4", "-30").</summary>
  Protected Shared Function Signed(Value As Double, Digits As Integer) As String
    ' With Digits = 1, 1.5 gives "+1.5".
    Dim Text As String = Value.ToString("0." & New String("0"c, Digits),
      System.Globalization.CultureInfo.InvariantCulture)
    ' With no digits the format is "0.", so a rounded whole number is used instead. Math.Round
    ' takes halves to even, so 2.5 shows as "+2".
    If Digits = 0 Then Text = Math.Round(Value).ToString(System.Globalization.CultureInfo.InvariantCulture)
    ' Zero gets no sign, and a negative keeps its own minus.
    Return If(Value > 0, "+" & Text, Text)
  End Function

  ''' <summary>Joins a leading phrase with the parts that are not at
  ''' their neutral value, and adds the opacity and blend mode &#x2014; but
  ''' only when they are not the full, ordinary way, so a plain adjustment
  ''' reads simply.</summary>
  Protected Shared Function Described(Lead As String, Parts As List(Of String),
    Opacity As Double, Mode As Integer) As String

    ' Opacity 100 with mode 0 adds nothing. Opacity 50 with mode 0 adds "50%". Mode 0 is never
    ' named, and a mode outside BlendNames is left unnamed.
    If Opacity < 100 OrElse Mode <> 0 Then
      Dim How As String = Math.Round(Opacity).ToString(System.Globalization.CultureInfo.InvariantCulture) & "%"
      If Mode > 0 AndAlso Mode < PictureAdjust.BlendNames.Length Then How &= " " & PictureAdjust.BlendNames(Mode)
      Parts.Add(How)
    End If

    If Parts.Count = 0 Then Return Lead
    ' Four parts are all shown. Six parts keep the first three and then "3 more". The opacity
    ' part is added last, so it is the first to be folded into the count.
    If Parts.Count > 4 Then
      Dim Rest As Integer = Parts.Count - 3
      Parts.RemoveRange(3, Rest)
      Parts.Add(Rest & " more")
    End If
    Return Lead & " (" & String.Join(", ", Parts) & ")"
  End Function

  ''' <summary>Add the blending settings every adjustment carries.</summary>
  Protected Sub AskBlending()
    ' Subclasses read these back by the names "Opacity" and "Mode", so the names must stay as
    ' they are.
    Settings.Add(Setting.Numbered("Opacity", 100, 0, 100, "%"))
    ' Mode indexes BlendNames, and 0 is the ordinary blend.
    Settings.Add(Setting.Numbered("Mode", 0, 0, PictureAdjust.BlendNames.Length - 1))
  End Sub

End Class
