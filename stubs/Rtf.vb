' Stands in for Word, a host program that no machine here has: the stand-in's own RTF, which
' Copy puts on the clipboard, Paste reads back and files are saved in. It keeps text, hidden
' text (\v), fields (\field, \fldinst, \fldrslt), bookmarks (\bkmkstart, \bkmkend), document
' variables (\docvar), custom properties (\userprops) and pictures, as the file name of each.
Namespace Microsoft.Office.Interop.Word

    ' What a piece of RTF holds: characters, bookmarks over them, variables and properties.
    Friend Class RtfContent
        Friend ReadOnly Cells As New List(Of StoryChar)
        Friend ReadOnly Marks As New List(Of Tuple(Of String, Integer, Integer))
        Friend ReadOnly Variables As New List(Of KeyValuePair(Of String, String))
        Friend ReadOnly Properties As New List(Of KeyValuePair(Of String, String))
    End Class

    Friend Module Rtf

        Private Function Escape(ByVal s As String) As String
            Dim sb As New Text.StringBuilder()
            For Each c As Char In s
                Select Case c
                    Case "\"c, "{"c, "}"c
                        sb.Append("\"c).Append(c)
                    Case vbCr(0)
                        sb.Append("\par ")
                    Case vbTab(0)
                        sb.Append("\tab ")
                    Case ChrW(11)
                        sb.Append("\line ")
                    Case Else
                        If AscW(c) > 127 OrElse AscW(c) < 32 Then
                            sb.Append("\u").Append(CShort(AscW(c) - If(AscW(c) > 32767, 65536, 0))).Append("?"c)
                        Else
                            sb.Append(c)
                        End If
                End Select
            Next
            Return sb.ToString()
        End Function

        ' Writes [s, e) of the story with the bookmarks that lie wholly in it; a whole
        ' document also keeps its variables and custom properties.
        Friend Function Write(ByVal doc As Document, ByVal s As Integer, ByVal e As Integer, ByVal whole As Boolean) As String
            Dim sb As New Text.StringBuilder("{\rtf1\ansi\deff0")
            If whole Then
                For Each kv As KeyValuePair(Of String, String) In doc.VariableValues
                    sb.Append("{\*\docvar {").Append(Escape(kv.Key)).Append("}{").Append(Escape(kv.Value)).Append("}}")
                Next
                sb.Append("{\*\userprops")
                For Each p As Office.Core.DocumentProperty In doc.Properties.List
                    sb.Append("{\propname ").Append(Escape(p.Name)).Append("}\proptype30{\staticval ").Append(Escape(CStr(p.Value))).Append("}")
                Next
                sb.Append("}")
            Else
                sb.Append(" ")
            End If
            Dim marks As List(Of Bookmark) = doc.BookmarkList.Where(Function(b) s <= b.Anchor.S AndAlso b.Anchor.E <= e).ToList()
            Dim hidden As Boolean = False
            Dim saved As New Stack(Of Boolean)
            Dim openFields As Integer = 0
            For i As Integer = s To e
                For Each b As Bookmark In marks.Where(Function(x) x.Anchor.E = i AndAlso x.Anchor.S < i)
                    sb.Append("{\*\bkmkend ").Append(Escape(b.Name)).Append("}")
                Next
                For Each b As Bookmark In marks.Where(Function(x) x.Anchor.S = i)
                    sb.Append("{\*\bkmkstart ").Append(Escape(b.Name)).Append("}")
                    If b.Anchor.E = i Then sb.Append("{\*\bkmkend ").Append(Escape(b.Name)).Append("}")
                Next
                If i = e Then Exit For
                Dim c As StoryChar = doc.Cells(i)
                If c.Ch = Document.FieldSeparator AndAlso openFields = 0 Then Continue For
                If c.Ch = Document.FieldEnd AndAlso openFields = 0 Then Continue For
                If Document.IsHidden(c) <> hidden Then
                    hidden = Not hidden
                    sb.Append(If(hidden, "\v ", "\v0 "))
                End If
                Select Case c.Ch
                    Case Document.FieldBegin
                        saved.Push(hidden)
                        openFields += 1
                        sb.Append("{\field{\*\fldinst ")
                    Case Document.FieldSeparator
                        sb.Append("}{\fldrslt ")
                        hidden = saved.Peek()
                    Case Document.FieldEnd
                        openFields -= 1
                        sb.Append("}}")
                        hidden = saved.Pop()
                    Case Else
                        If TypeOf c.Tag Is InlineShape Then
                            ' A picture is written as this stub's own \standinpict group holding
                            ' only its file name, where Word writes a \pict group with the image
                            ' data.
                            sb.Append("{\*\standinpict ").Append(Escape(DirectCast(c.Tag, InlineShape).FileName)).Append("}")
                        Else
                            sb.Append(Escape(c.Ch))
                        End If
                End Select
            Next
            For i As Integer = 1 To openFields
                sb.Append("}}")
            Next
            Return sb.Append("}").ToString()
        End Function

        ' The state of one group: where its text goes and whether it is hidden.
        Private Class Group
            Friend Hidden As Boolean
            Friend Dest As String = ""
            Friend Text As New Text.StringBuilder()
            Friend SeparatorDone As Boolean

            Friend Function Inner() As Group
                Return New Group With {.Hidden = Hidden, .Dest = If(Dest = "docvar", "docvarpart", If(Dest = "userprops" OrElse Dest = "field", "", Dest))}
            End Function
        End Class

        Friend Function Read(ByVal rtf As String) As RtfContent
            Dim content As New RtfContent()
            Dim starts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim docvar As New List(Of String)
            Dim propName As String = ""
            Dim stack As New Stack(Of Group)
            Dim g As New Group()
            Dim skipFallback As Boolean = False
            Dim i As Integer = 0
            Dim addChar As Action(Of Char) =
                Sub(ch As Char)
                    If g.Dest = "" Then
                        Dim c As New StoryChar(ch, Nothing)
                        If g.Hidden Then c.Format("Hidden") = -1
                        content.Cells.Add(c)
                    Else
                        g.Text.Append(ch)
                    End If
                End Sub
            While i < rtf.Length
                Dim ch As Char = rtf(i)
                i += 1
                If ch = "{"c Then
                    stack.Push(g)
                    g = g.Inner()
                ElseIf ch = "}"c Then
                    Dim closed As Group = g
                    If stack.Count = 0 Then Exit While
                    g = stack.Pop()
                    Dim text As String = closed.Text.ToString()
                    Select Case closed.Dest
                        Case "bkmkstart"
                            starts(text) = content.Cells.Count
                        Case "bkmkend"
                            Dim st As Integer = If(starts.ContainsKey(text), starts(text), content.Cells.Count)
                            content.Marks.Add(Tuple.Create(text, st, content.Cells.Count))
                        Case "docvarpart"
                            docvar.Add(text)
                        Case "docvar"
                            If docvar.Count >= 2 Then content.Variables.Add(New KeyValuePair(Of String, String)(docvar(0), docvar(1)))
                            docvar.Clear()
                        Case "propname"
                            propName = text
                        Case "staticval"
                            content.Properties.Add(New KeyValuePair(Of String, String)(propName, text))
                        Case "standinpict"
                            Dim c As New StoryChar(Document.PictureChar, Nothing)
                            c.Tag = text
                            If g.Hidden Then c.Format("Hidden") = -1
                            content.Cells.Add(c)
                        Case "field"
                            If Not closed.SeparatorDone Then addChar(Document.FieldSeparator)
                            addChar(Document.FieldEnd)
                    End Select
                ElseIf ch = "\"c Then
                    Dim n As Char = If(i < rtf.Length, rtf(i), " "c)
                    If Not Char.IsLetter(n) Then
                        i += 1
                        ' The \* marker is only stepped over, so the text of an unknown starred
                        ' group enters the story, whereas Word skips starred groups it does not
                        ' know.
                        If n = "*"c Then Continue While
                        If n = "'"c Then
                            ' \'hh becomes the character with that code directly, while Word reads
                            ' the byte through the document's code page.
                            addChar(ChrW(Convert.ToInt32(rtf.Substring(i, 2), 16)))
                            i += 2
                        Else
                            addChar(n)
                        End If
                        Continue While
                    End If
                    Dim w0 As Integer = i
                    While i < rtf.Length AndAlso Char.IsLetter(rtf(i))
                        i += 1
                    End While
                    Dim word As String = rtf.Substring(w0, i - w0)
                    Dim a0 As Integer = i
                    If i < rtf.Length AndAlso rtf(i) = "-"c Then i += 1
                    While i < rtf.Length AndAlso Char.IsDigit(rtf(i))
                        i += 1
                    End While
                    Dim arg As String = rtf.Substring(a0, i - a0)
                    If i < rtf.Length AndAlso rtf(i) = " "c Then i += 1
                    ' Control words not listed here are ignored without making their group a
                    ' destination, so the text of a font or colour table would land in the story,
                    ' unlike in Word.
                    Select Case word
                        Case "par"
                            addChar(vbCr(0))
                        Case "tab"
                            addChar(vbTab(0))
                        Case "line"
                            addChar(ChrW(11))
                        Case "u"
                            addChar(ChrW(CInt(arg) And &HFFFF))
                            skipFallback = True
                        Case "v"
                            g.Hidden = (arg <> "0")
                        Case "field"
                            addChar(Document.FieldBegin)
                            g.Dest = "field"
                        Case "fldrslt"
                            stack.Peek().SeparatorDone = True
                            addChar(Document.FieldSeparator)
                        Case "bkmkstart", "bkmkend", "docvar", "propname", "staticval", "standinpict", "userprops"
                            g.Dest = word
                    End Select
                    If skipFallback AndAlso i < rtf.Length AndAlso rtf(i) = "?"c Then i += 1
                    skipFallback = False
                ElseIf ch <> vbCr(0) AndAlso ch <> vbLf(0) Then
                    addChar(ch)
                End If
            End While
            Return content
        End Function

    End Module

End Namespace
