Public Module Startup

	Private Checked As Boolean = False
	Private _Windowed As Boolean = False

	''' <summary>The program was started with the window or windowed switch.</summary>
	Public Function IsWindowed() As Boolean
		' The switch is read once; later calls give the first answer.
		If Checked Then Return _Windowed
		Dim in1 As New FenreVel.CommandLineArgs()
		_Windowed = in1.Has("window") OrElse in1.Has("windowed")
		Checked = True
		Return _Windowed
	End Function

End Module
