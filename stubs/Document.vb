' Stands in for Word, a host program that no machine here has: a document held in memory.
' The main story is a list of characters, each with its own format; a field's marker,
' code and result characters and a picture's character lie in it as Word lays them out.
' Every range, bookmark and the selection keep an anchor that moves as text is inserted
' or deleted before or inside it.
Namespace Microsoft.Office.Interop.Word

    Friend Class StoryChar
        Friend Ch As Char
        Friend Format As Dictionary(Of String, Object)
        ' The Field at its start marker, the InlineShape at its picture character.
        Friend Tag As Object

        Friend Sub New(ByVal c As Char, ByVal fmt As Dictionary(Of String, Object))
            Ch = c
            Format = If(fmt Is Nothing, New Dictionary(Of String, Object), New Dictionary(Of String, Object)(fmt))
        End Sub
    End Class

    Friend Class Anchor
        Friend S As Integer
        Friend E As Integer
    End Class

    Public Class Document
        Friend Const FieldBegin As Char = ChrW(19)
        Friend Const FieldSeparator As Char = ChrW(20)
        Friend Const FieldEnd As Char = ChrW(21)
        Friend Const PictureChar As Char = "/"c

        Friend ReadOnly Cells As New List(Of StoryChar)
        Friend ReadOnly BookmarkList As New List(Of Bookmark)
        Private ReadOnly m_anchors As New List(Of WeakReference(Of Anchor))
        Private ReadOnly m_undo As New Stack(Of Action)
        Private m_typingFormat As Dictionary(Of String, Object)
        Private m_typingAt As Integer = -1
        Private ReadOnly m_app As Application
        Private ReadOnly m_window As Window
        Private ReadOnly m_bookmarks As Bookmarks
        Private m_protected As Boolean
        Friend ReadOnly VariableValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Properties As New Office.Core.DocumentProperties()

        Friend Sub New(ByVal app As Application)
            m_app = app
            m_bookmarks = New Bookmarks(Me)
            Cells.Add(New StoryChar(vbCr(0), Nothing))
            m_window = New Window(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return m_app
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return m_window
            End Get
        End Property

        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                Return m_bookmarks
            End Get
        End Property

        Public ReadOnly Property StoryRanges As StoryRanges
            Get
                Return New StoryRanges(Me)
            End Get
        End Property

        Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
            Dim s As Integer = If(Start Is Nothing, 0, CInt(Start))
            Dim e As Integer = If([End] Is Nothing, Cells.Count, CInt([End]))
            Return New Range(Me, s, e)
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me, 0, Cells.Count)
            End Get
        End Property

        Public ReadOnly Property Variables As Variables
            Get
                Return New Variables(Me)
            End Get
        End Property

        ' Reached late-bound, as in Word.
        Public ReadOnly Property CustomDocumentProperties As Object
            Get
                Return Properties
            End Get
        End Property

        Public Property FullName As String = ""

        ' The format that the last SaveAs asked for.
        Public ReadOnly Property SaveFormat As Integer

        ' The stand-in writes its own RTF whatever the format asked for.
        Public Sub SaveAs(Optional ByVal FileName As Object = Nothing, Optional ByVal FileFormat As Object = Nothing)
            If FileName IsNot Nothing Then FullName = CStr(FileName)
            If FileFormat IsNot Nothing Then _SaveFormat = CInt(FileFormat)
            Save()
        End Sub

        Public Sub Save()
            IO.File.WriteAllText(FullName, Rtf.Write(Me, 0, Cells.Count, True), Text.Encoding.ASCII)
        End Sub

        ' Reads a file that Save wrote into this new document.
        Friend Sub Load(ByVal fileName As String)
            FullName = fileName
            Dim content As RtfContent = Rtf.Read(IO.File.ReadAllText(fileName))
            For Each kv As KeyValuePair(Of String, String) In content.Variables
                VariableValues(kv.Key) = kv.Value
            Next
            For Each kv As KeyValuePair(Of String, String) In content.Properties
                Properties.Add(kv.Key, False, Office.Core.MsoDocProperties.msoPropertyTypeString, kv.Value)
            Next
            Range().Replace(content)
            UndoClear()
        End Sub

        ' Inserts what a piece of RTF holds at p, with its bookmarks; returns its length.
        Friend Function InsertContent(ByVal p As Integer, ByVal content As RtfContent) As Integer
            For Each c As StoryChar In content.Cells
                If TypeOf c.Tag Is String Then c.Tag = New InlineShape(Me, c, CStr(c.Tag))
            Next
            InsertCells(p, content.Cells)
            For Each m As Tuple(Of String, Integer, Integer) In content.Marks
                Bookmarks.Add(m.Item1, Range(p + m.Item2, p + m.Item3))
            Next
            Return content.Cells.Count
        End Function

        ' Each document has its one window; there is nothing to bring to the front.
        Public Sub Activate()
        End Sub

        ' Undoes the last change of text or format.
        Public Sub Undo()
            If m_undo.Count > 0 Then m_undo.Pop().Invoke()
        End Sub

        Public Sub UndoClear()
            m_undo.Clear()
        End Sub

        ' The one section covers the whole story.
        Friend Property ProtectedForForms As Boolean
            Get
                Return m_protected
            End Get
            Set(ByVal value As Boolean)
                m_protected = value
            End Set
        End Property

        Friend ReadOnly Property StoryEnd As Integer
            Get
                Return Cells.Count
            End Get
        End Property

        Friend Function Clamp(ByVal p As Integer) As Integer
            Return Math.Max(0, Math.Min(p, Cells.Count))
        End Function

        Friend Function NewAnchor(ByVal s As Integer, ByVal e As Integer) As Anchor
            Dim a As New Anchor With {.S = Clamp(s), .E = Clamp(e)}
            If a.E < a.S Then a.E = a.S
            m_anchors.Add(New WeakReference(Of Anchor)(a))
            Return a
        End Function

        Private Iterator Function AllAnchors() As IEnumerable(Of Anchor)
            Dim a As Anchor = Nothing
            m_anchors.RemoveAll(Function(w) Not w.TryGetTarget(a))
            For Each w As WeakReference(Of Anchor) In m_anchors.ToArray()
                If w.TryGetTarget(a) Then Yield a
            Next
        End Function

        ' The format that text inserted at p takes: what a collapsed range at p was given,
        ' else that of the character before p, else that of the character at p.
        Friend Function FormatAt(ByVal p As Integer) As Dictionary(Of String, Object)
            If p = m_typingAt AndAlso m_typingFormat IsNot Nothing Then Return m_typingFormat
            If p > 0 AndAlso p <= Cells.Count Then Return Cells(p - 1).Format
            If Cells.Count > 0 Then Return Cells(0).Format
            Return Nothing
        End Function

        Friend Sub SetTypingFormat(ByVal p As Integer, ByVal name As String, ByVal value As Object)
            If p <> m_typingAt OrElse m_typingFormat Is Nothing Then
                Dim f As Dictionary(Of String, Object) = FormatAt(p)
                m_typingFormat = If(f Is Nothing, New Dictionary(Of String, Object), New Dictionary(Of String, Object)(f))
                m_typingAt = p
            End If
            m_typingFormat(name) = value
        End Sub

        Friend Function MakeCells(ByVal text As String, ByVal p As Integer) As List(Of StoryChar)
            Dim fmt As Dictionary(Of String, Object) = FormatAt(p)
            Return text.Select(Function(c) New StoryChar(c, fmt)).ToList()
        End Function

        ' Inserts cells at p; an anchor at or before p stays, one after it moves on.
        Friend Sub InsertCells(ByVal p As Integer, ByVal added As List(Of StoryChar), Optional ByVal record As Boolean = True)
            p = Clamp(p)
            Dim n As Integer = added.Count
            If n = 0 Then Return
            Cells.InsertRange(p, added)
            For Each a As Anchor In AllAnchors().Concat(BookmarkList.Select(Function(b) b.Anchor))
                If p < a.S Then a.S += n
                If p < a.E Then a.E += n
            Next
            m_typingAt = -1
            If record Then m_undo.Push(Sub() DeleteCells(p, p + n, False))
        End Sub

        Friend Sub InsertText(ByVal p As Integer, ByVal text As String)
            InsertCells(p, MakeCells(text, p))
        End Sub

        ' Replaces [p, q) with text in place: a bookmark that ended with the replaced text ends
        ' with the new text, one that began where it ends (a collapsed range too) begins right
        ' after it, one that lies wholly inside goes. Returns the new characters.
        Friend Function ReplaceText(ByVal p As Integer, ByVal q As Integer, ByVal text As String) As List(Of StoryChar)
            p = Clamp(p)
            q = Math.Max(p, Math.Min(Clamp(q), Cells.Count - 1))
            Dim endingAt As List(Of Anchor) = BookmarkList.Where(Function(b) p < q AndAlso b.Anchor.E = q).Select(Function(b) b.Anchor).ToList()
            Dim startingAt As List(Of Anchor) = BookmarkList.Where(Function(b) b.Anchor.S = q).Select(Function(b) b.Anchor).ToList()
            DeleteCells(p, q)
            Dim added As List(Of StoryChar) = MakeCells(text, p)
            InsertCells(p, added)
            Dim e As Integer = p + added.Count
            For Each a As Anchor In endingAt
                a.E = e
            Next
            For Each a As Anchor In startingAt
                a.S = e
                a.E = Math.Max(a.E, e)
            Next
            Return added
        End Function

        ' Deletes [p, q); the final paragraph mark stays. A bookmark that lies wholly
        ' inside goes with the text, as in Word.
        Friend Sub DeleteCells(ByVal p As Integer, ByVal q As Integer, Optional ByVal record As Boolean = True)
            p = Clamp(p)
            q = Math.Min(Clamp(q), Cells.Count - 1)
            If q <= p Then Return
            Dim removed As List(Of StoryChar) = Cells.GetRange(p, q - p)
            Cells.RemoveRange(p, q - p)
            For Each b As Bookmark In BookmarkList.ToArray()
                Dim a As Anchor = b.Anchor
                If p <= a.S AndAlso a.E <= q AndAlso Not (a.S = a.E AndAlso (a.S = p OrElse a.S = q)) Then b.Delete()
            Next
            Dim n As Integer = q - p
            For Each a As Anchor In AllAnchors().Concat(BookmarkList.Select(Function(b) b.Anchor))
                a.S = If(a.S <= p, a.S, If(a.S >= q, a.S - n, p))
                a.E = If(a.E <= p, a.E, If(a.E >= q, a.E - n, p))
            Next
            m_typingAt = -1
            If record Then m_undo.Push(Sub() InsertCells(p, removed, False))
        End Sub

        ' Sets one format value on [s, e), as one step that Undo takes back.
        Friend Sub SetFormat(ByVal s As Integer, ByVal e As Integer, ByVal name As String, ByVal value As Object)
            Dim old As New List(Of Tuple(Of StoryChar, Dictionary(Of String, Object)))
            For i As Integer = Clamp(s) To Clamp(e) - 1
                Dim c As StoryChar = Cells(i)
                old.Add(Tuple.Create(c, c.Format))
                c.Format = New Dictionary(Of String, Object)(c.Format)
                c.Format(name) = value
            Next
            m_undo.Push(Sub()
                            For Each t As Tuple(Of StoryChar, Dictionary(Of String, Object)) In old
                                t.Item1.Format = t.Item2
                            Next
                        End Sub)
        End Sub

        Friend Shared Function IsHidden(ByVal c As StoryChar) As Boolean
            Dim v As Object = Nothing
            Return c.Format.TryGetValue("Hidden", v) AndAlso CInt(v) <> 0
        End Function

        ' For each character, whether it is a field's marker or lies in a field's code.
        Friend Function CodeMask() As Boolean()
            Dim mask(Cells.Count - 1) As Boolean
            Dim inCode As New Stack(Of Boolean)
            For i As Integer = 0 To Cells.Count - 1
                Select Case Cells(i).Ch
                    Case FieldBegin
                        inCode.Push(True)
                        mask(i) = True
                    Case FieldSeparator
                        If inCode.Count > 0 Then inCode.Pop()
                        inCode.Push(False)
                        mask(i) = True
                    Case FieldEnd
                        If inCode.Count > 0 Then inCode.Pop()
                        mask(i) = True
                    Case Else
                        mask(i) = inCode.Contains(True)
                End Select
            Next
            Return mask
        End Function

    End Class

    ' The document's bookmarks, or those that a range touches ordered by where they start.
    ' Names are compared without regard to case, as in Word.
    Public Class Bookmarks
        Implements IEnumerable

        Private ReadOnly m_doc As Document
        Private ReadOnly m_inRange As List(Of Bookmark)

        Friend Sub New(ByVal doc As Document, Optional ByVal inRange As List(Of Bookmark) = Nothing)
            m_doc = doc
            m_inRange = inRange
        End Sub

        Private ReadOnly Property List As List(Of Bookmark)
            Get
                If m_inRange IsNot Nothing Then Return m_inRange
                Return m_doc.BookmarkList.OrderBy(Function(b) b.Name, StringComparer.OrdinalIgnoreCase).ToList()
            End Get
        End Property

        ' Adds a bookmark over Range, or moves the one that already has the name.
        Public Function Add(ByVal Name As String, Optional ByVal Range As Object = Nothing) As Bookmark
            Dim r As Range = If(Range Is Nothing, m_doc.Range(0, 0), DirectCast(Range, Range))
            Dim b As Bookmark = Find(m_doc.BookmarkList, Name)
            If b Is Nothing Then
                b = New Bookmark(m_doc, Name, New Anchor())
                m_doc.BookmarkList.Add(b)
            End If
            b.Anchor.S = r.Start
            b.Anchor.E = r.End
            Return b
        End Function

        Public Function Exists(ByVal Name As String) As Boolean
            Return Find(m_doc.BookmarkList, Name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As Bookmark
            Get
                Dim b As Bookmark = Find(List, CStr(Index))
                If b Is Nothing Then Throw New System.Runtime.InteropServices.COMException("The requested member of the collection does not exist.")
                Return b
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Private Shared Function Find(ByVal list As List(Of Bookmark), ByVal name As String) As Bookmark
            Return list.FirstOrDefault(Function(b) String.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class Bookmark
        Private ReadOnly m_doc As Document
        Private ReadOnly m_name As String
        Private m_deleted As Boolean
        Friend ReadOnly Anchor As Anchor

        Friend Sub New(ByVal doc As Document, ByVal name As String, ByVal a As Anchor)
            m_doc = doc
            m_name = name
            Anchor = a
        End Sub

        ' A deleted bookmark refuses to be read, as in Word.
        Private Sub CheckAlive()
            If m_deleted Then Throw New System.Runtime.InteropServices.COMException("Object has been deleted.")
        End Sub

        Public ReadOnly Property Name As String
            Get
                CheckAlive()
                Return m_name
            End Get
        End Property

        Public Property Start As Integer
            Get
                CheckAlive()
                Return Anchor.S
            End Get
            Set(ByVal value As Integer)
                CheckAlive()
                Anchor.S = m_doc.Clamp(value)
                If Anchor.E < Anchor.S Then Anchor.E = Anchor.S
            End Set
        End Property

        Public Property [End] As Integer
            Get
                CheckAlive()
                Return Anchor.E
            End Get
            Set(ByVal value As Integer)
                CheckAlive()
                Anchor.E = m_doc.Clamp(value)
                If Anchor.S > Anchor.E Then Anchor.S = Anchor.E
            End Set
        End Property

        Public ReadOnly Property Range As Range
            Get
                CheckAlive()
                Return New Range(m_doc, Anchor.S, Anchor.E)
            End Get
        End Property

        Public Sub Delete()
            CheckAlive()
            m_deleted = True
            m_doc.BookmarkList.Remove(Me)
        End Sub
    End Class

    ' The one section, which covers the whole story.
    Public Class Section
        Private ReadOnly m_doc As Document

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        Public Property ProtectedForForms As Boolean
            Get
                Return m_doc.ProtectedForForms
            End Get
            Set(ByVal value As Boolean)
                m_doc.ProtectedForForms = value
            End Set
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return m_doc.Range()
            End Get
        End Property
    End Class

    Public Class Sections
        Implements IEnumerable

        Private ReadOnly m_section As Section

        Friend Sub New(ByVal doc As Document)
            m_section = New Section(doc)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property First As Section
            Get
                Return m_section
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New Section() {m_section}.GetEnumerator()
        End Function
    End Class

    ' The stories of the document: the stand-in has only the main text story.
    Public Class StoryRanges
        Implements IEnumerable

        Private ReadOnly m_doc As Document

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return 1
            End Get
        End Property

        ' A story that the document does not have throws as Word does (0x800A1735).
        Default Public ReadOnly Property Item(ByVal Index As WdStoryType) As Range
            Get
                If Index <> WdStoryType.wdMainTextStory Then Throw New System.Runtime.InteropServices.COMException("The requested member of the collection does not exist.", -2146822347)
                Return m_doc.Range()
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New Range() {m_doc.Range()}.GetEnumerator()
        End Function
    End Class

End Namespace
