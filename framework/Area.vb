' Base classes of the editor's parts: an area with its attributes, the factory that builds the
' parts, the visualisation guard and the stored text selection.
Imports TalleRia.InterActive.Editor.TextInterface

Namespace TalleRia.InterActive.Editor.Internal

    ''' <summary>
    ''' One area of a text document. Its attributes are kept per area; setting one through the
    ''' default indexer calls OnAttributeChanged, and Nothing removes it.
    ''' </summary>
    Public MustInherit Class Area
        Implements IArea

        Protected areaId As Integer
        Protected attributeTable As New Hashtable

        Public ReadOnly Property Id() As Integer Implements IArea.Id
            Get
                Return areaId
            End Get
        End Property

        Public MustOverride ReadOnly Property Type() As AreaType Implements IArea.Type
        Public MustOverride Sub Initialize(ByVal doc As TextDocument, ByVal id As Integer, ByVal info As Object)
        Public MustOverride Property StartPosition() As Integer Implements IArea.StartPosition
        Public MustOverride Property EndPosition() As Integer Implements IArea.EndPosition
        Public MustOverride ReadOnly Property StoryId() As Integer
        Public MustOverride Property Visible() As Boolean Implements IArea.Visible
        Public MustOverride Sub Show(ByVal bShow As Boolean) Implements IArea.Show
        Public MustOverride Sub Delete(ByVal bDeleteText As Boolean) Implements IArea.Delete
        Public MustOverride Sub [Select]() Implements IArea.Select
        Public MustOverride Sub SetCursorToStart() Implements IArea.SetCursorToStart
        Public MustOverride Sub SetCursorToEnd() Implements IArea.SetCursorToEnd

        Public MustOverride Sub OnAttributeChanged(ByVal key As String, ByVal val As String)

        Default Public Property Item(ByVal key As String) As String Implements IArea.Item
            Get
                Return CStr(attributeTable(key))
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    attributeTable.Remove(key)
                Else
                    attributeTable(key) = value
                End If
                OnAttributeChanged(key, value)
            End Set
        End Property

        Public ReadOnly Property AttributeNames() As String()
            Get
                Dim aNames(attributeTable.Count - 1) As String
                attributeTable.Keys.CopyTo(aNames, 0)
                Return aNames
            End Get
        End Property

        Public ReadOnly Property AttributesCount() As Integer
            Get
                Return attributeTable.Count
            End Get
        End Property
    End Class

    <Serializable()> _
    Public MustInherit Class Factory
        Public MustOverride Function NewArea(ByVal id As Integer, ByVal type As AreaType, ByVal doc As TextDocument, ByVal info As Object) As Area
        Public MustOverride Function NewAreaCollection(ByVal doc As TextDocument) As AreaCollection
        Public MustOverride Function NewVisualisationGuard(ByVal doc As TextDocument) As VisualisationGuard
    End Class

    ''' <summary>
    ''' Checks the document's areas after the user has edited it; Check does nothing while
    ''' Enabled is False. running is True while a check is under way.
    ''' </summary>
    Public MustInherit Class VisualisationGuard
        Private m_oDocument As TextDocument
        Private m_bEnabled As Boolean = True
        Private m_iAutotextHighlightColor As Integer
        Protected running As Boolean

        Public Overridable Sub Initialize(ByVal doc As TextDocument)
            m_oDocument = doc
        End Sub

        Public ReadOnly Property Document() As TextDocument
            Get
                Return m_oDocument
            End Get
        End Property

        Public Property Enabled() As Boolean
            Get
                Return m_bEnabled
            End Get
            Set(ByVal value As Boolean)
                m_bEnabled = value
            End Set
        End Property

        ''' <summary>Highlight colour index of autotexts; -1 means no highlighting.</summary>
        Public Property AutotextHighlightColor() As Integer
            Get
                Return m_iAutotextHighlightColor
            End Get
            Set(ByVal value As Integer)
                m_iAutotextHighlightColor = value
            End Set
        End Property

        Public MustOverride Property CheckWholeDocument() As Boolean
        Public MustOverride Sub Check()
    End Class

    ''' <summary>A selection that can be stored, restored and compared with the live one.</summary>
    Public MustInherit Class TextSelection
        Public MustOverride Sub Store()
        Public MustOverride Sub Restore()
        Public MustOverride Function HasSelectionChanged() As Boolean
    End Class

End Namespace
