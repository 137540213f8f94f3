' Reads pixel width and height from raw image bytes: the first two bytes pick one of four header
' layouts, three read fixed offsets and one walks marker segments until a frame marker. Unmatched,
' short or malformed input (including Nothing) gives 100 by 100.
Namespace WordHtml
Friend NotInheritable Class ImageSize
    Public Shared Function Of_(b As Byte()) As Size_
        Try
            ' Big-endian 32-bit fields: bytes 0,0,1,0 at offsets 16 to 19 give width 256.
            If b.Length > 24 AndAlso b(0) = 137 AndAlso b(1) = 80 Then Return New Size_ With {.W = CInt(b(16)) << 24 Or CInt(b(17)) << 16 Or CInt(b(18)) << 8 Or b(19), .H = CInt(b(20)) << 24 Or CInt(b(21)) << 16 Or CInt(b(22)) << 8 Or b(23)}
            If b.Length > 10 AndAlso b(0) = 71 AndAlso b(1) = 73 Then Return New Size_ With {.W = b(6) Or CInt(b(7)) << 8, .H = b(8) Or CInt(b(9)) << 8}
            ' Abs keeps a negative stored height positive.
            If b.Length > 26 AndAlso b(0) = 66 AndAlso b(1) = 77 Then Return New Size_ With {.W = BitConverter.ToInt32(b, 18), .H = Math.Abs(BitConverter.ToInt32(b, 22))}
            If b.Length > 4 AndAlso b(0) = 255 AndAlso b(1) = 216 Then
                Dim p = 2
                While p + 9 < b.Length
                    If b(p) <> 255 Then p += 1 : Continue While
                    Dim m = b(p + 1)
                    If m >= 192 AndAlso m <= 207 AndAlso m <> 196 AndAlso m <> 200 AndAlso m <> 204 Then Return New Size_ With {.H = CInt(b(p + 5)) << 8 Or b(p + 6), .W = CInt(b(p + 7)) << 8 Or b(p + 8)}
                    ' Jumps the two marker bytes plus the big-endian segment length.
                    p += 2 + (CInt(b(p + 2)) << 8 Or b(p + 3))
                End While
            End If
        Catch ex As Exception
        End Try
        Return New Size_ With {.W = 100, .H = 100}
    End Function
End Class
End Namespace
