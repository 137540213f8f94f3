''' <summary>
''' One earlier decision: which part of the page was choosen and what must
''' happen to it when the same page comes up again.
''' </summary>
Public Class SpamChoice

	''' <summary>What is to be done with it when the page comes up again.</summary>
	Public Property Kind As FenreVel.SpamMark

	''' <summary>Where to find it again. An empty here means the whole page was choosen.</summary>
	Public Property What As String = ""

End Class
