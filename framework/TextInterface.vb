' The editor's text interface: the kinds of areas, directions, cursor positions and the interfaces
' that a text document and its areas offer to the dictation editor.
Namespace TalleRia.InterActive.Editor.TextInterface

    ''' <summary>
    ''' Area kinds as bit flags. Names of one kind share one value, so that the type read back
    ''' from a bookmark name is the type the factory builds: DA is a dictation area, MA an
    ''' autotext, NM a speech related autotext, JP a jump point, PF a bitmap area and HA a
    ''' hybrid area.
    ''' </summary>
    <Flags()> _
    Public Enum AreaType
        ''' <summary>
        ''' No bit set, so a mask test against Undefined never matches, and ToSurroundingType maps
        ''' it to plain text.
        ''' </summary>
        Undefined = 0
        Dictation = 1
        ''' <summary>
        ''' Aliases share the value of their kind, so either name compares equal and Enum.ToString
        ''' shows only one of them.
        ''' </summary>
        DictationArea = Dictation
        DataArea = Dictation
        Autotext = 2
        MacroArea = Autotext
        SpeechRelatedAutotext = 4
        HypercubeNavMacroArea = SpeechRelatedAutotext
        JumpPoint = 8
        BitmapArea = 16
        PageFloating = BitmapArea
        ''' <summary>
        ''' Has a bit of its own but no case in ToSurroundingType, so its text reports as plain
        ''' text.
        ''' </summary>
        BackgroundFloating = 32
        HybridArea = 64
        UserDefinedHybridArea = HybridArea
        HighlightArea = HybridArea
        ''' <summary>
        ''' Every bit except the sign bit, so All And any kind above gives that kind and the value
        ''' stays a positive Integer.
        ''' </summary>
        All = &H7FFFFFFF
        Any = All
    End Enum

    ''' <summary>
    ''' GetAreas in TextDocument passes Undefined in its fixed filter options.
    ''' </summary>
    Public Enum Direction
        Undefined = 0
        Forwards = 1
        ForwardDirection = Forwards
        Backwards = 2
        BackwardDirection = Backwards
    End Enum

    ''' <summary>Where a cursor lies relative to an area; Both means not inside it.</summary>
    Public Enum CursorPosition
        ''' <summary>
        ''' 0 is also the default of an unset CursorPosition variable, so an untouched ByRef result
        ''' reads as Both.
        ''' </summary>
        Both = 0
        OnStart = 1
        OnContent = 2
        OnEnd = 3
    End Enum

    Public Enum WordSaveFormat
        swdDEFAULT = 0
        swdNORMAL = 1
    End Enum

    ''' <summary>
    ''' Only enumeration is promised; TextDocument's AreaCollection is handed out through this
    ''' interface.
    ''' </summary>
    Public Interface IAreaCollection
        Inherits IEnumerable
    End Interface

    Public Interface IArea
        ReadOnly Property Id() As Integer
        ReadOnly Property Type() As AreaType
        Property StartPosition() As Integer
        Property EndPosition() As Integer
        Property Visible() As Boolean
        ''' <summary>
        ''' Keyed attribute access; the key Text, matched without regard to case by IsAttributeKey,
        ''' holds a jump point's text.
        ''' </summary>
        Default Property Item(ByVal key As String) As String
        Sub Show(ByVal bShow As Boolean)
        Sub Delete(ByVal bDeleteText As Boolean)
        Sub [Select]()
        Sub SetCursorToStart()
        Sub SetCursorToEnd()
    End Interface

    Public Interface IDictationArea
        Inherits IArea
        Function GetText(ByRef pSplitInfo As ISplitInfo) As String
        Sub SetText(ByVal text As String)
        Sub SetTextFromTo(ByVal text As String, ByVal fromPos As Integer, ByVal toPos As Integer)
        ReadOnly Property SelectionStart() As Integer
        ReadOnly Property SelectionEnd() As Integer
        ReadOnly Property Length() As Integer
        Sub GetSelection(ByRef lStart As Integer, ByRef lEnd As Integer, ByRef bBeforeArea As Boolean)
        Sub SelectFromTo(ByVal fromPos As Integer, ByVal toPos As Integer)
    End Interface

    Public Interface IAutotextArea
        Inherits IArea
        Sub SetAutotext(ByVal fileName As String, ByVal metaData As Object, ByVal AutotextName As String, ByVal leadingBlank As Boolean, ByVal trailingBlank As Boolean)
        Sub SetAutotextFromMemory(ByVal documentData As Byte(), ByVal metaData As Byte(), ByVal leadingBlank As Boolean, ByVal trailingBlank As Boolean)
        Sub SetAutotextFromString(ByVal text As String, ByVal leadingBlank As Boolean, ByVal trailingBlank As Boolean)
    End Interface

    ''' <summary>
    ''' Stands apart from IArea, so code holding an area must cast to reach SpeechRelated.
    ''' </summary>
    Public Interface IInternalAutotextArea
        Property SpeechRelated() As Boolean
    End Interface

    Public Interface IJumpPointArea
        Inherits IArea
        Sub [GoTo]()
        Function GetText() As String
    End Interface

    ''' <summary>
    ''' Not derived from IArea; TextDocument tests areas for it and casts back to IArea when
    ''' building jump point segments.
    ''' </summary>
    Public Interface IJumpPointAreaEx
        ReadOnly Property HasChanged() As Boolean
    End Interface

    Public Interface IBitmapArea
        Inherits IArea
        Sub SetBitmap(ByVal bitmapFile As String)
    End Interface

    Public Interface IHybridArea
        Inherits IArea
    End Interface

    ''' <summary>Result of a split: the split area, the ids of the parts and the split positions.</summary>
    Public Interface ISplitInfo
        ReadOnly Property AreaId() As Integer
        ReadOnly Property NewAreaIds() As Integer()
        ReadOnly Property SplitPositions() As Integer()
    End Interface

    Public Interface IDeletionInfo
        ReadOnly Property AreaDeletionInfos() As SmIaTextInterface.IAreaDeletionInfo()
    End Interface

    Public Interface IDocumentFactory
        Function NewDocument(ByVal aWordDoc As Object, ByVal metadata As Object) As ITextDocument
    End Interface

    Public Interface ITextDocument
        Function Initialize(ByVal aWordDoc As Object, ByVal metadata As Object) As Boolean
        Sub Dispose()
        Property Id() As String
        Property Guid() As String
        Property RecoveryId() As String
        ReadOnly Property TextLength() As Integer
        Function GetArea(ByVal id As Integer) As IArea
        Function GetAreas(ByVal type As AreaType, ByVal sorted As Boolean) As IAreaCollection
        Function GetCurrentArea(ByRef cursorPosition As CursorPosition) As IArea
        Function GetRelativeCursorPos(ByVal areaId As Integer) As CursorPosition
        Function IsCursorInValidArea() As Boolean
        Sub GetActualCursorPosition(ByRef startPos As Integer, ByRef endPos As Integer)
        Sub SetActualCursorPosition(ByVal startPos As Integer, ByVal endPos As Integer)
        Sub StoreSelection()
        Function RestoreSelection() As Boolean
        Function HasSelectionChanged() As Boolean
        Sub ClearSelection(ByVal dir As Direction)
        Function IsSelection() As Boolean
        Function FindText(ByVal text As String, ByVal direction As Direction) As Boolean
        ''' <summary>
        ''' Two overloads: one splits a known area at an integer position, the other takes a
        ''' position object and reports removed areas through deletionInfo, which InsertAreaAt
        ''' relies on.
        ''' </summary>
        Function SplitArea(ByVal areaId As Integer, ByVal pos As Integer, ByVal includeSplitPosition As Boolean) As ISplitInfo
        Function SplitArea(ByVal pos As Object, ByRef deletionInfo As IDeletionInfo) As ISplitInfo
        ''' <summary>
        ''' The ByRef results come from the position-object SplitArea that runs first.
        ''' </summary>
        Function InsertAreaAt(ByVal type As AreaType, ByVal pos As Object, ByRef splitInfo As ISplitInfo, ByRef deletionInfo As IDeletionInfo) As IArea
        ''' <summary>
        ''' Both split results are ByRef, one for each side of the selection.
        ''' </summary>
        Function CreateAreaFromSelection(ByRef leftSplitInfo As ISplitInfo, ByRef rightSplitInfo As ISplitInfo) As IHybridArea
        Sub GetCursorSurroundings(ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef text As String, ByRef cursorPositionInText As Integer)
        Sub GetAreaSurroundings(ByVal id As Integer, ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef text As String, ByRef cursorPositionInText As Integer)
        Function GetTextBetweenAreas(ByVal fromId As Integer, ByVal toId As Integer) As String
        Sub SaveToMemory(ByRef documentData() As Byte, ByRef metaData() As Byte)
        Sub LoadFromMemory(ByRef documentData() As Byte, ByRef metaData() As Byte)
        Sub Save(ByVal fileName As String, ByVal metaData As Object)
        Sub RemoveAdditionalMetaData()
    End Interface

End Namespace
