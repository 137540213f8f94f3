Public Module Startup

	Private Checked As Boolean = False
	Private _Windowed As Boolean = False

	''' <summary>The program was started with the window or windowed switch.</summary>
	Public Function IsWindowed() As Boolean
		' The switch is read once; later calls give the first answer.
		If Checked Then Return _Windowed
		Dim Switches As New FenreVel.CommandLineArgs()
		_Windowed = Switches.Has("window") OrElse Switches.Has("windowed")
		Checked = True
		Return _Windowed
	End Function

End Module
