''' <summary>
''' How a file the video uses stands on disk against what the video took it in as: fine, changed
''' (another file, or another size, that still holds what the video uses), or missing (gone, or
''' now shorter than the video needs). The timeline draws a changed clip dashed and a missing one
''' marked.
''' </summary>
Public Enum AssetMark
    Fine
    Changed
    Missing
End Enum
