Imports System.Windows.Forms

''' <summary>
''' A generic handover-receiving Thing for a pane or any surface -- the seat
''' side of a drop. It accepts whatever the Handover brings; the supplied
''' Test and Act decide what that means.
''' </summary>
Public NotInheritable Class Thing_Taker : Inherits Thing_Base

    Private ReadOnly Name As String
    Private ReadOnly Test As Func(Of Handover, Landing)
    Private ReadOnly Act As Action(Of Handover)

    Public Sub New(Caption As String, Takes As Func(Of Handover, Landing), Take As Action(Of Handover))
        Name = Caption
        Test = Takes
        Act = Take
    End Sub

    Public Overrides ReadOnly Property Caption As String
        Get
            Return Name
        End Get
    End Property

    Public Overrides Function Takes(Load As Handover, Held As Keys) As Landing
        ' Test is never handed Nothing; a missing Load is refused here, with a reason.
        If Load Is Nothing Then Return Landing.No("Nothing to drop")
        Return Test(Load)
    End Function

    ''' <summary>
    ''' The one verb: accept the Load and do whatever this Thing holds as
    ''' behaviour -- its Act. The Context belongs to the calling surface; this
    ''' Thing reaches for none of it.
    ''' </summary>
    Public Overrides Sub Take(Load As Handover, Held As Keys, Context As MenuContext)
        ' Take asks Takes again, so Act runs only on a Load that Test allows. A refused Load is
        ' dropped without notice, and Held never affects the verdict.
        If Takes(Load, Held).Allowed Then Act(Load)
    End Sub

End Class
