Option Strict On

''' <summary>
'''     Which work is wanted on a name in a bulk renaming, kept as
'''     settings that can be written out and read in again, for the
'''     next time.
''' </summary>
Public NotInheritable Class BulkRules

    'Regular expression.
    ''' <summary>
    '''     True when a regular expression is applied to the name.
    ''' </summary>
    Public RegExOn As Boolean

    ''' <summary>
    '''     The pattern that is looked for.
    ''' </summary>
    Public RegExMatch As String = ""

    ''' <summary>
    '''     What a match is replaced with.
    ''' </summary>
    Public RegExReplace As String = ""

    ''' <summary>
    '''     True when the expression works on the name with its
    '''     extension, false on the name only.
    ''' </summary>
    Public RegExWithExtension As Boolean

    ''' <summary>
    '''     Whether the name is changed at all.
    ''' </summary>
    Public NameOn As Boolean

    ''' <summary> What is done with the name. </summary>
    Public NameMode As BulkNameMode = BulkNameMode.Keep

    ''' <summary>
    '''     What the name becomes, when it is made a new one.
    ''' </summary>
    Public NameText As String = ""

    'Finding something, and setting another thing in its place.
    ''' <summary>
    '''     Whether something is found in the name and replaced.
    ''' </summary>
    Public ReplaceOn As Boolean

    ''' <summary> What is found. </summary>
    Public ReplaceFind As String = ""

    ''' <summary> What is set in its place. </summary>
    Public ReplaceWith As String = ""

    ''' <summary>
    '''     True when the case of the letters must match.
    ''' </summary>
    Public ReplaceMatchCase As Boolean

    ''' <summary>
    '''     True when only the first find is replaced, false when all
    '''     are.
    ''' </summary>
    Public ReplaceFirstOnly As Boolean

    'Case of letters.
    ''' <summary> Whether the case of letters is changed. </summary>
    Public CaseOn As Boolean

    ''' <summary> How the case is changed. </summary>
    Public CaseMode As BulkCaseMode = BulkCaseMode.Same

    ''' <summary>
    '''     Words to be left as they are written when the case of
    '''     letters is changed.
    ''' </summary>
    Public CaseExceptions As String = ""

    'What is taken out.
    ''' <summary> Whether anything is taken out of the name. </summary>
    Public RemoveOn As Boolean

    ''' <summary>
    '''     How many of the first letters are taken out.
    ''' </summary>
    Public RemoveFirst As Integer

    ''' <summary>
    '''     How many of the last letters are taken out.
    ''' </summary>
    Public RemoveLast As Integer

    ''' <summary>
    '''     The place letters are taken out from.
    ''' </summary>
    Public RemoveFrom As Integer

    ''' <summary>
    '''     The place letters are taken out to.
    ''' </summary>
    Public RemoveTo As Integer

    ''' <summary>
    '''     Which letters are taken out of the name.
    ''' </summary>
    Public RemoveChars As String = ""

    ''' <summary>
    '''     Which words are taken out of the name.
    ''' </summary>
    Public RemoveWords As String = ""

    ''' <summary>
    '''     How the name is cropped.
    ''' </summary>
    Public CropMode As BulkCrop = BulkCrop.None

    ''' <summary>
    '''     The text the name is cropped at.
    ''' </summary>
    Public CropText As String = ""

    ''' <summary>
    '''     Whether digits are taken out of the name.
    ''' </summary>
    Public RemoveDigits As Boolean

    ''' <summary>
    '''     Whether high characters are taken out of the name.
    ''' </summary>
    Public RemoveHigh As Boolean

    ''' <summary>
    '''     Whether double spaces are made single.
    ''' </summary>
    Public RemoveDoubleSpaces As Boolean

    ''' <summary>
    '''     Whether a letter marked with an accent is made its plain
    '''     self.
    ''' </summary>
    Public RemoveAccents As Boolean

    ''' <summary>
    '''     Whether symbols are taken out of the name.
    ''' </summary>
    Public RemoveSymbols As Boolean

    ''' <summary> What is done with dots at the head of the name. </summary>
    Public LeadDots As BulkLeadDots = BulkLeadDots.None

    ''' <summary>
    '''     Whether spaces at the head and the tail of the name are
    '''     taken away.
    ''' </summary>
    Public RemoveTrim As Boolean

    'Moving part of the name.
    ''' <summary>
    '''     Whether part of the name is moved.
    ''' </summary>
    Public MoveOn As Boolean

    ''' <summary>
    '''     Which part of the name is moved.
    ''' </summary>
    Public MovePart As BulkMovePart = BulkMovePart.None

    ''' <summary> How many letters are moved. </summary>
    Public MoveCount As Integer = 1

    ''' <summary>
    '''     Where the part is moved to.
    ''' </summary>
    Public MoveTo As BulkMoveTo = BulkMoveTo.None

    ''' <summary>
    '''     The place it is moved to.
    ''' </summary>
    Public MovePosition As Integer = 1

    ''' <summary>
    '''     What is set beside the moved part; may be empty.
    ''' </summary>
    Public MoveSep As String = ""

    'Putting words in the name.
    ''' <summary>
    '''     Whether words are put in the name.
    ''' </summary>
    Public InsertOn As Boolean

    ''' <summary>
    '''     The words to go on the head of the name, empty when none.
    ''' </summary>
    Public InsertPrefix As String = ""

    ''' <summary>
    '''     The words to put in the name, empty when none.
    ''' </summary>
    Public InsertText As String = ""

    ''' <summary>
    '''     The place they are put at.
    ''' </summary>
    Public InsertAt As Integer

    ''' <summary>
    '''     The words to go on the end of the name.
    ''' </summary>
    Public InsertSuffix As String = ""

    ''' <summary>
    '''     Whether what is put in is kept apart from the words beside
    '''     it by a space.
    ''' </summary>
    Public InsertWordSpace As Boolean

    'A date in the name.
    ''' <summary>
    '''     True when a date is put in the name.
    ''' </summary>
    Public DateOn As Boolean

    ''' <summary>
    '''     Where the date is put.
    ''' </summary>
    Public DateMode As BulkPlace = BulkPlace.None

    ''' <summary>
    '''     The place the date is put at.
    ''' </summary>
    Public DateAt As Integer

    ''' <summary>
    '''     Which of the times kept with the thing is used.
    ''' </summary>
    Public DateType As BulkDateType = BulkDateType.Created

    ''' <summary>
    '''     In which order the year, month and day are written.
    ''' </summary>
    Public DateFormat As BulkDateFormat = BulkDateFormat.DMY

    ''' <summary>
    '''     What is put between the figures of a date; may be empty.
    ''' </summary>
    Public DateSep As String = "-"

    ''' <summary>
    '''     What is put between the date and the rest; may be empty.
    ''' </summary>
    Public DateSeg As String = " "

    ''' <summary>
    '''     A format of one's own for the date.
    ''' </summary>
    Public DateCustom As String = ""

    ''' <summary>
    '''     Whether the century is kept in the year.
    ''' </summary>
    Public DateCentury As Boolean = True

    ''' <summary>
    '''     How many days the date is moved into the past (a minus) or
    '''     the future.
    ''' </summary>
    Public DateOffsetDays As Integer

    'Folder names in the name.
    ''' <summary>
    '''     Whether names of the folders it is in are put in the name.
    ''' </summary>
    Public FolderOn As Boolean

    ''' <summary>
    '''     Where the folder names are put.
    ''' </summary>
    Public FolderMode As BulkFolderPlace = BulkFolderPlace.None

    ''' <summary>
    '''     What is put between the folder names; may be empty.
    ''' </summary>
    Public FolderSep As String = " "

    ''' <summary>
    '''     How many levels of folders are used.
    ''' </summary>
    Public FolderLevels As Integer = 1

    'A number in the name.
    ''' <summary>
    '''     Whether a number is put in the name.
    ''' </summary>
    Public NumberOn As Boolean

    ''' <summary>
    '''     Where the number is put.
    ''' </summary>
    Public NumberMode As BulkNumberPlace = BulkNumberPlace.None

    ''' <summary>
    '''     The place the number is put at.
    ''' </summary>
    Public NumberAt As Integer

    ''' <summary>
    '''     What number it starts from.
    ''' </summary>
    Public NumberStart As Integer = 1

    ''' <summary>
    '''     How far apart the numbers are, from one thing to the next.
    ''' </summary>
    Public NumberIncrement As Integer = 1

    ''' <summary>
    '''     To how many figures the number is padded.
    ''' </summary>
    Public NumberPad As Integer

    ''' <summary>
    '''     Which mark goes between the number and the rest.
    ''' </summary>
    Public NumberSep As String = " "

    ''' <summary>
    '''     After how many things the count starts again; zero when
    '''     it does not.
    ''' </summary>
    Public NumberBreak As Integer

    ''' <summary>
    '''     Whether a fresh count is started in each folder.
    ''' </summary>
    Public NumberPerFolder As Boolean

    ''' <summary> In which base the number is written. </summary>
    Public NumberBase As BulkBase = BulkBase.Decimal

    ''' <summary>
    '''     The case of the letters in the number.
    ''' </summary>
    Public NumberCase As BulkCaseMode = BulkCaseMode.Same

    'The extension.
    ''' <summary>
    '''     Whether the extension is changed.
    ''' </summary>
    Public ExtensionOn As Boolean

    ''' <summary> How the extension is changed. </summary>
    Public ExtensionMode As BulkExtensionMode = BulkExtensionMode.Same

    ''' <summary>
    '''     What the extension is changed to, when it is made a new one.
    ''' </summary>
    Public ExtensionText As String = ""

    'Which things are chosen.
    ''' <summary>
    '''     The mask the names are chosen by, <c>*</c> meaning any
    '''     number of letters and <c>?</c> meaning one.
    ''' </summary>
    Public FilterMask As String = "*"

    ''' <summary>
    '''     True when the mask must match the case of the letters.
    ''' </summary>
    Public FilterMatchCase As Boolean

    ''' <summary>
    '''     True when the mask is a regular expression.
    ''' </summary>
    Public FilterRegEx As Boolean

    ''' <summary> True when folders are chosen. </summary>
    Public FilterFolders As Boolean = True

    ''' <summary> True when files are chosen. </summary>
    Public FilterFiles As Boolean = True

    ''' <summary>
    '''     True when hidden things are chosen too.
    ''' </summary>
    Public FilterHidden As Boolean

    ''' <summary>
    '''     The least length of the name.
    ''' </summary>
    Public NameMin As Integer

    ''' <summary>
    '''     The greatest length of the name.
    ''' </summary>
    Public NameMax As Integer

    ''' <summary>
    '''     The least length of the full path.
    ''' </summary>
    Public PathMin As Integer

    ''' <summary>
    '''     The greatest length of the full path.
    ''' </summary>
    Public PathMax As Integer

    'Every public field, so that all settings can be copied, written
    'and read without code for each one.
    Private Shared ReadOnly Settings As Reflection.FieldInfo() =
        GetType(BulkRules).GetFields(Reflection.BindingFlags.Instance Or
                                     Reflection.BindingFlags.Public)

    ''' <summary>
    '''     A copy of every setting.
    ''' </summary>
    Public Function Copy() As BulkRules
        ' New BulkRules starts at the defaults, then every public instance field is copied
        ' over. All fields are Boolean, Integer, String or enum, so the copy shares nothing
        ' that can be changed in place. A field of a changeable kind added later would be
        ' shared between copies.
        Dim Other As New BulkRules()
        For Each Setting As Reflection.FieldInfo In Settings
            Setting.SetValue(Other, Setting.GetValue(Me))
        Next
        Return Other
    End Function

    ''' <summary>
    '''     True when any of the rules is switched on.
    ''' </summary>
    Public ReadOnly Property Says As Boolean
        Get
            ' The filter, length and path settings choose items and are not rules, so they do
            ' not count here. The Remove... and Crop settings count only through RemoveOn. A
            ' new rule group with its own On switch must be added here to count.
            Return RegExOn OrElse NameOn OrElse ReplaceOn OrElse
                CaseOn OrElse RemoveOn OrElse MoveOn OrElse InsertOn OrElse
                DateOn OrElse FolderOn OrElse NumberOn OrElse ExtensionOn
        End Get
    End Property

    ''' <summary>
    '''     The settings that differ from the defaults, as name=value
    '''     pairs joined by &amp;, so they can be kept for the next time.
    ''' </summary>
    Public Function ToText() As String
        ' Compared by written form against a fresh default, so only changed settings are kept.
        ' For example, NumberStart = 1 is left out, while NumberStart = 5 is written as
        ' NumberStart=5. DateSep set to empty, where the default is "-", is written as
        ' DateSep= with nothing after it.
        Dim Plain As New BulkRules()
        Dim Done As New List(Of String)
        For Each Setting As Reflection.FieldInfo In Settings
            Dim Saying As String = Written(Setting.GetValue(Me))
            If Saying <> Written(Setting.GetValue(Plain)) Then
                ' The value is escaped so that & or = inside text cannot break the pairs;
                ' ReplaceFind a&b is written as a%26b. Field names are plain identifiers and
                ' are not escaped.
                Done.Add(Setting.Name & "=" & Uri.EscapeDataString(Saying))
            End If
        Next
        ' Empty when every setting is at its default.
        Return String.Join("&", Done)
    End Function

    ''' <summary>
    '''     Settings read back from what ToText wrote; what cannot be
    '''     read keeps its default.
    ''' </summary>
    Public Shared Function FromText(Text As String) As BulkRules
        Dim Found As New BulkRules()
        ' Nothing, empty or blank text gives all defaults.
        If String.IsNullOrWhiteSpace(Text) Then Return Found
        For Each Pair As String In Text.Split("&"c)
            Dim Breaking As Integer = Pair.IndexOf("="c)
            ' A pair with no =, or with nothing before it, is skipped. Only the first =
            ' splits, so any later = stays in the value.
            If Breaking <= 0 Then Continue For
            ' Names must match exactly, case counting. An unknown name, such as a setting no
            ' longer kept, is skipped.
            Dim Setting As Reflection.FieldInfo =
                Settings.FirstOrDefault(Function(F) F.Name =
                Pair.Substring(0, Breaking))
            If Setting Is Nothing Then Continue For
            Try
                ' Unescaped before reading. Integer.Parse and Enum.Parse may throw, and the
                ' throw is caught below.
                Dim Saying As String = Uri.UnescapeDataString(
                    Pair.Substring(Breaking + 1))
                Setting.SetValue(Found, Read(Setting.FieldType, Saying))
            Catch Ex As Exception
                'A setting that cannot be read, as from an older version,
                'keeps its default rather than losing all the others.
            End Try
        Next
        Return Found
    End Function

    ''' <summary>
    '''     How a value is written by ToText.
    ''' </summary>
    Private Shared Function Written(Value As Object) As String
        ' A field holding Nothing is written as empty, the same as an empty string.
        If Value Is Nothing Then Return ""
        ' Booleans are written as 1 and 0, and integers in the invariant culture, so the text
        ' reads back the same under any regional settings.
        If TypeOf Value Is Boolean Then Return If(CBool(Value), "1", "0")
        If TypeOf Value Is Integer Then
            Return CInt(Value).ToString(
                System.Globalization.CultureInfo.InvariantCulture)
        End If
        ' Strings are written as they are, and enums by their member names, which Enum.Parse
        ' reads back.
        Return Value.ToString()
    End Function

    ''' <summary>
    '''     A value read back into the kind of the field it belongs to.
    ''' </summary>
    Private Shared Function Read(Kind As Type, Value As String) As Object
        ' Anything but 1 reads as False.
        If Kind Is GetType(Boolean) Then Return Value = "1"
        If Kind Is GetType(Integer) Then
            Return Integer.Parse(Value,
                System.Globalization.CultureInfo.InvariantCulture)
        End If
        If Kind Is GetType(String) Then Return Value
        ' Member names must match in case. A number in text is accepted too.
        If Kind.IsEnum Then Return [Enum].Parse(Kind, Value)
        ' Read handles only Boolean, Integer, String and enum. A field of any other kind is
        ' written but never read back, and FromText leaves it at its default.
        Throw New InvalidOperationException("unknown setting type")
    End Function

End Class
