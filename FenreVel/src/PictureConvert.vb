Imports System.Drawing
Imports System.IO

Imports ImageMagick

''' <summary> The image conversion, the output format travels inside the file extension (JPEG, PNG, GIF, BMP, TIFF, WebP, AVIF, icon, Targa).
''' </summary>

Public NotInheritable Class PictureConvert

	''' <summary> One selectable output format of the edited save, the file extension that carries it, the presentation caption, the ImageMagick format behind it, whether the format is lossy and so takes a quality, and the aliases another extension must match to belong to it.
	''' </summary>

	Public NotInheritable Class Kind

		Public ReadOnly Extension As String
		Public ReadOnly Caption As String
		Public ReadOnly Format As MagickFormat
		Public ReadOnly Lossy As Boolean
		Public ReadOnly Aliases As String()

		Public Sub New(NewExtension As String, NewCaption As String, NewFormat As MagickFormat, NewLossy As Boolean, ParamArray NewAliases As String())

			Extension = NewExtension
			Caption = NewCaption
			Format = NewFormat
			Lossy = NewLossy
			' A null ParamArray becomes an empty array, so Claims can call Aliases.Any without a
			' null check.
			Aliases = If(NewAliases, Array.Empty(Of String)())

		End Sub

		''' <summary> Whether a file extension belongs to this format, the canonical extension or one of the aliases, ignoring the case.
		''' </summary>

		Public Function Claims(Extension_ As String) As Boolean

			' A path without a suffix gives an empty extension, which never matches any format.
			If String.IsNullOrEmpty(Extension_) Then Return False
			If Extension_.Equals(Extension, StringComparison.OrdinalIgnoreCase) Then Return True
			Return Aliases.Any(Function(A) A.Equals(Extension_, StringComparison.OrdinalIgnoreCase))

		End Function

	End Class

	''' <summary> The formats the saving offers, the icon container with several sizes is built by ToIcon.
	''' </summary>

	Public Shared ReadOnly Kinds As New List(Of Kind) From {
		New Kind(".jpg", "JPEG", MagickFormat.Jpeg, True, ".jpeg", ".jpe", ".jfif"),
		New Kind(".png", "PNG", MagickFormat.Png, False),
		New Kind(".gif", "GIF", MagickFormat.Gif, False),
		New Kind(".bmp", "Bitmap", MagickFormat.Bmp, False, ".dib"),
		New Kind(".tif", "TIFF", MagickFormat.Tiff, False, ".tiff"),
		New Kind(".webp", "WebP", MagickFormat.WebP, True),
		New Kind(".avif", "AVIF", MagickFormat.Avif, True),
		New Kind(".ico", "Icon", MagickFormat.Ico, False),
		New Kind(".tga", "Targa", MagickFormat.Tga, False)
	}

	''' <summary> The sizes the icon container carries, the classic windows icon set, every size is resized from the photo instead of from the bigger icon.
	''' </summary>

	Public Shared ReadOnly IconSizes As Integer() = New Integer() {256, 64, 48, 40, 32, 24, 16}

	''' <summary> The default lossy quality.
	''' </summary>

	Public Const DefaultQuality As Integer = 90

	Private Sub New()
	End Sub

	''' <summary> The format a full path of an output file selects, by its suffix, nothing when the suffix claims none.
	''' </summary>

	Public Shared Function KindOf(FullPath As String) As Kind

		Dim Extension = Path.GetExtension(If(FullPath, ""))
		' The first claiming format in list order wins, and the extension keeps its period, so
		' ".JPEG" selects JPEG.
		Return Kinds.FirstOrDefault(Function(K) K.Claims(Extension))

	End Function

	''' <summary> The format one extension selects, given with the period, nothing when it claims none.
	''' </summary>

	Public Shared Function ByExtension(Extension As String) As Kind

		' Unlike KindOf, the argument is used as given, so "jpg" without the period matches
		' nothing.
		Return Kinds.FirstOrDefault(Function(K) K.Claims(Extension))

	End Function

	''' <summary> Writes Source to Target in the format of the Target suffix, the writing passes a part file that replaces Target afterwards so an interrupted write leaves the older file intact, strip removes the metadata, and on failure the part file is removed and nothing is written.
	''' </summary>

	Public Shared Function Convert(Source As String, Target As String, Optional Quality As Integer = DefaultQuality, Optional Strip As Boolean = False) As Boolean

		Try

			Dim Wanted = KindOf(Target)
			' An unknown suffix returns False before Source is opened, so nothing is written.
			If Wanted Is Nothing Then Return False
			Using Stack As New MagickImage(Source)
				If Strip Then Stack.Strip()
				' Quality is clamped to 1..100, so 0 becomes 1 and 150 becomes 100; lossless
				' formats never set it.
				If Wanted.Lossy Then Stack.Quality = CUInt(Math.Max(1, Math.Min(100, Quality)))
				Dim Part = Target & ".part"
				' The format is passed explicitly because the ".part" suffix would not select it.
				Stack.Write(Part, Wanted.Format)
				' Overwriting is allowed, so an existing Target is replaced in one move.
				Net48.MoveFile(Part, Target, True)
			End Using
			Return File.Exists(Target)

		Catch Ex As Exception
			' A failing cleanup is swallowed so the answer stays False.
			Try : File.Delete(Target & ".part") : Catch : End Try
			Return False
		End Try

	End Function

	''' <summary> Writes the first frame of Source as a windows icon container to Target, one icon for every size, the photo is automatically oriented and padded to a transparent square, every size is resized from it, the writing passes a part file that replaces Target afterwards, and on failure the part file is removed and nothing is written.
	''' </summary>

	Public Shared Function ToIcon(Source As String, Target As String, Optional Sizes As IEnumerable(Of Integer) = Nothing) As Boolean

		Try

			' Sizes outside 1..256 and duplicates are dropped and the rest sorted largest first,
			' so {16, 300, 16, 48} becomes {48, 16}.
			Dim Sides = (If(Sizes, IconSizes).Where(Function(S) S >= 1 AndAlso S <= 256).Distinct().OrderByDescending(Function(S) S)).ToList()
			If Sides.Count = 0 Then Return False
			Using Stack As New MagickImageCollection(Source)
				If Stack.Count = 0 Then Return False
				' Only the first frame is used; the clone can be edited and disposed apart from
				' the collection.
				Using Atom = Stack(0).Clone()
					Atom.AutoOrient()
					'The translucent region stays transparent.
					Atom.Alpha(AlphaOption.Set)
					' The background colour fills the padding that Extent adds, so the padding
					' stays transparent.
					Atom.BackgroundColor = MagickColors.Transparent
					Dim Square As UInteger = Math.Max(Atom.Width, Atom.Height)
					' Pads centred to a square, so 300x200 becomes 300x300 with 50 transparent
					' rows above and below.
					If Atom.Width <> Atom.Height Then Atom.Extent(Square, Square, Gravity.Center)
					Using Icon As New MagickImageCollection()
						For Each Side In Sides
							' Each size clones the padded square, so every size comes from the
							' full image and never from a smaller result.
							Dim Edge = Atom.Clone()
							Edge.FilterType = FilterType.Lanczos
							' The input is square, so the result is exactly Side by Side.
							Edge.Resize(CUInt(Side), CUInt(Side))
							Edge.Depth = 8
							Icon.Add(Edge)
						Next
						Dim Part = Target & ".part"
						Icon.Write(Part, MagickFormat.Ico)
						Net48.MoveFile(Part, Target, True)
					End Using
				End Using
			End Using
			Return File.Exists(Target)

		Catch Ex As Exception
			Try : File.Delete(Target & ".part") : Catch : End Try
			Return False
		End Try

	End Function

	''' <summary> The still image a full path of an image decodes to, for display, nothing when the image is unreadable.
	''' </summary>

	Public Shared Function Decoded(FullPath As String) As Image

		Try

			If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then Return Nothing
			Using Stack As New MagickImage(FullPath)
				Stack.AutoOrient()
				' PNG goes through memory because Image.FromStream reads only GDI+ formats, and
				' PNG keeps the alpha channel.
				Stack.Format = MagickFormat.Png
				Using Buffer As New MemoryStream()
					Stack.Write(Buffer)
					' Rewinds after writing, otherwise FromStream would start reading at the end
					' of the stream.
					Buffer.Position = 0
					Using Decoder As Image = Image.FromStream(Buffer)
						' The copy stays valid after the decoder and stream are disposed, which an
						' image read straight from a stream does not.
						Return New Bitmap(Decoder)
					End Using
				End Using
			End Using

		Catch Ex As Exception
			Return Nothing
		End Try

	End Function

	''' <summary> The path beside Source with the extension of the wanted format.
	''' </summary>

	Public Shared Function Beside(Source As String, Wanted As Kind) As String

		Return Path.ChangeExtension(Source, Wanted.Extension)

	End Function

End Class
