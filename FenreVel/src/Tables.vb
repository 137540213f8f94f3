''' <summary>
''' Describes the layout of a delimited table file: delimiter, encoding, line ending and whether the
''' last line ends with a line break. ForPath derives the delimiter from a path, Clone copies all
''' four settings, and TableFileRead pairs a loaded table with its format.
''' </summary>
Public NotInheritable Class TableFileFormat

	Public Property Delimiter As Char = ","c

	Public Property Encoding As TableEncoding = TableEncoding.Utf8

	Public Property LineEnd As String = vbCrLf

	Public Property EndsWithLine As Boolean = True

	Public Shared Function ForPath(FilePath As String) As TableFileFormat

		' Only the delimiter depends on the path; encoding, line end and the final line break keep
		' their defaults.
		Return New TableFileFormat With {.Delimiter = Table_Basic.DelimiterFor(FilePath)}

	End Function

	Public Function Clone() As TableFileFormat

		Return New TableFileFormat With {.Delimiter = Delimiter, .Encoding = Encoding, .LineEnd = LineEnd, .EndsWithLine = EndsWithLine}

	End Function

End Class

Public NotInheritable Class TableFileRead

	Public ReadOnly Property Table As Table_Basic
	Public ReadOnly Property Format As TableFileFormat

	Public Sub New(Table As Table_Basic, Format As TableFileFormat)

		_Table = Table
		_Format = Format

	End Sub

End Class
