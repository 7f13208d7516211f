' Stands in for Word, a host program that no machine here has: a range of the main story,
' whose bounds move as text is inserted or deleted around it, and its text, format and find.
Namespace Microsoft.Office.Interop.Word

    Public Class TextRetrievalMode
        Public Property IncludeHiddenText As Boolean
        Public Property IncludeFieldCodes As Boolean
    End Class

    Public Class Range
        Friend ReadOnly Doc As Document
        Private ReadOnly m_anchor As Anchor
        Private m_mode As New TextRetrievalMode()
        Private m_find As Find

        Friend Sub New(ByVal doc As Document, ByVal s As Integer, ByVal e As Integer)
            Me.Doc = doc
            m_anchor = doc.NewAnchor(s, e)
        End Sub

        Public Property Start As Integer
            Get
                Return m_anchor.S
            End Get
            Set(ByVal value As Integer)
                m_anchor.S = Doc.Clamp(value)
                If m_anchor.E < m_anchor.S Then m_anchor.E = m_anchor.S
            End Set
        End Property

        Public Property [End] As Integer
            Get
                Return m_anchor.E
            End Get
            Set(ByVal value As Integer)
                m_anchor.E = Doc.Clamp(value)
                If m_anchor.S > m_anchor.E Then m_anchor.S = m_anchor.E
            End Set
        End Property

        Public Sub SetRange(ByVal Start As Integer, ByVal [End] As Integer)
            m_anchor.S = Doc.Clamp(Start)
            m_anchor.E = Math.Max(m_anchor.S, Doc.Clamp([End]))
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return Doc
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Doc.Application
            End Get
        End Property

        Public ReadOnly Property StoryType As WdStoryType
            Get
                ' This stub always reports the main text story, whereas Word gives the story the
                ' range actually lies in, such as a header, footnote or comment.
                Return WdStoryType.wdMainTextStory
            End Get
        End Property

        ' A copy that Text reads and writes through; setting it takes a copy again.
        Public Property TextRetrievalMode As TextRetrievalMode
            Get
                Return m_mode
            End Get
            Set(ByVal value As TextRetrievalMode)
                m_mode = New TextRetrievalMode With {.IncludeHiddenText = value.IncludeHiddenText, .IncludeFieldCodes = value.IncludeFieldCodes}
            End Set
        End Property

        ' The text as Word gives it: without hidden text and field codes unless the mode
        ' includes them, and in capitals where the font says so.
        Public Property Text As String
            Get
                Dim mask As Boolean() = If(m_mode.IncludeFieldCodes, Nothing, Doc.CodeMask())
                Dim sb As New Text.StringBuilder()
                For i As Integer = m_anchor.S To m_anchor.E - 1
                    Dim c As StoryChar = Doc.Cells(i)
                    If mask IsNot Nothing AndAlso mask(i) Then Continue For
                    If Not m_mode.IncludeHiddenText AndAlso Document.IsHidden(c) Then Continue For
                    Dim caps As Object = Nothing
                    sb.Append(If(c.Format.TryGetValue("AllCaps", caps) AndAlso CInt(caps) <> 0, Char.ToUpper(c.Ch), c.Ch))
                Next
                Return sb.ToString()
            End Get
            Set(ByVal value As String)
                Dim p As Integer = m_anchor.S
                Doc.ReplaceText(p, m_anchor.E, If(value, ""))
                SetRange(p, p + If(value, "").Length)
            End Set
        End Property

        Public Function Duplicate() As Range
            Dim r As New Range(Doc, m_anchor.S, m_anchor.E)
            r.TextRetrievalMode = m_mode
            Return r
        End Function

        Public Function IsEqual(ByVal Range As Range) As Boolean
            Return Range IsNot Nothing AndAlso Range.Doc Is Doc AndAlso Range.Start = Start AndAlso Range.End = [End]
        End Function

        Public Function InRange(ByVal Range As Range) As Boolean
            Return Range IsNot Nothing AndAlso Range.Doc Is Doc AndAlso Range.Start <= Start AndAlso [End] <= Range.End
        End Function

        Public Sub Collapse(Optional ByVal Direction As Object = Nothing)
            If Direction IsNot Nothing AndAlso CInt(Direction) = WdCollapseDirection.wdCollapseEnd Then
                m_anchor.S = m_anchor.E
            Else
                m_anchor.E = m_anchor.S
            End If
        End Sub

        Public Sub InsertBefore(ByVal Text As String)
            Dim e As Integer = m_anchor.E
            Doc.InsertText(m_anchor.S, Text)
            SetRange(m_anchor.S, e + Text.Length)
        End Sub

        Public Sub InsertAfter(ByVal Text As String)
            Dim s As Integer = m_anchor.S
            Dim e As Integer = m_anchor.E
            Doc.InsertText(e, Text)
            SetRange(s, e + Text.Length)
        End Sub

        ' The paragraph mark replaces the range, which then holds it.
        Public Sub InsertParagraph()
            Me.Text = vbCr
        End Sub

        ''' <summary>
        ''' Unit and Count are ignored here. A collapsed range therefore deletes nothing and returns
        ''' 0, whereas Word deletes the given number of units after it. For a non-collapsed range
        ''' the stub returns 1 rather than Word's count of units deleted.
        ''' </summary>
        Public Function Delete(Optional ByVal Unit As Object = Nothing, Optional ByVal Count As Object = Nothing) As Integer
            Dim n As Integer = m_anchor.E - m_anchor.S
            Doc.DeleteCells(m_anchor.S, m_anchor.E)
            Return If(n > 0, 1, 0)
        End Function

        Public Sub [Select]()
            Doc.ActiveWindow.Selection.SetRange(m_anchor.S, m_anchor.E)
        End Sub

        Public Function MoveStart(Optional ByVal Unit As Object = Nothing, Optional ByVal Count As Object = Nothing) As Integer
            Dim target As Integer = MoveBy(m_anchor.S, Unit, Count)
            Dim moved As Integer = target - m_anchor.S
            m_anchor.S = target
            If m_anchor.E < target Then m_anchor.E = target
            Return moved
        End Function

        Public Function MoveEnd(Optional ByVal Unit As Object = Nothing, Optional ByVal Count As Object = Nothing) As Integer
            Dim target As Integer = MoveBy(m_anchor.E, Unit, Count)
            Dim moved As Integer = target - m_anchor.E
            m_anchor.E = target
            If m_anchor.S > target Then m_anchor.S = target
            Return moved
        End Function

        ' Where a bound at p comes to after Count units: characters, words or the story.
        Private Function MoveBy(ByVal p As Integer, ByVal unit As Object, ByVal count As Object) As Integer
            Dim n As Integer = If(count Is Nothing, 1, CInt(count))
            ' Only wdStory and wdWord get their own handling in this stub. Every other unit, such
            ' as wdParagraph, wdSentence or wdLine, falls through to Case Else and moves by single
            ' characters, unlike Word, which moves by that unit.
            Select Case If(unit Is Nothing, WdUnits.wdCharacter, CType(CInt(unit), WdUnits))
                Case WdUnits.wdStory
                    Return If(n > 0, Doc.StoryEnd, If(n < 0, 0, p))
                Case WdUnits.wdWord
                    Dim starts As List(Of Integer) = WordStarts()
                    For i As Integer = 1 To Math.Abs(n)
                        Dim q As Integer = p
                        p = If(n > 0, starts.Where(Function(x) x > q).DefaultIfEmpty(q).Min(), starts.Where(Function(x) x < q).DefaultIfEmpty(q).Max())
                    Next
                    Return p
                Case Else
                    Return Doc.Clamp(p + n)
            End Select
        End Function

        ' Where words start: a run of letters or digits, or one other character, together
        ' with the spaces after it; a paragraph mark is a word of its own.
        Private Function WordStarts() As List(Of Integer)
            Dim starts As New List(Of Integer) From {0}
            Dim cells As List(Of StoryChar) = Doc.Cells
            For i As Integer = 1 To cells.Count
                If i = cells.Count Then
                    starts.Add(i)
                    Exit For
                End If
                Dim c As Char = cells(i).Ch, b As Char = cells(i - 1).Ch
                If c = " "c OrElse c = vbTab(0) Then Continue For
                If Char.IsLetterOrDigit(c) AndAlso (Char.IsLetterOrDigit(b)) Then Continue For
                starts.Add(i)
            Next
            Return starts
        End Function

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        ' Characters of several highlights give wdUndefined, as in Word.
        Public Property HighlightColorIndex As WdColorIndex
            Get
                Dim first As Object = Font.GetValue("HighlightColorIndex", WdColorIndex.wdAuto)
                For i As Integer = m_anchor.S To m_anchor.E - 1
                    Dim v As Object = Nothing
                    If Not Doc.Cells(i).Format.TryGetValue("HighlightColorIndex", v) Then v = WdColorIndex.wdAuto
                    If CInt(v) <> CInt(first) Then Return WdColorIndex.wdUndefined
                Next
                Return CType(first, WdColorIndex)
            End Get
            Set(ByVal value As WdColorIndex)
                Font.SetValue("HighlightColorIndex", value)
            End Set
        End Property

        ' The bookmarks that overlap the range or, for a range that is not collapsed, begin at
        ' its end, an empty one lying in or at its bounds, and for a collapsed range those it
        ' lies in; ordered by where they start.
        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                Dim s As Integer = m_anchor.S, e As Integer = m_anchor.E
                Dim touched As List(Of Bookmark) = Doc.BookmarkList.Where(Function(b)
                                                                              Dim a As Anchor = b.Anchor
                                                                              If a.S = a.E Then Return s <= a.S AndAlso a.S <= e
                                                                              If s = e Then Return a.S <= s AndAlso s < a.E
                                                                              Return a.S <= e AndAlso a.E > s
                                                                          End Function).OrderBy(Function(b) b.Anchor.S).ThenBy(Function(b) b.Anchor.E).ToList()
                Return New Bookmarks(Doc, touched)
            End Get
        End Property

        Public ReadOnly Property Sections As Sections
            Get
                Return New Sections(Doc)
            End Get
        End Property

        ' The stand-in has no tables.
        Public Function Information(ByVal Type As WdInformation) As Object
            ' This stub answers False for every WdInformation type, whereas Word returns a value
            ' that depends on the type asked for, such as a page number, a line number or whether
            ' the range is in a table.
            Return False
        End Function

        Public ReadOnly Property Tables As IEnumerable
            Get
                ' The stub always gives empty collections here, even where Word would list the
                ' tables and cells that the range covers.
                Return New Table() {}
            End Get
        End Property

        Public ReadOnly Property Cells As IEnumerable
            Get
                Return New Cell() {}
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Doc, m_anchor.S, m_anchor.E)
            End Get
        End Property

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return New InlineShapes(Me)
            End Get
        End Property

        ' Puts the range on the clipboard as the stand-in's RTF, and as plain text.
        Public Sub Copy()
            Dim data As New System.Windows.Forms.DataObject()
            data.SetData(System.Windows.Forms.DataFormats.Rtf, Rtf.Write(Doc, m_anchor.S, m_anchor.E, False))
            data.SetData(System.Windows.Forms.DataFormats.UnicodeText, Me.Text)
            System.Windows.Forms.Clipboard.SetDataObject(data, True)
        End Sub

        ' The clipboard's RTF replaces the range, which then covers it.
        Public Sub Paste()
            Dim rtfText As String = CStr(System.Windows.Forms.Clipboard.GetData(System.Windows.Forms.DataFormats.Rtf))
            Replace(Rtf.Read(rtfText))
        End Sub

        ' A file that Document.Save wrote replaces the range, which then covers it; with a
        ' bookmark's name, only what that bookmark holds, the bookmark coming along.
        Public Sub InsertFile(ByVal FileName As String, Optional ByVal Range As Object = Nothing, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal Link As Object = Nothing, Optional ByVal Attachment As Object = Nothing)
            If Not IO.File.Exists(FileName) Then Throw New System.Runtime.InteropServices.COMException("The file cannot be found: " & FileName)
            Dim content As RtfContent = Rtf.Read(IO.File.ReadAllText(FileName))
            Dim name As String = If(TypeOf Range Is String, CStr(Range), "")
            If name <> "" Then
                Dim m As Tuple(Of String, Integer, Integer) = content.Marks.FirstOrDefault(Function(x) String.Equals(x.Item1, name, StringComparison.OrdinalIgnoreCase))
                If m Is Nothing Then Throw New System.Runtime.InteropServices.COMException("The bookmark does not exist: " & name)
                Dim part As New RtfContent()
                part.Cells.AddRange(content.Cells.GetRange(m.Item2, m.Item3 - m.Item2))
                part.Marks.AddRange(content.Marks.Where(Function(x) m.Item2 <= x.Item2 AndAlso x.Item3 <= m.Item3).Select(Function(x) Tuple.Create(x.Item1, x.Item2 - m.Item2, x.Item3 - m.Item2)))
                content = part
            End If
            Replace(content)
        End Sub

        ' Over the final paragraph mark, the content's last mark takes its place.
        Friend Sub Replace(ByVal content As RtfContent)
            Dim p As Integer = m_anchor.S
            If m_anchor.E >= Doc.Cells.Count AndAlso content.Cells.Count > 0 AndAlso content.Cells(content.Cells.Count - 1).Ch = vbCr(0) Then content.Cells.RemoveAt(content.Cells.Count - 1)
            Doc.DeleteCells(p, m_anchor.E)
            SetRange(p, p + Doc.InsertContent(p, content))
        End Sub

        Public ReadOnly Property Find As Find
            Get
                If m_find Is Nothing Then m_find = New Find(Me)
                Return m_find
            End Get
        End Property

        ' The visible characters, each as a range of one.
        Public ReadOnly Property Characters As Characters
            Get
                Dim mask As Boolean() = Doc.CodeMask()
                Dim list As New List(Of Range)
                For i As Integer = m_anchor.S To m_anchor.E - 1
                    If Not mask(i) AndAlso Not Document.IsHidden(Doc.Cells(i)) Then list.Add(New Range(Doc, i, i + 1))
                Next
                Return New Characters(list)
            End Get
        End Property
    End Class

    Public Class Characters
        Private ReadOnly m_list As List(Of Range)

        Friend Sub New(ByVal list As List(Of Range))
            m_list = list
        End Sub

        Public ReadOnly Property First As Range
            Get
                Return m_list.First()
            End Get
        End Property

        Public ReadOnly Property Last As Range
            Get
                Return m_list.Last()
            End Get
        End Property
    End Class

    ' The stand-in has no tables; the types exist for the code that walks them.
    Public Class Table
        Public ReadOnly Property Range As Range
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Public Class Cell
        Public ReadOnly Property Range As Range
            Get
                Return Nothing
            End Get
        End Property
    End Class

    ' A font over a range's characters, or the format that a Find looks for.
    Public Class Font
        ''' <summary>
        ''' Word takes unset character formatting from the document's styles. This stub instead uses
        ''' these fixed values, and 0 for anything not listed.
        ''' </summary>
        Private Shared ReadOnly Defaults As New Dictionary(Of String, Object) From {
            {"Name", "Times New Roman"}, {"Size", 12.0F}, {"Color", WdColor.wdColorAutomatic},
            {"UnderlineColor", WdColor.wdColorAutomatic}, {"Scaling", 100}}
        Private ReadOnly m_range As Range
        Friend ReadOnly Values As New Dictionary(Of String, Object)

        Friend Sub New(Optional ByVal range As Range = Nothing)
            m_range = range
        End Sub

        ' The first character's value; for a collapsed range that of text typed there.
        Friend Function GetValue(ByVal name As String, Optional ByVal def As Object = Nothing) As Object
            Dim v As Object = Nothing
            Dim fmt As Dictionary(Of String, Object) = Values
            If m_range IsNot Nothing Then
                Dim d As Document = m_range.Doc
                ' For a range that is not collapsed and has mixed formatting, this still takes the
                ' first character's value, whereas Word gives wdUndefined for a property that
                ' varies over the range.
                fmt = If(m_range.Start < m_range.End, d.Cells(m_range.Start).Format, d.FormatAt(m_range.Start))
            End If
            If fmt IsNot Nothing AndAlso fmt.TryGetValue(name, v) Then Return v
            If Defaults.TryGetValue(name, v) Then Return v
            Return If(def, 0)
        End Function

        Friend Sub SetValue(ByVal name As String, ByVal value As Object)
            If m_range Is Nothing Then
                Values(name) = value
            ElseIf m_range.Start = m_range.End Then
                m_range.Doc.SetTypingFormat(m_range.Start, name, value)
            Else
                m_range.Doc.SetFormat(m_range.Start, m_range.End, name, value)
            End If
        End Sub

        Public Property Hidden As Integer
            Get
                Return CInt(GetValue("Hidden"))
            End Get
            Set(ByVal value As Integer)
                SetValue("Hidden", value)
            End Set
        End Property

        Public Property Name As String
            Get
                Return CStr(GetValue("Name"))
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property

        Public Property AllCaps As Integer
            Get
                Return CInt(GetValue("AllCaps"))
            End Get
            Set(ByVal value As Integer)
                SetValue("AllCaps", value)
            End Set
        End Property

        Public Property Animation As WdAnimation
            Get
                Return CType(GetValue("Animation"), WdAnimation)
            End Get
            Set(ByVal value As WdAnimation)
                SetValue("Animation", value)
            End Set
        End Property

        Public Property Bold As Integer
            Get
                Return CInt(GetValue("Bold"))
            End Get
            Set(ByVal value As Integer)
                SetValue("Bold", value)
            End Set
        End Property

        Public Property Color As WdColor
            Get
                Return CType(GetValue("Color"), WdColor)
            End Get
            Set(ByVal value As WdColor)
                SetValue("Color", value)
            End Set
        End Property

        Public Property ColorIndex As WdColorIndex
            Get
                Return CType(GetValue("ColorIndex"), WdColorIndex)
            End Get
            Set(ByVal value As WdColorIndex)
                SetValue("ColorIndex", value)
            End Set
        End Property

        Public Property Emboss As Integer
            Get
                Return CInt(GetValue("Emboss"))
            End Get
            Set(ByVal value As Integer)
                SetValue("Emboss", value)
            End Set
        End Property

        Public Property Engrave As Integer
            Get
                Return CInt(GetValue("Engrave"))
            End Get
            Set(ByVal value As Integer)
                SetValue("Engrave", value)
            End Set
        End Property

        Public Property Italic As Integer
            Get
                Return CInt(GetValue("Italic"))
            End Get
            Set(ByVal value As Integer)
                SetValue("Italic", value)
            End Set
        End Property

        Public Property Position As Integer
            Get
                Return CInt(GetValue("Position"))
            End Get
            Set(ByVal value As Integer)
                SetValue("Position", value)
            End Set
        End Property

        Public Property Shadow As Integer
            Get
                Return CInt(GetValue("Shadow"))
            End Get
            Set(ByVal value As Integer)
                SetValue("Shadow", value)
            End Set
        End Property

        Public Property Size As Single
            Get
                Return CSng(GetValue("Size"))
            End Get
            Set(ByVal value As Single)
                SetValue("Size", value)
            End Set
        End Property

        Public Property SmallCaps As Integer
            Get
                Return CInt(GetValue("SmallCaps"))
            End Get
            Set(ByVal value As Integer)
                SetValue("SmallCaps", value)
            End Set
        End Property

        Public Property Spacing As Single
            Get
                Return CSng(GetValue("Spacing"))
            End Get
            Set(ByVal value As Single)
                SetValue("Spacing", value)
            End Set
        End Property

        Public Property StrikeThrough As Integer
            Get
                Return CInt(GetValue("StrikeThrough"))
            End Get
            Set(ByVal value As Integer)
                SetValue("StrikeThrough", value)
            End Set
        End Property

        Public Property Subscript As Integer
            Get
                Return CInt(GetValue("Subscript"))
            End Get
            Set(ByVal value As Integer)
                SetValue("Subscript", value)
            End Set
        End Property

        Public Property Superscript As Integer
            Get
                Return CInt(GetValue("Superscript"))
            End Get
            Set(ByVal value As Integer)
                SetValue("Superscript", value)
            End Set
        End Property

        Public Property Underline As WdUnderline
            Get
                Return CType(GetValue("Underline"), WdUnderline)
            End Get
            Set(ByVal value As WdUnderline)
                SetValue("Underline", value)
            End Set
        End Property

        Public Property UnderlineColor As WdColor
            Get
                Return CType(GetValue("UnderlineColor"), WdColor)
            End Get
            Set(ByVal value As WdColor)
                SetValue("UnderlineColor", value)
            End Set
        End Property

        Public Property Scaling As Integer
            Get
                Return CInt(GetValue("Scaling"))
            End Get
            Set(ByVal value As Integer)
                SetValue("Scaling", value)
            End Set
        End Property
    End Class

    Public Class Replacement
        Public Property Text As String = ""

        ''' <summary>
        ''' The body is empty, and Replacement has no Font. A replacement therefore never carries
        ''' formatting in this stub, unlike Word, where ClearFormatting resets the replacement
        ''' format.
        ''' </summary>
        Public Sub ClearFormatting()
        End Sub
    End Class

    ' Looks for text, format or both within its range; a match found without replacing
    ' becomes the range. A collapsed range looks on to the end of the story, or back to its
    ' start when searching backwards.
    Public Class Find
        Private ReadOnly m_range As Range
        Private ReadOnly m_font As New Font()
        Private ReadOnly m_replacement As New Replacement()

        Friend Sub New(ByVal range As Range)
            m_range = range
        End Sub

        Public Property Text As String = ""
        Public Property Forward As Boolean = True
        Public Property MatchCase As Boolean
        Public Property MatchWholeWord As Boolean
        Public Property MatchWildcards As Boolean
        Public Property MatchSoundsLike As Boolean
        Public Property MatchAllWordForms As Boolean
        Public Property Wrap As WdFindWrap
        Public Property Format As Boolean
        Public Property Found As Boolean

        Public ReadOnly Property Font As Font
            Get
                Return m_font
            End Get
        End Property

        Public ReadOnly Property Replacement As Replacement
            Get
                Return m_replacement
            End Get
        End Property

        Public Sub ClearFormatting()
            m_font.Values.Clear()
            Format = False
        End Sub

        Private Shared Function Given(ByVal arg As Object) As Boolean
            Return arg IsNot Nothing AndAlso Not TypeOf arg Is System.Reflection.Missing
        End Function

        ''' <summary>
        ''' Execute honours only FindText, MatchCase, Forward, Format, ReplaceWith and Replace, or
        ''' the matching properties. MatchWholeWord, MatchWildcards, MatchSoundsLike,
        ''' MatchAllWordForms, Wrap and the later arguments are ignored, both as arguments and as
        ''' properties, whereas Word applies them. As a result, wildcard patterns are searched for
        ''' as literal text.
        ''' </summary>
        Public Function Execute(Optional ByVal FindText As Object = Nothing, Optional ByVal MatchCase As Object = Nothing, Optional ByVal MatchWholeWord As Object = Nothing,
                                Optional ByVal MatchWildcards As Object = Nothing, Optional ByVal MatchSoundsLike As Object = Nothing, Optional ByVal MatchAllWordForms As Object = Nothing,
                                Optional ByVal Forward As Object = Nothing, Optional ByVal Wrap As Object = Nothing, Optional ByVal Format As Object = Nothing,
                                Optional ByVal ReplaceWith As Object = Nothing, Optional ByVal Replace As Object = Nothing, Optional ByVal MatchKashida As Object = Nothing,
                                Optional ByVal MatchDiacritics As Object = Nothing, Optional ByVal MatchAlefHamza As Object = Nothing, Optional ByVal MatchControl As Object = Nothing) As Boolean
            Dim what As String = If(Given(FindText), CStr(FindText), Me.Text)
            Dim caseMatters As Boolean = If(Given(MatchCase), CBool(MatchCase), Me.MatchCase)
            Dim forwards As Boolean = If(Given(Forward), CBool(Forward), Me.Forward)
            Dim byFormat As Boolean = If(Given(Format), CBool(Format), Me.Format) AndAlso m_font.Values.Count > 0
            Dim replaceText As String = If(Given(ReplaceWith), CStr(ReplaceWith), m_replacement.Text)
            ' Only wdReplaceAll changes text in this stub. wdReplaceOne acts like wdReplaceNone
            ' and just selects the match, whereas Word replaces that first match.
            Dim mode As WdReplace = If(Given(Replace), CType(CInt(Replace), WdReplace), WdReplace.wdReplaceNone)

            Dim doc As Document = m_range.Doc
            Dim s As Integer = m_range.Start, e As Integer = m_range.End
            If s = e Then
                If forwards Then e = doc.StoryEnd Else s = 0
            End If
            Dim matches As List(Of Integer()) = FindAll(doc, s, e, If(what, ""), caseMatters, byFormat)
            Found = matches.Count > 0
            If Not Found Then Return False
            If mode = WdReplace.wdReplaceAll Then
                ' Replacing runs from the last match backwards, so the earlier offsets in matches
                ' stay valid while later text grows or shrinks.
                For Each m As Integer() In Enumerable.Reverse(matches)
                    doc.ReplaceText(m(0), m(1), If(replaceText, ""))
                Next
                Return True
            End If
            Dim hit As Integer() = If(forwards, matches.First(), matches.Last())
            m_range.SetRange(hit(0), hit(1))
            Return True
        End Function

        ' Each match as {start, end}: the text where it is given, in characters that all have
        ' the format looked for; with no text, each run of characters in that format.
        Private Function FindAll(ByVal doc As Document, ByVal s As Integer, ByVal e As Integer, ByVal what As String, ByVal caseMatters As Boolean, ByVal byFormat As Boolean) As List(Of Integer())
            Dim fits As Func(Of Integer, Boolean) = Function(i) Not byFormat OrElse m_font.Values.All(Function(kv) HasValue(doc.Cells(i), kv.Key, kv.Value))
            Dim found As New List(Of Integer())
            Dim i0 As Integer = s
            If what.Length = 0 Then
                If Not byFormat Then Return found
                While i0 < e
                    If fits(i0) Then
                        Dim j As Integer = i0
                        While j < e AndAlso fits(j)
                            j += 1
                        End While
                        found.Add(New Integer() {i0, j})
                        i0 = j
                    Else
                        i0 += 1
                    End If
                End While
                Return found
            End If
            Dim hay As String = New String(doc.Cells.Skip(s).Take(e - s).Select(Function(c) c.Ch).ToArray())
            Dim cmp As StringComparison = If(caseMatters, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim k As Integer = hay.IndexOf(what, cmp)
            While k >= 0
                Dim a As Integer = s + k
                If Enumerable.Range(a, what.Length).All(fits) Then found.Add(New Integer() {a, a + what.Length})
                ' The search resumes after the whole match. Overlapping matches are never
                ' reported; for example, "aa" in "aaa" is found once, at offset 0.
                k = hay.IndexOf(what, k + Math.Max(1, what.Length), cmp)
            End While
            Return found
        End Function

        Private Shared Function HasValue(ByVal c As StoryChar, ByVal name As String, ByVal want As Object) As Boolean
            Dim v As Object = Nothing
            If Not c.Format.TryGetValue(name, v) Then v = 0
            If name = "Hidden" Then Return (CInt(v) <> 0) = (CInt(want) <> 0)
            Return Object.Equals(v, want)
        End Function
    End Class

End Namespace
