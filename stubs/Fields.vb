' Stands in for Word, a host program that no machine here has: fields, pictures and document
' variables. A field lies in the text as Word lays it out, a begin marker, its code, a
' separator, its result and an end marker; its type is the first word of its code.
Namespace Microsoft.Office.Interop.Word

    Public Class Field
        Private ReadOnly m_doc As Document
        Friend ReadOnly Begin As StoryChar

        Friend Sub New(ByVal doc As Document, ByVal begin As StoryChar)
            m_doc = doc
            Me.Begin = begin
        End Sub

        ''' <summary>
        ''' ShowCodes and Locked are only stored here; in Word, ShowCodes switches the field between
        ''' showing its code and its result, and Locked stops the field from being updated.
        ''' </summary>
        Public Property ShowCodes As Boolean
        Public Property Locked As Boolean
        Public Property Data As String = ""

        ' The positions of the begin marker, the separator and the end marker.
        Friend Function Bounds() As Integer()
            Dim b As Integer = m_doc.Cells.IndexOf(Begin)
            If b < 0 Then Throw New System.Runtime.InteropServices.COMException("Object has been deleted.")
            Dim sep As Integer = -1, depth As Integer = 0
            For j As Integer = b To m_doc.Cells.Count - 1
                Select Case m_doc.Cells(j).Ch
                    Case Document.FieldBegin
                        depth += 1
                    Case Document.FieldSeparator
                        If depth = 1 AndAlso sep < 0 Then sep = j
                    Case Document.FieldEnd
                        depth -= 1
                        If depth = 0 Then Return New Integer() {b, If(sep < 0, j, sep), j}
                End Select
            Next
            Dim last As Integer = m_doc.Cells.Count - 1
            Return New Integer() {b, If(sep < 0, last, sep), last}
        End Function

        Private Function Part(ByVal s As Integer, ByVal e As Integer) As Range
            Dim r As New Range(m_doc, s, e)
            r.TextRetrievalMode.IncludeFieldCodes = True
            r.TextRetrievalMode.IncludeHiddenText = True
            Return r
        End Function

        Public ReadOnly Property Code As Range
            Get
                Dim p As Integer() = Bounds()
                Return Part(p(0) + 1, p(1))
            End Get
        End Property

        Public ReadOnly Property Result As Range
            Get
                Dim p As Integer() = Bounds()
                Return Part(Math.Min(p(1) + 1, p(2)), p(2))
            End Get
        End Property

        Public ReadOnly Property Type As WdFieldType
            Get
                Dim words As String() = Code.Text.Split(New Char() {" "c, """"c}, StringSplitOptions.RemoveEmptyEntries)
                Select Case If(words.Length = 0, "", words(0).ToUpperInvariant())
                    Case "SET"
                        Return WdFieldType.wdFieldSet
                    Case "DOCVARIABLE"
                        Return WdFieldType.wdFieldDocVariable
                    Case "ADDIN"
                        Return WdFieldType.wdFieldAddin
                    Case Else
                        ' Any other first word gives wdFieldEmpty here, whereas Word reports the
                        ' matching type, such as wdFieldDate for a DATE field.
                        Return WdFieldType.wdFieldEmpty
                End Select
            End Get
        End Property

        ' Removes the whole field, markers, code and result.
        Public Sub Delete()
            Dim p As Integer() = Bounds()
            m_doc.DeleteCells(p(0), p(2) + 1)
        End Sub
    End Class

    ' The fields of the document, or those that a range touches, in the order of the text.
    Public Class Fields
        Implements IEnumerable

        Private ReadOnly m_doc As Document
        Private ReadOnly m_list As List(Of Field)

        Friend Sub New(ByVal doc As Document, ByVal s As Integer, ByVal e As Integer)
            m_doc = doc
            m_list = New List(Of Field)
            For i As Integer = 0 To doc.Cells.Count - 1
                Dim c As StoryChar = doc.Cells(i)
                If c.Ch <> Document.FieldBegin Then Continue For
                If Not TypeOf c.Tag Is Field Then c.Tag = New Field(doc, c)
                Dim f As Field = DirectCast(c.Tag, Field)
                If i < e AndAlso f.Bounds()(2) + 1 > s Then m_list.Add(f)
            Next
        End Sub

        ' The field replaces the range: its code is the type's keyword and Text; a document
        ' variable field shows the variable's value as its result.
        Public Function Add(ByVal Range As Range, Optional ByVal Type As Object = Nothing, Optional ByVal Text As Object = Nothing, Optional ByVal PreserveFormatting As Object = Nothing) As Field
            Dim keyword As String = ""
            Dim result As String = ""
            Select Case If(Type Is Nothing OrElse TypeOf Type Is System.Reflection.Missing, WdFieldType.wdFieldEmpty, CType(CInt(Type), WdFieldType))
                Case WdFieldType.wdFieldSet
                    keyword = "SET "
                Case WdFieldType.wdFieldDocVariable
                    keyword = "DOCVARIABLE "
                    m_doc.VariableValues.TryGetValue(CStr(Text).Trim(), result)
                Case WdFieldType.wdFieldAddin
                    keyword = "ADDIN "
            End Select
            ' PreserveFormatting is never read here; Word adds a \* MERGEFORMAT switch to the
            ' field's code when it is True.
            Dim code As String = " " & keyword & If(TypeOf Text Is String, CStr(Text) & " ", "")
            Dim p As Integer = Range.Start
            m_doc.DeleteCells(p, Range.End)
            Dim added As List(Of StoryChar) = m_doc.MakeCells(Document.FieldBegin & code & Document.FieldSeparator & result & Document.FieldEnd, p)
            Dim f As New Field(m_doc, added(0))
            added(0).Tag = f
            m_doc.InsertCells(p, added)
            Return f
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.GetEnumerator()
        End Function
    End Class

    ' A picture takes one character of the text.
    Public Class InlineShape
        Private ReadOnly m_doc As Document
        Friend ReadOnly Pic As StoryChar
        Friend ReadOnly FileName As String

        Friend Sub New(ByVal doc As Document, ByVal pic As StoryChar, ByVal fileName As String)
            m_doc = doc
            Me.Pic = pic
            Me.FileName = fileName
            pic.Tag = Me
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Dim i As Integer = m_doc.Cells.IndexOf(Pic)
                Return New Range(m_doc, i, i + 1)
            End Get
        End Property
    End Class

    Public Class InlineShapes
        Implements IEnumerable

        Private ReadOnly m_range As Range

        Friend Sub New(ByVal range As Range)
            m_range = range
        End Sub

        Private Function List() As List(Of InlineShape)
            Dim d As Document = m_range.Doc
            Return d.Cells.Skip(m_range.Start).Take(m_range.End - m_range.Start).Select(Function(c) TryCast(c.Tag, InlineShape)).Where(Function(s) s IsNot Nothing).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        ' The picture replaces the range given, else this range; the file must exist.
        Public Function AddPicture(ByVal FileName As String, Optional ByVal LinkToFile As Object = Nothing, Optional ByVal SaveWithDocument As Object = Nothing, Optional ByVal Range As Object = Nothing) As InlineShape
            If Not IO.File.Exists(FileName) Then Throw New System.Runtime.InteropServices.COMException("The file cannot be found: " & FileName)
            Dim r As Range = If(TypeOf Range Is Range, DirectCast(Range, Range), m_range)
            Dim d As Document = r.Doc
            ' LinkToFile and SaveWithDocument are ignored: the picture is a single character that
            ' keeps only the file's name, while Word embeds or links the image itself.
            Return New InlineShape(d, d.ReplaceText(r.Start, r.End, Document.PictureChar)(0), FileName)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    Public Class Variables
        Private ReadOnly m_doc As Document

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        ' A name that is taken already throws, as in Word.
        Public Sub Add(ByVal Name As String, Optional ByVal Value As Object = Nothing)
            If m_doc.VariableValues.ContainsKey(Name) Then Throw New System.Runtime.InteropServices.COMException("The variable already exists: " & Name)
            m_doc.VariableValues(Name) = If(Value Is Nothing, "", CStr(Value))
        End Sub
    End Class

End Namespace
