Imports FenreVel

''' <summary>
''' The Claude pane: holds the Claude <see cref="ClaudeHalf"/> resting, or lends it out to
''' another control when asked, and takes it back. The call is the holder's to make; the pane
''' only keeps the shuttle.
''' </summary>
Public NotInheritable Class ClaudePane
    Inherits Panel


    ' A call TO Expand, a call TO Contract, raised for the holder to make -- and the
    ' echoes on the way out, the pane telling you he has Expanded or
    ' Contracted.
    Public Event ExpandAsked()
    Public Event ContractAsked()
    Public Event Expanded()
    Public Event Contracted()

    ' Half's size wish, re-raised to whoever holds the pane; zero while he is lent out.
    Public Event WidthWanted(Wide As Integer)

    ' Kept so anyone else can find HIM (ClaudePane.Existing). Reset under Dispose below.
    Private Shared Current As ClaudePane = Nothing
    Public Shared ReadOnly Property Existing As ClaudePane
        Get
            Return Current
        End Get
    End Property

    ' HIS panel, resting here or lent out to another control.
    Public ReadOnly Property Half As ClaudeHalf

    Public Sub New()
        _Half = New ClaudeHalf With {.Name = "ClaudeHalf"}
        Resting.Controls.Add(Gone)
        Resting.Controls.Add(Return_)
        Me.Controls.Add(Resting)
        Me.Controls.Add(Half)
        ' HopAsked asks US: we ask our holder to bring him back or to lend him out.
        AddHandler Half.HopAsked, Sub()
                                      ' HopAsked toggles through the holder: lent out asks for
                                      ' Contract, resting asks for Expand. The pane never
                                      ' moves Half here itself.
                                      If Me.IsExpanded Then RaiseEvent ContractAsked() Else RaiseEvent ExpandAsked()
                                  End Sub
        AddHandler Half.WidthWanted, Sub(Wide) RaiseEvent WidthWanted(Wide)
        AddHandler Return_.Click, Sub() RaiseEvent ContractAsked()
        ' The last pane built is the one Existing returns. An earlier pane stays reachable
        ' only through whoever holds it.
        Current = Me
    End Sub

    ''' <summary>HIS pane made into that <see cref="SlidePanel"/>'s <see cref="Control.Dock"/> fill;
    ''' the panel adds it to its own Controls.</summary>
    Public Shared Function InPanel(Panel As SlidePanel) As ClaudePane
        Dim pane As New ClaudePane With {.Dock = DockStyle.Fill}
        Panel.Controls.Add(pane)

        ' The panel keeps his wanted width plus its own border as its minimum, so a resting
        ' pane is never cut short; no minimum while he is lent out.
        Dim Tell As Action = Sub()
                                 ' Example: panel 260 wide, pane 240 gives a gap of 20, so
                                 ' Wants 300 makes MinWidth 320. A pane not yet laid out
                                 ' (width 0) counts no gap.
                                 Dim gap As Integer = If(pane.Width > 0, Math.Max(0, Panel.Width - pane.Width), 0)
                                 Panel.MinWidth = If(pane.IsExpanded OrElse pane.Half.Wants <= 0, 0, pane.Half.Wants + gap)
                             End Sub
        AddHandler pane.WidthWanted, Sub(Wide) Tell()
        ' The gap depends on the pane's own width, so a resize must recompute it even when
        ' Wants is unchanged.
        AddHandler pane.SizeChanged, Sub(sender, e) Tell()
        Tell()
        Return pane
    End Function

    ''' <summary> YES while he is lent out and not back here.</summary>
    Public ReadOnly Property IsExpanded As Boolean
        Get
            Return Lent IsNot Nothing
        End Get
    End Property

    ''' <summary> YES while he is lent to exactly <paramref name="Where"/>.</summary>
    Public Function IsLentTo(Where As Control) As Boolean
        Return Where IsNot Nothing AndAlso Lent IsNot Nothing AndAlso ReferenceEquals(Lent, Where)
    End Function

    ''' <summary>Shares HIS pane out to <paramref name="Into"/> and shows the button to let us take him back, True once he is there; False if he is already out or that Into is not there to take the shuttle.</summary>
    Public Function Expand(Into As Control) As Boolean
        Try
            ' A second Expand is refused until Contract has brought him back.
            If Me.IsDisposed OrElse Half.IsDisposed OrElse Lent IsNot Nothing Then Return False
            ' Lending into this same pane would put Half back beside Resting, so that is
            ' refused.
            If Into Is Nothing OrElse Into.IsDisposed OrElse Into Is Me Then Return False
            ' Let go of focus first, so no key or click of ours stays with him.
            ReleaseFocus()
            ' Take the shuttle out by IDENTITY, never by INDEX.
            Me.Controls.Remove(Half)
            Half.Dock = DockStyle.Fill
            Into.Controls.Add(Half)
            ' Lent is set only after Into holds Half, and IsExpanded follows Lent.
            Lent = Into
            Half.Away = True
            Resting.Visible = True
            ' HIS PANEL IS EMPTY.
            RaiseEvent WidthWanted(0)
            RaiseEvent Expanded()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary> BRINGS HIM BACK if he is lent out; safe when the control he was lent to is already closed.</summary>
    Public Sub Contract()
        Try
            If Lent Is Nothing Then Return
            ' Half went down with the control he was lent to. Only the bookkeeping is reset,
            ' and Contracted is not raised.
            If Half.IsDisposed Then
                Lent = Nothing
                Resting.Visible = False
                Return
            End If
            ReleaseFocus()
            ' Lent is cleared before anything moves, so any later failure swallowed below
            ' still leaves the pane counting as resting.
            Dim home As Control = Lent : Lent = Nothing
            ' A disposed home has nothing left to remove.
            If Not home.IsDisposed Then home.Controls.Remove(Half)
            ' A disposed pane cannot take him back, so Half is disposed here rather than left
            ' without a parent.
            If Me.IsDisposed Then
                Half.Dispose()
                Return
            End If
            Half.Away = False
            Half.Dock = DockStyle.Fill
            Me.Controls.Add(Half)
            Resting.Visible = False
            ' HIS PANEL RESTS WITH HIM AT THE WIDTH HE WANTS TO SHOW HIMSELF AT.
            RaiseEvent WidthWanted(Half.Wants)
            RaiseEvent Contracted()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ReleaseFocus()
        ' BUT DON'T TAKE IT UNLESS HE HAS IT.
        Try
            If Not Half.ContainsFocus Then Return
            Dim Form As Form = Me.FindForm()
            ' Clearing ActiveControl leaves nothing in the form focused. A pane not on a form
            ' skips this.
            If Form IsNot Nothing Then Form.ActiveControl = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Hands on to <see cref="ClaudeHalf"/>'s own Release.</summary>
    Public Sub Release()
        Half.Release()
    End Sub

    Private ReadOnly Resting As New Panel With {.Name = "Resting", .Dock = DockStyle.Fill, .Visible = False, .BackColor = SystemColors.Window}
    Private ReadOnly Gone As New Label With {.Name = "Gone", .Text = "Claude is open in a View.", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = System.Drawing.SystemColors.GrayText}
    Private ReadOnly Return_ As New Button With {.Name = "Return", .Text = "Bring it back", .Dock = DockStyle.Bottom, .Height = 34}

    ''' <summary>
    ''' The control Half was handed to, Nothing while he rests here. IsExpanded and IsLentTo
    ''' read only this.
    ''' </summary>
    Private Lent As Control = Nothing

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' THE PANE IS DONE: no longer Existing.
            If Current Is Me Then Current = Nothing
            ' IF HE IS LENT OUT, he is not ours to dispose, only to release.
            If Lent Is Nothing Then Half.Dispose() Else Half.Release()
        End If
        MyBase.Dispose(disposing)
    End Sub


End Class
