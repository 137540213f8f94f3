Imports System.IO

''' <summary>
''' Watches the PC's drives: a drive put in or taken out, made ready or given another name, raises
''' DrivesChanged (on a pool thread). It looks every two seconds once started; Start is safe to
''' call more than once.
''' </summary>
Public NotInheritable Class ShellWatch
    Private Shared ReadOnly Gate As New Object
    Private Shared Ticker As Threading.Timer = Nothing
    Private Shared Seen As String = Nothing

    Public Shared Event DrivesChanged()

    Private Sub New()
    End Sub

    Public Shared Sub Start()
        SyncLock Gate
            If Ticker IsNot Nothing Then Return
            Seen = Drives()
            Ticker = New Threading.Timer(AddressOf Look, Nothing, 2000, 2000)
        End SyncLock
    End Sub

    Private Shared Sub Look(State As Object)
        Dim Now As String = Drives()
        SyncLock Gate
            If Now = Seen Then Return
            Seen = Now
        End SyncLock
        Try
            RaiseEvent DrivesChanged()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>What is known of every drive, in one line to compare.</summary>
    Private Shared Function Drives() As String
        Dim Said As New Text.StringBuilder
        Try
            For Each One As DriveInfo In DriveInfo.GetDrives()
                Said.Append(One.Name).Append("|"c)
                Try
                    If One.IsReady Then Said.Append(One.VolumeLabel)
                Catch ex As Exception
                End Try
                Said.Append(";"c)
            Next
        Catch ex As Exception
        End Try
        Return Said.ToString
    End Function
End Class
