''' <summary>
''' A document that holds no content: loading always fails, the display is a bare DocumentSurface,
''' it never reports unsaved changes, and saving always reports success.
''' </summary>
Public Class Document_Unknown : Inherits Document_Base

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Loading"

    Protected Overrides Function LoadDocument(ByVal NewItem As FileItem) As Threading.Tasks.Task(Of Boolean)
        ' Returns an already-completed task holding False, so the load fails at once without any
        ' asynchronous work.
        Return Task.FromResult(False)
    End Function

    Protected Overrides Function BuiltDisplay() As Control
        Return New DocumentSurface
    End Function

#End Region

#Region "Methods - Document"

    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function

#End Region

End Class
