''' <summary>One named, controllable part of an <see cref="Operation"/>.
''' The operation presents these to the user through whatever dialog it
''' chooses &#x2014; the dialog contains no per-operation knowledge. A
''' setting declares what it IS, not where it goes in a window, so any
''' layout can show it without the operation knowing about the form.</summary>
Public NotInheritable Class Setting

  ''' <summary>The setting's name, shown to the user on its line.</summary>
  Public ReadOnly Property Name As String
  ''' <summary>What kind of thing this is.</summary>
  Public ReadOnly Property Kind As SettingKind
  ''' <summary>The lowest a numbered setting may go (ignored for other kinds).</summary>
  Public ReadOnly Property Minimum As Double
  ''' <summary>The highest a numbered setting may go (ignored for other kinds).</summary>
  Public ReadOnly Property Maximum As Double
  ''' <summary>An optional unit such as "%" (empty for others).</summary>
  Public ReadOnly Property Unit As String = ""
  ''' <summary>True for a size given in the app's units.</summary>
  Public ReadOnly Property IsLength As Boolean

  ''' <summary>The current value. A number, a <see cref="System.Drawing.Color"/>,
  ''' or a <see cref="Boolean"/>, depending on <see cref="Kind"/>. Set in
  ''' place by whoever shows the setting; the shell stores what it is given.</summary>
  Public Property Value As Object

  ''' <summary>
  ''' Only the three shared factories and Copy build a setting, so Value starts as the type its
  ''' Kind expects: a Double, a Color or a Boolean.
  ''' </summary>
  Private Sub New(Name As String, Kind As SettingKind, Value As Object,
    Minimum As Double, Maximum As Double, Unit As String, IsLength As Boolean)
    Me.Name = Name : Me.Kind = Kind : Me.Value = Value
    Me.Minimum = Minimum : Me.Maximum = Maximum
    ' A Nothing unit becomes an empty string, so a caller can append Unit without checking for
    ' Nothing.
    Me.Unit = If(Unit, "") : Me.IsLength = IsLength
  End Sub

  ''' <summary>Declares a number that may take any value from
  ''' <paramref name="Minimum"/> to <paramref name="Maximum"/>.</summary>
  Public Shared Function Numbered(Name As String, Value As Double,
    Minimum As Double, Maximum As Double, Optional Unit As String = "",
    Optional IsLength As Boolean = False) As Setting

    ' The starting value is clamped into the range, so Numbered("Gamma", 500, 10, 400) starts at
    ' 400. If Minimum exceeds Maximum, Minimum wins.
    Return New Setting(Name, SettingKind.Number, Math.Max(Minimum, Math.Min(Maximum, Value)),
      Minimum, Maximum, Unit, IsLength)
  End Function

  ''' <summary>Declares a colour.</summary>
  Public Shared Function Colored(Name As String, Value As System.Drawing.Color) As Setting
    Return New Setting(Name, SettingKind.Color, Value, 0, 0, "", False)
  End Function

  ''' <summary>Declares a plain on/off switch.</summary>
  Public Shared Function Flagged(Name As String, Value As Boolean) As Setting
    Return New Setting(Name, SettingKind.Flag, Value, 0, 0, "", False)
  End Function

  ''' <summary>A copy of the setting, so editing it does not change the
  ''' operation that declared it until it is actually kept.</summary>
  Public Function Copy() As Setting
    ' Setting the copy's Value later leaves the original's Value as it was, because each setting
    ' holds its own property.
    Return New Setting(Name, Kind, Value, Minimum, Maximum, Unit, IsLength)
  End Function

End Class
