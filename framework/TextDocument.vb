' Base of a text document made of areas: the area collection and its id counter, the metadata
' read by Initialize, the format string table, the stored selection and the surrounding data.
' The host-specific work is left to the derived document.
Imports TalleRia.InterActive.Editor.TextInterface
Imports TalleRia.InterActive.Internal
Imports TalleRia.Interop.SmIaInternalTI

Namespace TalleRia.InterActive.Editor.Internal

    ''' <summary>
    ''' Holds what every area-based document shares and leaves each host operation MustOverride. The
    ''' constructor asks the factory for the area collection and then reads the selection; area ids
    ''' come from a counter that only moves upward here, and areas are looked up and filtered
    ''' through that collection. Inserting an area runs the abstract split first and then registers
    ''' the factory-built area, and a hybrid area is made only after the jump-point adjustment of
    ''' the selection. Surrounding data is built by walking a span piece by piece, choosing the
    ''' innermost main-story area at each position and turning each piece into SSurroundingData
    ''' entries.
    ''' </summary>
    Public MustInherit Class TextDocument
        Inherits SmIaTextDocumentBase
        Implements ITextDocument

        ''' <summary>
        ''' Built in the constructor through the factory; every area lookup and filter below goes
        ''' through it.
        ''' </summary>
        Protected areaCollection As AreaCollection
        ''' <summary>
        ''' Protected, so a derived document may move it on; GetNextAreaId increments before
        ''' returning, so from the default 0 the first id handed out is 1.
        ''' </summary>
        Protected areaIdCounter As Integer
        ''' <summary>
        ''' Four entries that start as empty strings, so indexes 0 to 3 can be read before anything
        ''' is stored in them.
        ''' </summary>
        Protected formatStringTable() As String = {"", "", "", ""}
        ''' <summary>
        ''' Read once in the constructor through GetTextSelection with store False.
        ''' </summary>
        Protected textSel As TextSelection
        Private m_sId As String
        ''' <summary>
        ''' Stays swdDEFAULT until WordDocumentSaveFormat is set.
        ''' </summary>
        Private m_eSaveFormat As WordSaveFormat = WordSaveFormat.swdDEFAULT

        ''' <summary>
        ''' The collection is created before the selection is read, so a GetTextSelection override
        ''' already finds areaCollection set.
        ''' </summary>
        Protected Sub New()
            areaCollection = GetFactory().NewAreaCollection(Me)
            textSel = GetTextSelection(False)
        End Sub

        Public MustOverride Function Initialize(ByVal aWordDoc As Object, ByVal metadata As Object) As Boolean Implements ITextDocument.Initialize

        Public MustOverride Sub Dispose() Implements ITextDocument.Dispose

        Public Overridable Property Id() As String Implements ITextDocument.Id
            Get
                Return m_sId
            End Get
            Set(ByVal value As String)
                m_sId = value
            End Set
        End Property

        Public MustOverride Property Guid() As String Implements ITextDocument.Guid
        Public MustOverride Property RecoveryId() As String Implements ITextDocument.RecoveryId
        Public MustOverride ReadOnly Property TextLength() As Integer Implements ITextDocument.TextLength

        Public Property WordDocumentSaveFormat() As WordSaveFormat
            Get
                Return m_eSaveFormat
            End Get
            Set(ByVal value As WordSaveFormat)
                m_eSaveFormat = value
            End Set
        End Property

