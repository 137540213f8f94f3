Imports Xunit.Abstractions
Imports Xunit.Sdk

<Assembly: Xunit.TestFramework("Tests.StartFramework", "Tests")>

''' <summary>
''' xunit's own framework, which first does what the program does first at its start for every test
''' of the run: ImageMagick's library loaded as it must be under Mono (FenreVel.MagickNative).
''' </summary>
Public Class StartFramework
    Inherits XunitTestFramework

    Public Sub New(Sink As IMessageSink)
        MyBase.New(Sink)
        FenreVel.MagickNative.Ready()
    End Sub

End Class
