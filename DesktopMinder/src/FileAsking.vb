''' <summary>
''' Decides which files the app asks Windows for their size. Only candidate
''' files are asked, and only so many at once, so a large tree does not read
''' every file's size on each pass.
''' </summary>
Public NotInheritable Class FileAsking

    ''' <summary>
    ''' A file that is not downloading and was asked for its size within this
    ''' many seconds counts as held against the limit.
    ''' </summary>
    Public Const GraceSeconds As Double = 20.0

    ''' <summary>
    ''' Which of the candidates will have the app ask Windows for their size
    ''' at this moment. What was asked before stays asked while there is room;
    ''' the rest are granted in order while room is left.
    ''' </summary>
    ''' <param name="Facts">one entry for every file</param>
    ''' <param name="Limit">how many files may be asked at once; zero or less
    ''' asks every candidate</param>
    ''' <param name="Mind">what was decided the passes before</param>
    ''' <param name="Now_">the moment being decided on</param>
    ''' <param name="Immediate">true limits the room to Limit rather than to
    ''' the whole Cap</param>
    ''' <returns>which of the candidates to ask the size of now, and which
    ''' gained or lost that room since the pass before</returns>
    Public Shared Function Plan(ByVal Facts As IReadOnlyList(Of Fact),
                                ByVal Limit As Integer,
                                ByVal Mind As Memory,
                                ByVal Now_ As Date,
                                Optional ByVal Immediate As Boolean = False) As Verdict
        Dim Total As Integer = Facts.Count
        ' Fit wipes every time and the surplus timer whenever the count of Facts changes, so on
        ' that pass nothing counts as asked before and Yielded stays empty. State follows the
        ' index, so the caller keeps each file at the same position from pass to pass.
        Mind.Fit(Total)
        Dim V As New Verdict With {.Ask = New Boolean(Total - 1) {}}
        Dim WasAsked(Total - 1) As Boolean
        Dim Candidates As Integer = 0
        For I As Integer = 0 To Total - 1
            If Facts(I).Candidate Then
                Candidates += 1
                WasAsked(I) = Mind.AskedSince(I) <> Nothing
            Else
                ' A file that stops being a candidate loses its time here, so it never shows in
                ' Yielded. If it comes back, its grace starts over from the moment it is granted
                ' again.
                Mind.AskedSince(I) = Nothing
            End If
        Next
        If Limit <= 0 Then
            For I As Integer = 0 To Total - 1
                ' Earlier times are kept, and only candidates not yet asked get Now_.
                If Facts(I).Candidate AndAlso Mind.AskedSince(I) = Nothing Then
                    Mind.AskedSince(I) = Now_
                End If
            Next
            Mind.SurplusSince = Nothing
        Else
            Settle(Facts, Limit, Candidates, Mind, Now_, Immediate)
        End If
        For I As Integer = 0 To Total - 1
            Dim NowAsked As Boolean = Facts(I).Candidate AndAlso Mind.AskedSince(I) <> Nothing
            V.Ask(I) = NowAsked
            If NowAsked AndAlso Not WasAsked(I) Then V.Began.Add(I)
            If WasAsked(I) AndAlso Not NowAsked Then V.Yielded.Add(I)
        Next
        Return V
    End Function
    Private Shared Sub Settle(ByVal Facts As IReadOnlyList(Of Fact),
                      ByVal Limit As Integer,
                      ByVal Candidates As Integer,
                      ByVal Mind As Memory,
                      ByVal Now_ As Date,
                      ByVal Immediate As Boolean)
        Dim Total As Integer = Facts.Count
        Dim CapCount As Integer = Cap(Limit, Candidates)
        ' For example, Limit 4 with 50 candidates gives a Cap of 14, so Room is 14, or 4 when
        ' Immediate.
        Dim Room As Integer = If(Immediate, Math.Min(Limit, CapCount), CapCount)

        ' More asked than there is room for: the surplus is taken back at
        ' once, downloading files kept ahead of the others.
        Dim Serving As List(Of Integer) = AskedNow(Facts, Mind)
        If Serving.Count > Room Then
            ' Downloading files come first, each group in index order, and everything past Room
            ' loses its time. With Room 4 and 2, 5, 7, 9, 12 asked, where only 9 downloads, the
            ' order is 9, 2, 5, 7, 12 and 12 is dropped.
            Dim Order As List(Of Integer) = Serving.Where(Function(I)
                                                              Return Facts(I).Downloading
                                                          End Function).Concat(Serving.Where(Function(I)
                                                                                                 Return Not Facts(I).Downloading
                                                                                             End Function)).ToList()
            For Each I As Integer In Order.Skip(Room)
                Mind.AskedSince(I) = Nothing
            Next
            Serving = AskedNow(Facts, Mind)
        End If

        ' More downloading files asked than Limit: once that has lasted
        ' SurplusSeconds, the last of them yield their room.
        Dim Potential As List(Of Integer) = Serving.Where(Function(I)
                                                              Return Facts(I).Downloading
                                                          End Function).ToList()
        If Potential.Count > Limit Then
            ' The timer starts on the first pass over Limit and is cleared on any pass that is
            ' not, so the surplus must last unbroken for SurplusSeconds.
            If Mind.SurplusSince = Nothing Then Mind.SurplusSince = Now_
            If (Now_ - Mind.SurplusSince).TotalSeconds >= SurplusSeconds Then
                ' Limit is at least 1 here, so this yields Potential.Count - Limit from the
                ' highest indices. Six downloading with Limit 4 lose the last two.
                Dim Yield As Integer = Math.Min(Potential.Count - Limit, Potential.Count - 1)
                For Each I As Integer In Potential.Skip(Potential.Count - Yield)
                    Mind.AskedSince(I) = Nothing
                Next
                Mind.SurplusSince = Nothing
                Serving = AskedNow(Facts, Mind)
            End If
        Else
            Mind.SurplusSince = Nothing
        End If

        ' Grant the remaining room, short of Limit and of the Cap, in order.
        Dim Held As Integer = Enumerable.Count(Serving, Function(I)
                                                ' A file that is not downloading and was asked
                                                ' GraceSeconds ago or longer no longer counts
                                                ' against Limit. It still takes a place under the
                                                ' Cap through Serving.Count.
                                                Return Facts(I).Downloading OrElse (Now_ - Mind.AskedSince(I)).TotalSeconds < GraceSeconds
                                            End Function)
        ' For example, take Limit 4 and Cap 14 with six asked: one downloading, one asked 5
        ' seconds ago and four over 20. Held is 2 and Given is min(2, 8) = 2. Given can be
        ' negative, which grants nothing.
        Dim Given As Integer = Math.Min(Limit - Held, CapCount - Serving.Count)
        For I As Integer = 0 To Total - 1
            If Given <= 0 Then Exit For
            ' Lowest indices are granted first, and Now_ starts the new file's grace.
            If Facts(I).Candidate AndAlso Mind.AskedSince(I) = Nothing Then
                Mind.AskedSince(I) = Now_
                Given -= 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Indices come back in ascending order, which the surplus steps rely on to keep the first and
    ''' take back the last.
    ''' </summary>
    Private Shared Function AskedNow(ByVal Facts As IReadOnlyList(Of Fact), ByVal Mind As Memory) As List(Of Integer)
        Dim R As New List(Of Integer)
        For I As Integer = 0 To Facts.Count - 1
            If Facts(I).Candidate AndAlso Mind.AskedSince(I) <> Nothing Then R.Add(I)
        Next
        Return R
    End Function

    ''' <summary>
    ''' What Plan decided the passes before.
    ''' </summary>
    Public NotInheritable Class Memory
        ''' <summary>
        ''' when each file was first asked for its size, Nothing for a file not
        ''' asked
        ''' </summary>
        Public AskedSince() As Date = {}
        ''' <summary>
        ''' when more downloading files than Limit were first asked, or Nothing
        ''' while that is not the case
        ''' </summary>
        Public SurplusSince As Date = Nothing

        ''' <summary>
        ''' Clears everything remembered.
        ''' </summary>
        Public Sub Forget()
            AskedSince = {}
            SurplusSince = Nothing
        End Sub

        Friend Sub Fit(ByVal Count As Integer)
            If AskedSince.Length <> Count Then
                AskedSince = New Date(Count - 1) {}
                For I As Integer = 0 To Count - 1
                    AskedSince(I) = Nothing
                Next
                SurplusSince = Nothing
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One file, as the caller sees it this moment.
    ''' </summary>
    Public Structure Fact
        ''' <summary>whether this file may be asked for its size</summary>
        Public Candidate As Boolean
        ''' <summary>whether the torrent behind it is downloading</summary>
        Public Downloading As Boolean
    End Structure

    ''' <summary>
    ''' What Plan decided.
    ''' </summary>
    Public NotInheritable Class Verdict
        ''' <summary>which files to ask, by the index of their Fact</summary>
        Public Ask() As Boolean = {}
        ''' <summary>the indices that gained room</summary>
        Public Began As New List(Of Integer)
        ''' <summary>the indices that lost it</summary>
        Public Yielded As New List(Of Integer)
    End Class

    ''' <summary>
    ''' How many files may hold room at once: all candidates when Limit is zero
    ''' or less, otherwise the larger of three times Limit and Limit plus
    ''' SpareAsks, but no more than there are candidates.
    ''' </summary>
    Public Shared Function Cap(ByVal Limit As Integer, ByVal Candidates As Integer) As Integer
        If Limit <= 0 Then Return Candidates
        ' Limit * 3 wins once Limit passes 5. Limit 2 gives 12 and Limit 8 gives 24, each then cut
        ' to the number of candidates.
        Return Math.Max(0, Math.Min(Candidates, Math.Max(Limit * 3, Limit + SpareAsks)))
    End Function

    ''' <summary>how long more downloading files than Limit may stay asked
    ''' before the surplus yields its room</summary>
    Public Const SurplusSeconds As Double = 10.0

    ''' <summary>
    ''' Room given beyond Limit when working out the Cap.
    ''' </summary>
    Public Const SpareAsks As Integer = 10

End Class
