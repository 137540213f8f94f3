Option Strict On
Option Explicit On

Imports System.Drawing

' A thing that can be done to things picked on the screen. The picking
' operations say which parts are picked; the changing ones turn a picture
' into a new picture. Each operation holds the settings it asks about.
Public MustInherit Class Operation

    ''' <summary>
    ''' Each Operation owns its own list. Copy replaces it, so a copy never shares settings with
    ''' the one it came from.
    ''' </summary>
    Private Asks As New List(Of Setting)

    Public MustOverride ReadOnly Property Caption As String

    ' Where this operation goes in the menu. Nothing when the operation goes
    ' at the top.
    Public Overridable ReadOnly Property Under As String
        Get
            Return ""
        End Get
    End Property

    ' The name the operation shows under in its menu; the caption unless
    ' told otherwise.
    Public Overridable ReadOnly Property Choice As String
        Get
            Return Caption
        End Get
    End Property

    ' How the operation reads in a list; the caption unless told otherwise.
    Public Overridable ReadOnly Property Summary As String
        Get
            Return Caption
        End Get
    End Property

    ' What is asked about before the work can start
    Public ReadOnly Property Settings As List(Of Setting)
        Get
            Return Asks
        End Get
    End Property

    ' Whether settings are asked about before the work starts
    Public Overridable ReadOnly Property AsksFirst As Boolean
        Get
            Return Asks.Count > 0
        End Get
    End Property

    Public Overridable Function Fits(ByVal Subject As Thing_Base) As Boolean
        Return True
    End Function

    ' Why the work will not do for the thing; empty when it will.
    Public Overridable Function WhyNot(ByVal Subject As Thing_Base) As String
        Return ""
    End Function

    ' What the operation is told of the thing before the work is done. There
    ' is nothing to do here; the ones that need it say what.
    Public Overridable Sub Aim(ByVal Subject As Thing_Base)
    End Sub

    ' A copy of this operation with its own copies of the settings.
    Public Function Copy() As Operation
        ' MemberwiseClone is shallow: it would leave Asks pointing at the original's list. Any
        ' other reference fields a subclass adds stay shared with the original.
        Copy = CType(MyClass.MemberwiseClone(), Operation)
        Dim Copied As New List(Of Setting)
        For Each Ask As Setting In Settings
            Copied.Add(Ask.Copy())
        Next
        Copy.Asks = Copied
    End Function

    ' A copy of this operation with every length setting scaled by Factor,
    ' and kept no less than zero.
    Public Function Scaled(ByVal Factor As Double) As Operation
        ' Only settings that report IsLength and also have Kind Length are scaled. For
        ' example, 12 with Factor 1.5 becomes 18, and with Factor -2 it becomes 0.
        Scaled = Copy()
        For Each Ask As Setting In Scaled.Settings
            If Ask.IsLength AndAlso Ask.Kind = SettingKind.Length Then _
                Ask.Value = Math.Max(0, CDbl(Ask.Value) * Factor)
        Next
    End Function

    ' The value of the setting with this name, out of the settings this operation has
    Protected Function Number(ByVal Name As String) As Double
        Return CDbl(Named(Name).Value)
    End Function

    Protected Function Whole(ByVal Name As String) As Integer
        ' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
        Return CInt(Number(Name))
    End Function

    Protected Function Swatch(ByVal Name As String) As Color
        Dim Had As Object = Named(Name).Value
        ' A setting holding Nothing gives Color.Empty, the default value of Color.
        Return If(Had Is Nothing, Nothing, CType(Had, Color))
    End Function

    Protected Function Flag(ByVal Name As String) As Boolean
        Return CBool(Named(Name).Value)
    End Function

    Private Function Named(ByVal Name As String) As Setting
        For Each Ask As Setting In Settings
            ' Names match without regard to case. If two settings share a name, the first one
            ' in the list is used.
            If String.Equals(Ask.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return Ask
        Next
        ' Asking for a name the operation does not hold throws, instead of giving a default.
        Throw New ArgumentException(Me.GetType().Name & " has no setting called " & Name & ".")
    End Function

End Class

' An operation that selects things.
Public MustInherit Class Operation_Select
    Inherits Operation

    ' What is picked in the layer after this operation, given what is
    ' picked now.
    Public MustOverride Function Selected(ByVal Layer As Thing_Layer,
                                          ByVal Current As Mask) As Mask
End Class

' An operation that changes pictures.
Public MustInherit Class Operation_Change
    Inherits Operation

    ' The picture as the operation changes it within Region.
    Public MustOverride Function Changed(ByVal Picture As Bitmap,
                                         ByVal Region As Mask) As Bitmap

    ' Whether the operation reshapes the picture; none does unless it says so.
    Public Overridable ReadOnly Property Reshapes As Boolean
        Get
            Return False
        End Get
    End Property

End Class
