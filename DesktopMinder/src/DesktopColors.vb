' Supplies six named colors for the desktop strips and tabs and for selection. Each one is either
' a user override, stored through Preferences as "RRGGBB" text, or a default taken from
' CaptionColors or SystemColors. Current checks a lazily built dictionary of overrides under a
' lock and otherwise falls back to DefaultOf. Change and Reset write the preference first, update
' the dictionary only if the write succeeds, and raise Changed. WindowActive chooses between the
' active and inactive border pair, and changes from CaptionColors are passed on as Changed.
Imports System.ComponentModel

Public NotInheritable Class DesktopColors

    Public Const ActiveDesktopBorderName As String = "ActiveDesktopBorder"

    Public Const ActiveDesktopBorderTextName As String = "ActiveDesktopBorderText"

    Public Const InactiveDesktopBorderName As String = "InactiveDesktopBorder"

    Public Const InactiveDesktopBorderTextName As String = "InactiveDesktopBorderText"

    Public Const SelectionName As String = "Selection"

    Public Const SelectionTextName As String = "SelectionText"

    ''' <summary>
    ''' This fixes the order of Names; Change and Reset reject any name not in it.
    ''' </summary>
    Private Shared ReadOnly All_ As New List(Of String) From {ActiveDesktopBorderName, ActiveDesktopBorderTextName, InactiveDesktopBorderName, InactiveDesktopBorderTextName, SelectionName, SelectionTextName}

    Private Shared _WindowActive As Boolean = True

    Private Sub New()
    End Sub

    Public Shared Property WindowActive As Boolean
        Get
            Return _WindowActive
        End Get
        Set(value As Boolean)
            ' Changed is raised only when the value really changes.
            If value = _WindowActive Then Return
            _WindowActive = value
            RaiseEvent Changed()
        End Set
    End Property

    Public Shared ReadOnly Property Selection As Color
        Get
            Return Current(SelectionName)
        End Get
    End Property

    Public Shared ReadOnly Property SelectionText As Color
        Get
            Return Current(SelectionTextName)
        End Get
    End Property

    Public Shared ReadOnly Property Border As Color
        Get
            ' Each read goes through Current, so overrides and the window state both apply at
            ' once.
            Return If(_WindowActive, ActiveDesktopBorder, InactiveDesktopBorder)
        End Get
    End Property

    Public Shared ReadOnly Property BorderText As Color
        Get
            Return If(_WindowActive, ActiveDesktopBorderText, InactiveDesktopBorderText)
        End Get
    End Property

    Public Shared ReadOnly Property InactiveDesktopBorder As Color
        Get
            Return Current(InactiveDesktopBorderName)
        End Get
    End Property

    Public Shared ReadOnly Property InactiveDesktopBorderText As Color
        Get
            Return Current(InactiveDesktopBorderTextName)
        End Get
    End Property

    ' ===== The list of what an overridable color is for =====

    Public Shared ReadOnly Property Names As IReadOnlyList(Of String)
        Get
            Return All_
        End Get
    End Property

    Public Shared Event Changed()

    ''' <summary>
    ''' Returns text describing each color for display, or "" for an unknown name.
    ''' </summary>
    Public Shared Function Meaning(Name As String) As String
        Select Case Name
            Case ActiveDesktopBorderName
                Return "The strips and tabs round the desktop that is showing"
            Case ActiveDesktopBorderTextName
                Return "Lettering on them"
            Case InactiveDesktopBorderName
                Return "The same, while another program has the focus"
            Case InactiveDesktopBorderTextName
                Return "Lettering on them"
            Case SelectionName
                Return "What is selected, in a list or among tiles"
            Case SelectionTextName
                Return "Lettering on it"
            Case Else
                Return ""
        End Select
    End Function

    Public Shared Function Current(Name As String) As Color
        Dim Mine As Color
        If TryChosen(Name, Mine) Then Return Mine
        Return DefaultOf(Name)
    End Function

    ''' <summary>
    ''' Text defaults are worked out from the current background, so overriding Selection also moves
    ''' the default of SelectionText to TextOn of the new color; an unknown name gives Color.Empty.
    ''' </summary>
    Public Shared Function DefaultOf(Name As String) As Color
        Select Case Name
            Case ActiveDesktopBorderName
                Return CaptionColors.Tab
            Case ActiveDesktopBorderTextName
                Return CaptionColors.TextOn(Current(ActiveDesktopBorderName))
            Case InactiveDesktopBorderName
                Return CaptionColors.InactiveTab
            Case InactiveDesktopBorderTextName
                Return CaptionColors.TextOn(Current(InactiveDesktopBorderName))
            Case SelectionName
                Return SystemColors.Highlight
            Case SelectionTextName
                Return CaptionColors.TextOn(Current(SelectionName))
            Case Else
                Return Color.Empty
        End Select
    End Function

    ''' <summary>
    ''' True whenever an override is stored, even if it equals the default.
    ''' </summary>
    Public Shared Function IsChanged(Name As String) As Boolean
        Dim Mine As Color
        Return TryChosen(Name, Mine)
    End Function

    Public Shared ReadOnly Property ActiveDesktopBorder As Color
        Get
            Return Current(ActiveDesktopBorderName)
        End Get
    End Property

    Public Shared ReadOnly Property ActiveDesktopBorderText As Color
        Get
            Return Current(ActiveDesktopBorderTextName)
        End Get
    End Property

    ' ===== Changing them, and keeping the setting =====

    Public Shared Function Change(Name As String, Value As Color) As Boolean
        ' List.Contains is case-sensitive, so "selection" is rejected here even though the cache
        ' ignores case.
        If Not Names.Contains(Name) Then Return False
        ' If the preference cannot be written, the cache and listeners are left untouched.
        If Not Preferences.SetColorValue(Name, AsText(Value)) Then Return False
        SyncLock Gate
            ' Alpha is forced to 255, matching what Parsed gives after a reload, since AsText
            ' drops alpha.
            Loaded.Item(Name) = Color.FromArgb(255, Value.R, Value.G, Value.B)
        End SyncLock
        RaiseEvent Changed()
        Return True
    End Function

    Public Shared Function Reset(Name As String) As Boolean
        If Not Names.Contains(Name) Then Return False
        ' With no override there is nothing to write, and Changed is not raised.
        If Not IsChanged(Name) Then Return True
        ' Parsed rejects empty text, so the next load finds no override.
        If Not Preferences.SetColorValue(Name, "") Then Return False
        SyncLock Gate
            Loaded.Remove(Name)
        End SyncLock
        RaiseEvent Changed()
        Return True
    End Function

    Public Shared Sub Reload()
        SyncLock Gate
            ' The dictionary is rebuilt from Preferences on the next read; no Changed is raised
            ' here.
            Chosen = Nothing
        End SyncLock
    End Sub

    Private Shared Chosen As Dictionary(Of String, Color) = Nothing

    Private Shared ReadOnly Gate As New Object

    Private Shared Function TryChosen(Name As String, ByRef Mine As Color) As Boolean
        SyncLock Gate
            ' Dictionary lookups throw on a Nothing key, so Nothing is looked up as "" and is
            ' never found.
            Return Loaded.TryGetValue(If(Name, ""), Mine)
        End SyncLock
    End Function

    ''' <summary>
    ''' Ensures the CaptionColors handler is added only once, even though Loaded rebuilds after each
    ''' Reload.
    ''' </summary>
    Private Shared Hooked As Boolean = False

    ''' <summary>
    ''' Each shown caller holds Gate, so only one thread builds the dictionary at a time.
    ''' </summary>
    Private Shared Function Loaded() As Dictionary(Of String, Color)
        If Chosen IsNot Nothing Then Return Chosen
        Chosen = New Dictionary(Of String, Color)(StringComparer.OrdinalIgnoreCase)
        For Each OneName As String In Names
            Dim Value As Color = Nothing
            ' Stored text that fails to parse is skipped, so that color keeps its default.
            If Parsed(Preferences.ColorValue(OneName), Value) Then Chosen.Item(OneName) = Value
        Next
        If Not Hooked Then
            Hooked = True
            ' CaptionColors supplies the defaults, so a change there can change Current without
            ' any override.
            AddHandler CaptionColors.Changed, AddressOf AccentMoved
        End If
        Return Chosen
    End Function

    Private Shared Sub AccentMoved()
        RaiseEvent Changed()
    End Sub

    ' ===== A color, written and read as six hex digits, "RRGGBB" =====

    Public Shared Function AsText(Value As Color) As String
        ' Drops alpha; for example R 18, G 52, B 86 gives "123456".
        Return Value.R.ToString("X2") & Value.G.ToString("X2") & Value.B.ToString("X2")
    End Function

    Public Shared Function Parsed(Text As String, ByRef Got As Color) As Boolean
        ' Surrounding spaces and leading "#" are ignored, so " #1a2B3c " gives "1a2B3c".
        Dim Digits As String = (If(Text, "")).Trim.TrimStart("#"c)
        If Digits.Length <> 6 Then Return False
        Dim Number As Integer
        ' AllowHexSpecifier accepts digits in either case but no sign or "0x".
        If Not Integer.TryParse(Digits, System.Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture, Number) Then Return False
        ' Shift binds tighter than And: "123456" is &H123456, giving R &H12 (18), G &H34 (52) and
        ' B &H56 (86).
        Got = Color.FromArgb(255, Number >> 16 And 255, Number >> 8 And 255, Number And 255)
        Return True
    End Function

End Class
