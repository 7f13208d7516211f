' Stands in for Word, a host program that no machine here has: the application, its
' documents, the window with its view and the selection.
Namespace Microsoft.Office.Interop.Word

    Public Class Application
        Private ReadOnly m_documents As Documents
        Private ReadOnly m_options As New Options()

        Public Sub New()
            m_documents = New Documents(Me)
        End Sub

        ' Word 2007.
        Public ReadOnly Property Version As String
            Get
                ' A fixed value: Word reports the version that is actually running, while this
                ' always gives the same one.
                Return "12.0"
            End Get
        End Property

        Public ReadOnly Property Options As Options
            Get
                Return m_options
            End Get
        End Property

        Public Property ScreenUpdating As Boolean = True

        Public ReadOnly Property Documents As Documents
            Get
                Return m_documents
            End Get
        End Property

        Public ReadOnly Property COMAddIns As Office.Core.COMAddIns = New Office.Core.COMAddIns()

        ' Word's rules: 7 goes, or is a tab after a 13; 10 is a 13, or goes after a 13; 31, 172
        ' and 182 go; 160, 176 and 183 are spaces.
        Public Function CleanString(ByVal [String] As String) As String
            Dim sb As New Text.StringBuilder()
            For i As Integer = 0 To [String].Length - 1
                Dim afterCr As Boolean = i > 0 AndAlso [String](i - 1) = vbCr(0)
                Select Case AscW([String](i))
                    Case 7
                        If afterCr Then sb.Append(vbTab)
                    Case 10
                        If Not afterCr Then sb.Append(vbCr)
                    Case 31, 172, 182
                    Case 160, 176, 183
                        sb.Append(" "c)
                    Case Else
                        sb.Append([String](i))
                End Select
            Next
            Return sb.ToString()
        End Function
    End Class

    Public Class Options
        Public Property SmartCutPaste As Boolean = True
    End Class

    Public Class Documents
        Private ReadOnly m_app As Application

        Friend Sub New(ByVal app As Application)
            m_app = app
        End Sub

        ' A new document holds the final paragraph mark alone.
        Public Function Add() As Document
            Return New Document(m_app)
        End Function

        ' Opens a file that Document.Save wrote.
        Public Function Open(ByVal FileName As Object) As Document
            Dim d As Document = Add()
            d.Load(CStr(FileName))
            Return d
        End Function
    End Class

    Public Class Window
        Private ReadOnly m_selection As Selection
        Private ReadOnly m_view As New View()
        Private ReadOnly m_pane As New Pane()

        Friend Sub New(ByVal doc As Document)
            m_selection = New Selection(doc)
        End Sub

        Public ReadOnly Property Selection As Selection
            Get
                Return m_selection
            End Get
        End Property

        Public ReadOnly Property View As View
            Get
                Return m_view
            End Get
        End Property

        Public ReadOnly Property ActivePane As Pane
            Get
                Return m_pane
            End Get
        End Property

        ' Nothing is drawn, so there is nothing to scroll.
        Public Sub ScrollIntoView(ByVal obj As Object, Optional ByVal Start As Object = Nothing)
        End Sub
    End Class

    Public Class View
        Public Property ShowHiddenText As Boolean
        Public Property Type As WdViewType = WdViewType.wdPrintView
        Public Property SeekView As WdSeekView = WdSeekView.wdSeekMainDocument
    End Class

    Public Class Pane
        Private ReadOnly m_view As New View()

        Public ReadOnly Property View As View
            Get
                Return m_view
            End Get
        End Property
    End Class

    Public Class Selection
        Private ReadOnly m_doc As Document
        Private ReadOnly m_anchor As Anchor

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
            m_anchor = doc.NewAnchor(0, 0)
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return New Range(m_doc, m_anchor.S, m_anchor.E)
            End Get
        End Property

        Public ReadOnly Property Start As Integer
            Get
                Return m_anchor.S
            End Get
        End Property

        Public ReadOnly Property [End] As Integer
            Get
                Return m_anchor.E
            End Get
        End Property

        Public ReadOnly Property StoryType As WdStoryType
            Get
                ' A fixed value: Word reports the story the selection lies in, such as a header
                ' after View.SeekView moves there, but here SeekView changes nothing and the main
                ' text story is always reported.
                Return WdStoryType.wdMainTextStory
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me.Range)
            End Get
        End Property

        Public Sub SetRange(ByVal Start As Integer, ByVal [End] As Integer)
            m_anchor.S = m_doc.Clamp(Start)
            m_anchor.E = Math.Max(m_anchor.S, m_doc.Clamp([End]))
        End Sub

        ' The typed text replaces the selection, which then stands collapsed after it.
        Public Sub TypeText(ByVal Text As String)
            Dim r As Range = Me.Range
            r.Text = Text
            SetRange(r.End, r.End)
        End Sub

        Public Function MoveEnd(Optional ByVal Unit As Object = Nothing, Optional ByVal Count As Object = Nothing) As Integer
            Dim r As Range = Me.Range
            Dim moved As Integer = r.MoveEnd(Unit, Count)
            SetRange(r.Start, r.End)
            Return moved
        End Function
    End Class

End Namespace
