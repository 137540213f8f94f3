''' <summary>One loose page pulled off disk, queued to be ordered and laid out.</summary>
Public NotInheritable Class OrderEntry
	''' <summary>The source file path, the key an order map carries a page position under.</summary>
	Public Path As String = ""
	''' <summary>The page title, the page front matter Title or the file own name.</summary>
	Public Title As String = ""
	''' <summary>The position an Order variable set on the page, zero when none appoints one.</summary>
	Public PageOrder As Integer
	''' <summary>The date read from the page Date and Time front matters, MinValue when none had one.</summary>
	Public Dated As Date = Date.MinValue
	''' <summary>The holder a driver carries its own data through the sort.</summary>
	Public Tag As Object = Nothing

	''' <summary>Makes a blank entry for New to fill.</summary>
	Public Sub New()
	End Sub

	''' <summary>Makes an entry already holding its key, title, placed order, date, and tag.</summary>
	Public Sub New(NewPath As String, NewTitle As String, NewPageOrder As Integer, NewDated As Date, NewTag As Object)
		' A Nothing path or title becomes an empty string. The sort comparisons only ever see
		' text from this constructor, never Nothing.
		Path = If(NewPath, "")
		Title = If(NewTitle, "")
		PageOrder = NewPageOrder
		Dated = NewDated
		Tag = NewTag
	End Sub
End Class
