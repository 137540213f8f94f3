Imports System.Windows.Forms

''' <summary>
''' A panel which slides over the stack, its making kept back until it is first asked for.
''' A plugin whose panel is heavy costs little until then.
''' </summary>
Public NotInheritable Class SlideOutSpec
    Public Sub New(NewCaption As String, NewEdge As PlugInEdge, NewMake As Func(Of Control))
        Caption = NewCaption
        Edge = NewEdge
        Make = NewMake
    End Sub

    ''' <summary>The name on the little tab.</summary>
    Public ReadOnly Property Caption As String

    ''' <summary>The side of the window which the tab clings to.</summary>
    Public ReadOnly Property Edge As PlugInEdge

    ''' <summary>Makes the panel when it is called.</summary>
    Public ReadOnly Property Make As Func(Of Control)
End Class

''' <summary>
''' A panel of a plugin which slides over the track list.
''' Its control is made only when the panel is first opened, and not any sooner.
''' </summary>
Public NotInheritable Class SideOut
    Public Sub New(NewOwner As PlugInInfo, NewSpec As SlideOutSpec)
        Owner = NewOwner
        Spec = NewSpec
    End Sub

    ''' <summary>Which plugin keeps the panel.</summary>
    Public ReadOnly Property Owner As PlugInInfo

    Private ReadOnly Spec As SlideOutSpec
    Private Made As Control = Nothing

    ''' <summary>The name on the little tab.</summary>
    Public ReadOnly Property Caption As String
        Get
            Return Spec.Caption
        End Get
    End Property

    ''' <summary>The side of the window which the tab clings to.</summary>
    Public ReadOnly Property Edge As PlugInEdge
        Get
            Return Spec.Edge
        End Get
    End Property

    ''' <summary>Makes the panel when it is first asked for, and again if it has gone.</summary>
    Public ReadOnly Property Control As Control
        Get
            Try
                ' A disposed panel is made afresh on the next read, so the control handed back may
                ' not be the one handed out before.
                If Made Is Nothing OrElse Made.IsDisposed Then Made = Spec.Make.Invoke()
            Catch ex As Exception
                ' The failure is kept on the plugin, over any earlier error, and Nothing is
                ' returned; every later read calls Make again.
                Owner.LoadError = "Its '" & Spec.Caption & "' panel could not be made: " & ex.Message
                Made = Nothing
            End Try
            Return Made
        End Get
    End Property

    ''' <summary>The panel if it has been made and still exists.</summary>
    Public ReadOnly Property Existing As Control
        Get
            ' Never calls Make, so it can be asked without building the panel.
            If Made IsNot Nothing AndAlso Not Made.IsDisposed Then Return Made
            Return Nothing
        End Get
    End Property
End Class
