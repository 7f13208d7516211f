' Plain records that the document hands between its parts: area metadata, attributes, saved
' ranges, surrounding text and split and deletion results.
Imports TalleRia.InterActive.Editor.TextInterface

Namespace TalleRia.InterActive.Editor.Internal

    ''' <summary>One area of the metadata that Initialize reads: its type, id and range.</summary>
    <Serializable()> _
    Public Class AreaData
        ''' <summary>
        ''' Public fields, so a serializer can read and write them without properties.
        ''' </summary>
        Public type As AreaType
        Public id As Integer
        Public from As Integer
        ''' <summary>
        ''' To is a keyword in Visual Basic, so the field name is written in brackets; the same
        ''' holds for End below.
        ''' </summary>
        Public [to] As Integer
    End Class

    <Serializable()> _
    Public Class AreaAttribute
        ''' <summary>
        ''' The bookmark name is what ties an attribute name and its value to one area.
        ''' </summary>
        Public BookmarkName As String
        Public AttributeName As String
        Public AttributeValue As String
    End Class

    ''' <summary>A bookmark saved with a range, its offsets relative to the range start.</summary>
    <Serializable()> _
    Public Class BookmarkInfo
        Public Name As String
        ''' <summary>
        ''' A bookmark at 105 to 110 in a range that starts at 100 is stored as Start 5 and End 10.
        ''' </summary>
        Public Start As Integer
        Public [End] As Integer
    End Class

    ''' <summary>The content of one story range (RTF) with the bookmarks inside it.</summary>
    <Serializable()> _
    Public Structure RangeDataElement
        ''' <summary>
        ''' DocData holds the RTF text, MetaData the bookmarks found in it and StoryType the kind of
        ''' story that the range belongs to.
        ''' </summary>
        Public DocData As String
        Public MetaData() As BookmarkInfo
        Public StoryType As Integer
    End Structure

End Namespace

Namespace TalleRia.Interop.SmIaInternalTI

    Public Enum SurroundingType
        ''' <summary>
        ''' inText is 0 and each later value is one more, up to 7 for inHybridArea.
        ''' </summary>
        inText = 0
        inDictationArea
        inAutotext
        inJumppoint
        JumppointStart
        JumppointEnding
        inBitmapArea
        inHybridArea
    End Enum

    ''' <summary>A piece of surrounding text and the area, if any, that it belongs to.</summary>
    <Serializable()> _
    Public Structure SSurroundingData
        Public text As String
        Public type As SurroundingType
        ''' <summary>
        ''' The id of the area that the text piece belongs to, read together with type.
        ''' </summary>
        Public areaId As Integer
    End Structure

End Namespace

Namespace SmIaTextInterface

    Public Interface IAreaDeletionInfo
        ReadOnly Property AreaId() As Integer
        ReadOnly Property StartOffset() As Integer
        ReadOnly Property EndOffset() As Integer
        ReadOnly Property Text() As String
    End Interface

End Namespace

Namespace SmIaTextDocument

    ''' <summary>
    ''' The arrays are kept as given, not copied, so a caller that changes them afterwards changes
    ''' what NewAreaIds and SplitPositions return.
    ''' </summary>
    Public Class SmIaSplitInfo
        Implements ISplitInfo

        Private ReadOnly m_iAreaId As Integer
        ''' <summary>
        ''' The ids of the areas that the split created, read in Program through NewAreaIds.
        ''' </summary>
        Private ReadOnly m_aNewAreaIds As Integer()
        Private ReadOnly m_aSplitPositions As Integer()

        Public Sub New(ByVal areaId As Integer, ByVal newAreaIds As Integer(), ByVal splitPositions As Integer())
            m_iAreaId = areaId
            m_aNewAreaIds = newAreaIds
            m_aSplitPositions = splitPositions
        End Sub

        Public ReadOnly Property AreaId() As Integer Implements ISplitInfo.AreaId
            Get
                Return m_iAreaId
            End Get
        End Property

        Public ReadOnly Property NewAreaIds() As Integer() Implements ISplitInfo.NewAreaIds
            Get
                Return m_aNewAreaIds
            End Get
        End Property

        Public ReadOnly Property SplitPositions() As Integer() Implements ISplitInfo.SplitPositions
            Get
                Return m_aSplitPositions
            End Get
        End Property
    End Class

    ''' <summary>The text that a deletion took out of one area, with its offsets in the area.</summary>
    Public Class SmIaAreaDeletionInfo
        Implements SmIaTextInterface.IAreaDeletionInfo

        ''' <summary>
        ''' One ReadOnly Integer declaration covers all three fields: the area id and the start and
        ''' end offsets.
        ''' </summary>
        Private ReadOnly m_iAreaId, m_iStart, m_iEnd As Integer
        Private ReadOnly m_sText As String

        ''' <summary>
        ''' The offsets are counted within the area, not within the document.
        ''' </summary>
        Public Sub New(ByVal areaId As Integer, ByVal startOffset As Integer, ByVal endOffset As Integer, ByVal text As String)
            m_iAreaId = areaId
            m_iStart = startOffset
            m_iEnd = endOffset
            m_sText = text
        End Sub

        Public ReadOnly Property AreaId() As Integer Implements SmIaTextInterface.IAreaDeletionInfo.AreaId
            Get
                Return m_iAreaId
            End Get
        End Property

        Public ReadOnly Property StartOffset() As Integer Implements SmIaTextInterface.IAreaDeletionInfo.StartOffset
            Get
                Return m_iStart
            End Get
        End Property

        Public ReadOnly Property EndOffset() As Integer Implements SmIaTextInterface.IAreaDeletionInfo.EndOffset
            Get
                Return m_iEnd
            End Get
        End Property

        Public ReadOnly Property Text() As String Implements SmIaTextInterface.IAreaDeletionInfo.Text
            Get
                Return m_sText
            End Get
        End Property
    End Class

    Public Class SmIaDeletionInfo
        Implements IDeletionInfo

        ''' <summary>
        ''' One entry per area that a deletion touched; the array is returned as given.
        ''' </summary>
        Private ReadOnly m_aInfos As SmIaTextInterface.IAreaDeletionInfo()

        Public Sub New(ByVal infos As SmIaTextInterface.IAreaDeletionInfo())
            m_aInfos = infos
        End Sub

        Public ReadOnly Property AreaDeletionInfos() As SmIaTextInterface.IAreaDeletionInfo() Implements IDeletionInfo.AreaDeletionInfos
            Get
                Return m_aInfos
            End Get
        End Property
    End Class

End Namespace
