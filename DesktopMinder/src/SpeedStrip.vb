Imports System.ComponentModel

''' <summary>
''' The speed graph with its ruler above it, done in one, as part of what shows
''' the downloads.
''' </summary>
Public Class SpeedStrip
	Inherits Panel

	''' <summary>The ruler along the top of the strip, that zooms and slides the time shown.</summary>
	Public ReadOnly Zoom As New FenreVel.ZoomBar With {.Dock = DockStyle.Top}

	''' <summary>The track that the speed is drawn on.</summary>
	Public ReadOnly Layer As New SpeedTrack With {.Dock = DockStyle.Fill}

	Public Sub New()
		BackColor = Color.FromArgb(36, 36, 36)
		' Ruler and track share one View, so a zoom on the ruler moves the track.
		Zoom.View = Layer.View

		'the buttons start past the wall that the name and the speeds are on
		Zoom.LeftInset = 104

		'the track is added before the ruler, so the ruler is docked at the top first
		Controls.Add(Layer)
		Controls.Add(Zoom)
		FitHeight()
	End Sub

	''' <summary>The height that the ruler and the track need together.</summary>
	Private Sub FitHeight()
		Dim needs = Zoom.Height + Math.Max(112, Layer.HeaderNeeds) + 2
		MinimumSize = New Size(0, needs)
		' The height only grows here; MinimumSize keeps it from being set below the need.
		If Height < needs Then Height = needs
	End Sub

	Protected Overrides Sub OnFontChanged(e As EventArgs)
		MyBase.OnFontChanged(e)
		' The lines are measured with the font, so a new font or DPI changes the need.
		FitHeight()
	End Sub

	Protected Overrides Sub OnHandleCreated(e As EventArgs)
		MyBase.OnHandleCreated(e)
		FitHeight()
	End Sub

	Protected Overrides Sub OnDpiChangedAfterParent(e As EventArgs)
		MyBase.OnDpiChangedAfterParent(e)
		FitHeight()
	End Sub

	''' <summary>Fit the height again.</summary>
	Public Sub Refit()
		FitHeight()
	End Sub

	''' <summary>The speed that the track draws.</summary>
	<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property Series As SpeedSeries
		Get
			Return Layer.Series
		End Get
		Set(value As SpeedSeries)
			Layer.Series = value
		End Set
	End Property

	''' <summary>The times that are shown come up as the speed is taken, while looking back is stayed.</summary>
	Public Sub Feed()
		Layer.Feed()
	End Sub

End Class
