Imports System.Xml.Linq

Namespace WordHtml

    ''' <summary>
    ''' Word list numbering, worked out by the counter model
    ''' </summary>
    ''' <remarks>
    ''' Bullets and stable numbers without counting logic twice over.
    ''' A plain data structure, with no tie to the renderer.
    ''' </remarks>
    Friend NotInheritable Class NumberingBook

        ''' <summary>
        ''' Maps each numId to the abstractNumId its w:num points at. Knows and Visit treat a numId
        ''' as known only when it is a key here.
        ''' </summary>
        Private ReadOnly AbstractOf As New Dictionary(Of Integer, Integer)()
        ''' <summary>
        ''' Level definitions keyed by KeyOf. Abstract levels use the abstractNumId itself, while
        ''' lvl elements inside a num's lvlOverride use 10000 plus the numId, so LevelOf can look
        ''' for the override first.
        ''' </summary>
        Private ReadOnly Levels As New Dictionary(Of Long, NumLevel)()
        Private ReadOnly Overrides_ As New Dictionary(Of Long, Integer)()

        ''' <summary>
        ''' Ten running counters per abstractNumId, one per level. They are keyed by the abstract
        ''' id, so two numIds sharing one abstractNum continue each other's numbering.
        ''' </summary>
        Private ReadOnly Counters As New Dictionary(Of Integer, Integer())()
        ''' <summary>
        ''' Override keys whose start value has already been used, so each startOverride resets its
        ''' counter once only.
        ''' </summary>
        Private ReadOnly Applied As New HashSet(Of Long)()

        ''' <summary>The root element of the package's numbering.xml.</summary>
        Public ReadOnly Property Root As XElement

        ''' <summary>
        ''' Packs an id and a level into one key. Abstract 3, level 2 gives 302, and the override
        ''' form for numId 5, level 2 gives (10000 + 5) * 100 + 2 = 1000502.
        ''' </summary>
        Private Shared Function KeyOf(a As Integer, lvl As Integer) As Long
            Return CType(a, Long) * 100L + lvl
        End Function

        Public Sub New(doc As XDocument)
            ' With no numbering part every map stays empty: Knows is False, Visit gives 1 and
            ' LevelOf gives a fresh NumLevel.
            If doc Is Nothing Then Return
            _Root = doc.Root

            ' An abstractNum whose id does not parse is skipped. A lvl without ilvl counts as
            ' level 0, and a later duplicate key replaces the earlier one.
            For Each a As XElement In doc.Root.Elements(W + "abstractNum")
                Dim id = ToInt(WAttr(a, "abstractNumId"), -1)
                If id < 0 Then Continue For
                For Each l In a.Elements(W + "lvl")
                    Dim ilv = ToInt(WAttr(l, "ilvl"))
                    Levels(KeyOf(id, ilv)) = ReadLevel(l)
                Next
            Next

            For Each num In doc.Root.Elements(W + "num")
                Dim nid = ToInt(WAttr(num, "numId"), -1)
                Dim aref = ToInt(Val(num.Element(W + "abstractNumId")), -1)
                ' A num lacking a parseable numId or abstractNumId reference is ignored, overrides
                ' included.
                If nid < 0 OrElse aref < 0 Then Continue For
                AbstractOf(nid) = aref
                For Each lo In num.Elements(W + "lvlOverride")
                    Dim ilv = ToInt(WAttr(lo, "ilvl"))
                    Dim so = lo.Element(W + "startOverride") : If so IsNot Nothing Then Overrides_(KeyOf(nid, ilv)) = ToInt(Val(so), 1)
                    Dim lx = lo.Element(W + "lvl") : If lx IsNot Nothing Then Levels(KeyOf(10000 + nid, ilv)) = ReadLevel(lx)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Only elements that are present set a field. An unparsable start becomes 1, and an
        ''' unparsable lvlRestart becomes -1, which Visit treats as restarting.
        ''' </summary>
        Private Shared Function ReadLevel(l As XElement) As NumLevel
            Dim n As New NumLevel()
            Dim f = l.Element(W + "numFmt")
            Dim t = l.Element(W + "lvlText")
            Dim st = l.Element(W + "start")
            Dim rs = l.Element(W + "lvlRestart")
            If f IsNot Nothing Then n.Format = Val(f)
            If t IsNot Nothing Then n.Text = Val(t)
            If st IsNot Nothing Then n.Start = ToInt(Val(st), 1)
            If rs IsNot Nothing Then n.Restart = ToInt(Val(rs), -1)
            Return n
        End Function

        Public Function Knows(numId As Integer) As Boolean
            Return AbstractOf.ContainsKey(numId)
        End Function

        ''' <summary>
        ''' Tries the num's own override level, then its abstract level, then a default NumLevel, so
        ''' callers never get Nothing.
        ''' </summary>
        Public Function LevelOf(numId As Integer, ilvl As Integer) As NumLevel
            Dim l As NumLevel = Nothing
            If Levels.TryGetValue(KeyOf(10000 + numId, ilvl), l) Then Return l
            Dim a As Integer : If AbstractOf.TryGetValue(numId, a) AndAlso Levels.TryGetValue(KeyOf(a, ilvl), l) Then Return l
            Return New NumLevel()
        End Function

        ''' <summary>
        ''' Unknown numIds and levels outside 0..9 give 1 and leave every counter untouched.
        ''' </summary>
        Public Function Visit(numId As Integer, ilvl As Integer) As Integer
            Dim abs As Integer
            If Not AbstractOf.TryGetValue(numId, abs) Then Return 1
            If ilvl < 0 OrElse ilvl > 9 Then Return 1
            Dim cs As Integer() = Nothing
            If Not Counters.TryGetValue(abs, cs) Then
                ' Seeded once per abstract, from the levels of whichever numId reaches it first,
                ' at Start - 1 so the first increment yields Start.
                cs = New Integer(9) {}
                For i = 0 To 9 : cs(i) = LevelOf(numId, i).Start - 1
                Next
                Counters(abs) = cs
            End If

            Dim k As Long = KeyOf(numId, ilvl), so As Integer
            ' Applied.Add is True only the first time, so the override value minus one is set just
            ' before the first increment.
            If Overrides_.TryGetValue(k, so) AndAlso Applied.Add(k) Then cs(ilvl) = so - 1
            cs(ilvl) += 1
            ' Deeper levels with a nonzero Restart fall back to Start - 1. With levels 0 and 1
            ' starting at 1 and level 1 restarting, visits to levels 0, 1, 1, 0, 1 return 1, 1, 2,
            ' 2, 1.
            For j = ilvl + 1 To 9
                Dim l As NumLevel = LevelOf(numId, j)
                If l.Restart <> 0 Then cs(j) = l.Start - 1
            Next
            Return cs(ilvl)
        End Function

        Public Function IsOrdered(numId As Integer, ilvl As Integer) As Boolean
            Return Not LevelOf(numId, ilvl).IsBullet
        End Function

        ''' <summary>
        ''' Gives an HTML ol type value. Decimal and every format not listed give "1".
        ''' </summary>
        Public Function TypeAttr(numId As Integer, ilvl As Integer) As String
            Select Case LevelOf(numId, ilvl).Format
                Case "lowerLetter" : Return "a"
                Case "upperLetter" : Return "A"
                Case "lowerRoman" : Return "i"
                Case "upperRoman" : Return "I"
                Case Else : Return "1"
            End Select
        End Function

        ''' <summary>
        ''' Gives a CSS list-style-type chosen by the first character of lvlText. Empty text gives
        ''' "none". Otherwise the whole text becomes a quoted CSS string with its quotes stripped
        ''' and a space added, so "-" gives "- " in quotes.
        ''' </summary>
        Public Function BulletStyle(numId As Integer, ilvl As Integer) As String
            Dim t = LevelOf(numId, ilvl).Text
            If t = "" Then Return "none"
            Select Case t(0)
                Case ChrW(&H2022), ChrW(&HF0B7) : Return "disc"
                Case "o"c : Return "circle"
                Case ChrW(&H25AA), ChrW(&HF0A7), ChrW(&HF0FC) : Return "square"
            End Select
            If t(0) >= ChrW(&HF000) AndAlso t(0) <= ChrW(&HF0FF) Then Return "disc"
            Return """" & t.Replace("""", "") & " """
        End Function

        ''' <summary>
        ''' decimalZero pads to at least two digits, so 7 gives "07" and 123 stays "123". Unknown
        ''' formats give plain decimal.
        ''' </summary>
        Public Shared Function FormatNumber_(n As Integer, fmt As String) As String
            Select Case fmt
                Case "upperRoman" : Return Roman(n).ToUpperInvariant()
                Case "lowerRoman" : Return Roman(n)
                Case "upperLetter" : Return Letters(n, "A"c)
                Case "lowerLetter" : Return Letters(n, "a"c)
                Case "chicago" : Return Chicago(n)
                Case "decimalZero" : Return n.ToString("00")
                Case Else : Return n.ToString()
            End Select
        End Function

        ''' <summary>
        ''' Greedy subtractive conversion: 1994 takes m, cm, xc, iv for "mcmxciv". Zero, negatives
        ''' and 4000 upward stay decimal.
        ''' </summary>
        Private Shared Function Roman(n As Integer) As String
            If n <= 0 OrElse n >= 4000 Then Return n.ToString()
            Dim vals = New Integer() {1000, 900, 500, 400, 100, 90, 50, 40, 10, 9, 5, 4, 1}
            Dim syms = New String() {"m", "cm", "d", "cd", "c", "xc", "l", "xl", "x", "ix", "v", "iv", "i"}
            Dim sb As New Text.StringBuilder()
            For i = 0 To vals.Length - 1
                Do While n >= vals(i) : sb.Append(syms(i)) : n -= vals(i) : Loop
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Letters repeat instead of carrying: 1 gives "a", 26 "z", 27 "aa" and 28 "bb", since
        ''' repeat = 27 \ 26 + 1 = 2 and the letter is a + 27 Mod 26.
        ''' </summary>
        Private Shared Function Letters(n As Integer, a As Char) As String
            If n <= 0 Then Return n.ToString()

            Dim repeat = (n - 1) \ 26 + 1
            Dim c = ChrW(AscW(a) + ((n - 1) Mod 26))
            Return New String(c, repeat)
        End Function

        ''' <summary>
        ''' Cycles through the four marks in s, adding one copy per pass: 1 to 4 give each mark
        ''' once, and 5 gives "**".
        ''' </summary>
        Private Shared Function Chicago(n As Integer) As String
            Dim s = New String() {"*", ChrW(&H2020), ChrW(&H2021), ChrW(&HA7)}
            If n <= 0 Then Return n.ToString()
            Return String.Concat(Enumerable.Repeat(s(((n - 1) Mod 4)), (n - 1) \ 4 + 1))
        End Function

    End Class

End Namespace
