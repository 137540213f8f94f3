''' <summary>
''' How a moment's times in its footage are meant when the footage runs at another rate than
''' the film: by the rate, so a second of footage stays a second ("Respect the rate"), or by
''' the frames, so each frame of footage fills one frame of the film ("Respect the frames").
''' A project file writes the name; anything but Frames reads as Rate.
''' </summary>
Public Enum MomentTiming
    Rate
    Frames
End Enum