#Region "Areas"
        ''' <summary>The next free area id.</summary>
        Public Function GetNextAreaId() As Integer
            ' Increments before returning: with areaIdCounter at 4 the call returns 5 and leaves
            ' 5, so no id is handed out twice unless a derived class lowers the counter.
            areaIdCounter += 1
            Return areaIdCounter
        End Function

        Public Function GetArea(ByVal id As Integer) As Area
            ' Looks the id up in the collection's table and casts the entry to Area.
            Return CType(areaCollection.areaTable(id), Area)
        End Function

        ''' <summary>
        ''' The interface forms hand back the same objects as the public overloads, only typed as
        ''' the interface.
        ''' </summary>
        Private Function ITextDocument_GetArea(ByVal id As Integer) As IArea Implements ITextDocument.GetArea
            Return GetArea(id)
        End Function

        Public Function GetAreas(ByVal type As AreaType, ByVal sorted As Boolean) As AreaCollection
            ' Only the type and the sorted flag come from the caller; the other filter options
            ' stay fixed.
            Return GetAreas(New AreaCollection.AreaFilterOptions(type, False, sorted, Direction.Undefined, False, Nothing))
        End Function

        Private Function ITextDocument_GetAreas(ByVal type As AreaType, ByVal sorted As Boolean) As IAreaCollection Implements ITextDocument.GetAreas
            Return GetAreas(type, sorted)
        End Function

        Public Function GetAreas(ByVal options As AreaCollection.AreaFilterOptions) As AreaCollection
            ' The filtering itself happens in the collection's GetSlave.
            Return areaCollection.GetSlave(options)
        End Function

        ''' <summary>
        ''' Splits the dictation area at pos, then builds an area of the given type there with the
        ''' next id and adds it to the collection.
        ''' </summary>
        Public Function InsertAreaAt(ByVal type As AreaType, ByVal pos As Object, ByRef splitInfo As ISplitInfo, ByRef deletionInfo As IDeletionInfo) As IArea Implements ITextDocument.InsertAreaAt
            ' The split runs first, so splitInfo and deletionInfo describe the text before the new
            ' area exists; the area is then built at the same pos.
            splitInfo = SplitArea(pos, deletionInfo)
            Dim oArea As Area = GetFactory().NewArea(GetNextAreaId(), type, Me, pos)
            ' Only after Add can GetArea find the new area by its id.
            areaCollection.Add(oArea)
            Return oArea
        End Function

        ''' <summary>Keeps jump points whole, then makes a hybrid area of the selection.</summary>
        Public Function CreateAreaFromSelection(ByRef leftSplitInfo As ISplitInfo, ByRef rightSplitInfo As ISplitInfo) As IHybridArea Implements ITextDocument.CreateAreaFromSelection
            ' The adjustment must come before the derived creation, so the hybrid area's bounds
            ' are taken from the adjusted selection.
            AdjustSelectionForJumpPoints()
            Return InternalCreateAreaFromSelection(leftSplitInfo, rightSplitInfo)
        End Function

        Public MustOverride Function InternalCreateAreaFromSelection(ByRef leftSplitInfo As ISplitInfo, ByRef rightSplitInfo As ISplitInfo) As IHybridArea
        Protected MustOverride Sub AdjustSelectionForJumpPoints()
        Public MustOverride Function SplitArea(ByVal areaId As Integer, ByVal pos As Integer, ByVal includeSplitPosition As Boolean) As ISplitInfo Implements ITextDocument.SplitArea
        Public MustOverride Function SplitArea(ByVal pos As Object, ByRef deletionInfo As IDeletionInfo) As ISplitInfo Implements ITextDocument.SplitArea
        Public MustOverride Function GetCurrentArea(ByRef cursorPosition As CursorPosition) As IArea Implements ITextDocument.GetCurrentArea
        Public MustOverride Function GetRelativeCursorPos(ByVal areaId As Integer) As CursorPosition Implements ITextDocument.GetRelativeCursorPos
        Public MustOverride Function IsCursorInValidArea() As Boolean Implements ITextDocument.IsCursorInValidArea

        ''' <summary>True when the first area lies inside the second or equals it.</summary>
        Protected Function IsEmbeddedOrEqual(ByVal oArea As Area, ByVal oOtherArea As Area) As Boolean
            ' Bounds are inclusive on both sides: an area 2..5 inside 0..5 counts as embedded, and
            ' so does an area with equal bounds.
            Return Helper.IsEmbeddedOrEqual(oArea.StartPosition, oArea.EndPosition, oOtherArea.StartPosition, oOtherArea.EndPosition)
        End Function
#End Region

#Region "Metadata"
        ''' <summary>
        ''' Reads the metadata string of Initialize, the XmlSerializer form of an AreaData array:
        ''' &lt;ArrayOfAreaData&gt;&lt;AreaData&gt;&lt;type&gt;Dictation&lt;/type&gt;&lt;id&gt;1&lt;/id&gt;&lt;from&gt;0&lt;/from&gt;&lt;to&gt;5&lt;/to&gt;&lt;/AreaData&gt;...
        ''' A string that is not in this form raises IaException.
        ''' </summary>
        Protected Sub LoadMetaData(ByVal metadata As String, ByRef data As AreaData())
            Dim oSerializer As New System.Xml.Serialization.XmlSerializer(GetType(AreaData()))
            ' A failure inside Deserialize surfaces as InvalidOperationException; it becomes
            ' IaException carrying the serializer's message, and data keeps its old value.
            Try
                data = CType(oSerializer.Deserialize(New System.IO.StringReader(metadata)), AreaData())
            Catch ex As InvalidOperationException
                Throw New IaException("Invalid metadata: " & ex.Message)
            End Try
        End Sub

        ''' <summary>Runs before a derived document writes itself to a file.</summary>
        Protected Overridable Sub BeforeSave()
        End Sub
#End Region

#Region "Selection"
        Protected MustOverride Property SelectionStart() As Integer
        Protected MustOverride Property SelectionEnd() As Integer

        Public MustOverride Function GetTextSelection(ByVal store As Boolean) As TextSelection

        Public MustOverride Sub StoreSelection() Implements ITextDocument.StoreSelection
        Public MustOverride Function RestoreSelection() As Boolean Implements ITextDocument.RestoreSelection
        Public MustOverride Function HasSelectionChanged() As Boolean Implements ITextDocument.HasSelectionChanged

        Public MustOverride Sub ClearSelection(ByVal dir As Direction) Implements ITextDocument.ClearSelection
        Public MustOverride Function IsSelection() As Boolean Implements ITextDocument.IsSelection
        Public MustOverride Function FindText(ByVal text As String, ByVal direction As Direction) As Boolean Implements ITextDocument.FindText
        Public MustOverride Sub GetActualCursorPosition(ByRef startPos As Integer, ByRef endPos As Integer) Implements ITextDocument.GetActualCursorPosition
        Public MustOverride Sub SetActualCursorPosition(ByVal startPos As Integer, ByVal endPos As Integer) Implements ITextDocument.SetActualCursorPosition
#End Region

#Region "Surroundings"
        Protected MustOverride Function GetRawText(ByVal startPos As Integer, ByVal endPos As Integer) As String
        Public MustOverride Sub GetCursorSurroundings(ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef text As String, ByRef cursorPositionInText As Integer) Implements ITextDocument.GetCursorSurroundings
        Public MustOverride Sub GetAreaSurroundings(ByVal id As Integer, ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef text As String, ByRef cursorPositionInText As Integer) Implements ITextDocument.GetAreaSurroundings
        Public MustOverride Sub GetSurroundings(ByVal leftPos As Integer, ByVal rightPos As Integer, ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef leftData() As SSurroundingData, ByRef rightData() As SSurroundingData)
        Protected MustOverride Sub GetSpeechAreaSurroundings(ByVal id As Integer, ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef left() As SSurroundingData, ByRef right() As SSurroundingData)
        Public MustOverride Function GetTextBetweenAreas(ByVal fromId As Integer, ByVal toId As Integer) As String Implements ITextDocument.GetTextBetweenAreas

        ''' <summary>
        ''' Select Case compares whole values, so a combined flag such as Dictation Or JumpPoint,
        ''' and also Undefined or All, gives inText; both autotext kinds give inAutotext.
        ''' </summary>
        Private Shared Function ToSurroundingType(ByVal type As AreaType) As SurroundingType
            Select Case type
                Case AreaType.Dictation : Return SurroundingType.inDictationArea
                Case AreaType.Autotext, AreaType.SpeechRelatedAutotext : Return SurroundingType.inAutotext
                Case AreaType.JumpPoint : Return SurroundingType.inJumppoint
                Case AreaType.BitmapArea : Return SurroundingType.inBitmapArea
                Case AreaType.HybridArea : Return SurroundingType.inHybridArea
                Case Else : Return SurroundingType.inText
            End Select
        End Function

        ''' <summary>
        ''' data is ByRef so the fields set here reach the caller's value even when SSurroundingData
        ''' is a structure.
        ''' </summary>
        Protected Sub SetSurroundingTypeAndID(ByVal area As IArea, ByRef data As SSurroundingData)
            data.type = ToSurroundingType(area.Type)
            data.areaId = area.Id
        End Sub

        ''' <summary>
        ''' Adds the text at pos to data: as plain text of the given type without an area, through
        ''' SegmentJumpPointArea for a jump point, else with the area's type and id.
        ''' </summary>
        Protected Sub CreateSurroundingData(ByVal type As AreaType, ByVal text As String, ByVal area As Area, ByVal pos As Integer, ByRef data As ArrayList)
            ' TypeOf Nothing is False, so a missing area always takes the plain path; a jump point
            ' is left wholly to the derived SegmentJumpPointArea and adds nothing here.
            If TypeOf area Is IJumpPointAreaEx Then
                SegmentJumpPointArea(text, CType(area, IJumpPointAreaEx), pos, data)
                Return
            End If
            Dim oData As New SSurroundingData
            oData.text = text
            ' The type argument only counts when area is Nothing; SetSurroundingTypeAndID
            ' overwrites it with the area's own type.
            oData.type = ToSurroundingType(type)
            ' -1 marks text that belongs to no area.
            oData.areaId = -1
            If area IsNot Nothing Then
                SetSurroundingTypeAndID(area, oData)
            End If
            data.Add(oData)
        End Sub

        Protected MustOverride Sub SegmentJumpPointArea(ByVal text As String, ByVal area As IJumpPointAreaEx, ByVal pos As Integer, ByRef data As ArrayList)

        ''' <summary>
        ''' IJumpPointAreaEx does not inherit IArea, so the area is cast; the type taken from the
        ''' area is set first and then replaced by the segment kind, so this order must stay.
        ''' </summary>
        Private Sub AddJumppointSegment(ByVal text As String, ByVal area As IJumpPointAreaEx, ByVal type As SurroundingType, ByVal data As ArrayList)
            Dim oData As New SSurroundingData
            oData.text = text
            SetSurroundingTypeAndID(CType(area, IArea), oData)
            oData.type = type
            data.Add(oData)
        End Sub

        ''' <summary>Text that holds the start of a jump point but not its end.</summary>
        Protected Sub SegmentJumppointStart(ByVal text As String, ByVal area As IJumpPointAreaEx, ByRef data As ArrayList)
            AddJumppointSegment(text, area, SurroundingType.JumppointStart, data)
        End Sub

        ''' <summary>Text that holds the end of a jump point but not its start.</summary>
        Protected Sub SegmentJumppointEnd(ByVal text As String, ByVal area As IJumpPointAreaEx, ByRef data As ArrayList)
            AddJumppointSegment(text, area, SurroundingType.JumppointEnding, data)
        End Sub

        Protected Sub SegmentFullJumppoint(ByVal text As String, ByVal area As IJumpPointAreaEx, ByRef data As ArrayList)
            AddJumppointSegment(text, area, SurroundingType.inJumppoint, data)
        End Sub

        ''' <summary>
        ''' The text of startPos..endPos cut into pieces: at each position the innermost area of
        ''' the main text story that covers it, or plain text, up to the first of that area's end,
        ''' the next area's start and endPos; Nothing for an empty span.
        ''' </summary>
        Protected Function BuildSurroundingAreaStruct(ByVal startPos As Integer, ByVal endPos As Integer) As SSurroundingData()
            ' Only areas whose StoryId equals this value take part; all others are ignored.
            Const MainTextStory As Integer = 1
            Dim oData As New ArrayList
            Dim oAreas As New List(Of Area)
            For Each oArea As Area In GetAreas(AreaType.All, False)
                If oArea.StoryId = MainTextStory Then oAreas.Add(oArea)
            Next
            Dim iPos As Integer = startPos
            ' Each pass ends at iCut, which is always greater than iPos (endPos, a later area
            ' start or the inner area's end), so the loop advances. Example with A 2..10, B 4..6
            ' and span 0..12: plain 0..2, A 2..4, B 4..6, A 6..10, plain 10..12.
            While iPos < endPos
                Dim oInner As Area = Nothing
                Dim iCut As Integer = endPos
                For Each oArea As Area In oAreas
                    ' Any later area start ends the current piece, so a nested area gets a piece
                    ' of its own from its start.
                    If oArea.StartPosition > iPos Then iCut = Math.Min(iCut, oArea.StartPosition)
                    ' The shortest covering area wins; on equal length the first one met in the
                    ' unsorted collection stays. An area whose start equals its end never covers a
                    ' position.
                    If oArea.StartPosition <= iPos AndAlso oArea.EndPosition > iPos AndAlso (oInner Is Nothing OrElse oArea.EndPosition - oArea.StartPosition < oInner.EndPosition - oInner.StartPosition) Then oInner = oArea
                Next
                If oInner Is Nothing Then
                    CreateSurroundingData(AreaType.Undefined, GetRawText(iPos, iCut), Nothing, iPos, oData)
                Else
                    ' The inner area's end also cuts, so the text after it falls back to the next
                    ' enclosing area or to plain text.
                    iCut = Math.Min(iCut, oInner.EndPosition)
                    CreateSurroundingData(oInner.Type, GetRawText(iPos, iCut), oInner, iPos, oData)
                End If
                iPos = iCut
            End While
            ' An empty or reversed span never enters the loop and yields Nothing rather than an
            ' empty array.
            If oData.Count = 0 Then Return Nothing
            Return CType(oData.ToArray(GetType(SSurroundingData)), SSurroundingData())
        End Function
#End Region

#Region "Storage"
        Public MustOverride Sub SaveToMemory(ByRef documentData() As Byte, ByRef metaData() As Byte) Implements ITextDocument.SaveToMemory
        Public MustOverride Sub LoadFromMemory(ByRef documentData() As Byte, ByRef metaData() As Byte) Implements ITextDocument.LoadFromMemory
        Public MustOverride Sub Save(ByVal fileName As String, ByVal metaData As Object) Implements ITextDocument.Save
        Public MustOverride Sub RemoveAdditionalMetaData() Implements ITextDocument.RemoveAdditionalMetaData
#End Region

    End Class

End Namespace
