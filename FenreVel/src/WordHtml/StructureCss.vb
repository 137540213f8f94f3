' Supplies the fixed stylesheet for the HTML view as one shared string. It gives visible,
' on-screen-only styling to the markup the view uses for tables, highlights, tracked changes,
' comments, notes and breaks.
Namespace WordHtml

    ''' <summary> The stylesheet for the HTML view. It is kept here as a literal. It is sized for a screen,
    ''' never for the page; the printed page is the document's own business. </summary>
    Friend Module StructureCss

        ''' <summary>
        ''' The string is built once, on first use of the module, with one rule group per line
        ''' ending in vbCrLf. White-space pre-wrap on paragraphs, headings and items keeps repeated
        ''' spaces and line breaks visible, while ul and ol go back to normal so the gaps between
        ''' items stay hidden. A bare mark.highlight is yellow. A second class named after a
        ''' highlight colour, for example "mark highlight red", is a more specific selector and so
        ''' replaces that background. Comment headers show data-author and data-date through
        ''' ::before, and note labels come from data-label. Comment anchors become orange brackets,
        ''' and page or column breaks show small text labels.
        ''' </summary>
        Public ReadOnly Text As String =
            "p, h1, h2, h3, h4, h5, h6, li { white-space: pre-wrap; }" & vbCrLf &
            "ul, ol { white-space: normal; }" & vbCrLf &
            "table.w-table { border-collapse: collapse; }" & vbCrLf &
            "table.w-table td, table.w-table th { vertical-align: top; padding: 2pt 4pt; }" & vbCrLf &
            "table.bordered td, table.bordered th { border: 0.5pt solid #000; }" & vbCrLf &
            "mark.highlight { background: #ffff00; color: inherit; }" & vbCrLf &
            "mark.highlight.black { background: #000000; } mark.highlight.blue { background: #0000ff; } mark.highlight.cyan { background: #00ffff; }" & vbCrLf &
            "mark.highlight.darkblue { background: #000080; } mark.highlight.darkcyan { background: #008080; } mark.highlight.darkgray { background: #808080; }" & vbCrLf &
            "mark.highlight.darkgreen { background: #008000; } mark.highlight.darkmagenta { background: #800080; } mark.highlight.darkred { background: #800000; }" & vbCrLf &
            "mark.highlight.darkyellow { background: #808000; } mark.highlight.green { background: #00ff00; } mark.highlight.lightgray { background: #c0c0c0; }" & vbCrLf &
            "mark.highlight.magenta { background: #ff00ff; } mark.highlight.red { background: #ff0000; } mark.highlight.white { background: #ffffff; }" & vbCrLf &
            "ins.tracked-insertion, ins.tracked-move-to { color: #0a7a3a; text-decoration: underline; }" & vbCrLf &
            "del.tracked-deletion, del.tracked-move-from { color: #b3261e; text-decoration: line-through; }" & vbCrLf &
            "aside.comment { margin: 2pt 0 6pt 24pt; padding: 3pt 8pt; border-left: 3px solid #e0a030; background: #fff7e6; font: 9pt/1.3 'Segoe UI', sans-serif; color: #333; }" & vbCrLf &
            "aside.comment.reply { margin-left: 48pt; }" & vbCrLf &
            "aside.comment::before { content: attr(data-author) '  ' attr(data-date); display: block; font-size: 7.5pt; color: #8a6d3b; }" & vbCrLf &
            "aside.comment p { margin: 0 0 2pt 0; font: inherit; }" & vbCrLf &
            "data.comment-start::before { content: '['; color: #d98b00; }" & vbCrLf &
            "data.comment-end::before { content: ']'; color: #d98b00; }" & vbCrLf &
            "section.footnotes, section.endnotes { border-top: 1px solid #999; margin-top: 14pt; padding-top: 4pt; font-size: 9pt; }" & vbCrLf &
            "aside.footnote, aside.endnote { margin: 0 0 3pt 0; }" & vbCrLf &
            "aside.footnote::before, aside.endnote::before { content: attr(data-label); float: left; font-size: 7pt; vertical-align: super; margin-right: 4pt; }" & vbCrLf &
            "aside.footnote p, aside.endnote p { margin: 0; }" & vbCrLf &
            "sup.footnote-ref, sup.endnote-ref { color: #1a56b8; cursor: default; }" & vbCrLf &
            "span.w-x { border-bottom: 1px dotted #7a8cc0; background: #f1f4fb; font-size: 92%; }" & vbCrLf &
            "span.page-break::after { content: 'page break'; font-size: 7pt; color: #7a8cc0; }" & vbCrLf &
            "span.column-break::after { content: 'column break'; font-size: 7pt; color: #7a8cc0; }" & vbCrLf &
            "div.w-x.block { background: #f1f4fb; border-left: 3px solid #7a8cc0; padding: 2pt 6pt; }" & vbCrLf &
            ".section-break { border-bottom: 1px dashed #888; padding-bottom: 6pt; }" & vbCrLf &
            "img.picture { max-width: 100%; }" & vbCrLf

    End Module

End Namespace
