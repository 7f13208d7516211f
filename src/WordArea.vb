Imports System.Runtime.CompilerServices
Imports MsWord = Microsoft.Office.Interop.Word
Imports TalleRia.InterActive.Internal

Partial Public MustInherit Class WordArea
    Inherits Area
#Region "AreaBookmarkName"
    ''' <summary>
    ''' Holds the four pieces of an area bookmark name and converts lazily between them and the
    ''' joined string. Each form is rebuilt from the other on demand, and m_bSplitted records
    ''' that the pieces came from parsing a name. For example "IA_DA_7_12" yields type "DA",
    ''' document id "7" and area id "12".
    ''' </summary>
    <Serializable()> _
    Public Class AreaBookmarkName
        Implements ICloneable, IComparable

        ''' <summary>
        ''' Separator between the four name pieces; Split requires exactly four pieces, so no
        ''' piece may contain it.
        ''' </summary>
        Private Const c_sDelimiter As Char = "_"c
        ''' <summary>
        ''' Fixed first piece; Split rejects any name whose first piece differs.
        ''' </summary>
        Private Const c_sInteractiveBookmarkPrefix As String = "IA"

        ''' <summary>
        ''' Joined name; Nothing means a piece was changed and the getter must rebuild it from
        ''' the pieces.
        ''' </summary>
        Private m_sBookmarkName As String
        ''' <summary>
        ''' The Type property also maps "NM" and "HA"; any other code reads back as Undefined.
        ''' </summary>
        Private m_sType As String 'Area-Type (Data: "DA", Macro: "MA", JumpPoint: "JP", PageFloating: "PF", BackgroundFloating: "BF")
        Private m_sDocID As String 'Document-Id
        Private m_sAreaID As String 'Area-Id
        ''' <summary>
        ''' True once the pieces hold the parsed parts of an assigned name; reset whenever a new
        ''' joined name is assigned, so the next read parses again.
        ''' </summary>
        Private m_bSplitted As Boolean

        ''' <summary>
        ''' Characters the piece setters reject; it is the delimiter, so setting a piece cannot
        ''' change the number of pieces.
        ''' </summary>
        Private Const c_sInvalidCharacters As String = "_"

        '''****************************************************************************
        '''<summary>Constructor</summary>
        '''****************************************************************************
        Public Sub New(ByVal sBookmarkName As String)
            ' The name is stored unparsed; a malformed name only shows up when a piece or
            ' Valid is read.
            Me.BookmarkName = sBookmarkName
        End Sub


        '''****************************************************************************
        '''<summary>Complete Bookmark name</summary>
        '''****************************************************************************
        Public Property BookmarkName() As String
            Get
                If m_sBookmarkName Is Nothing Then
                    ' A piece setter cleared the name, so rejoin the current pieces: type
                    ' "MA", document "3" and area "5" give "IA_MA_3_5".
                    m_sBookmarkName = c_sInteractiveBookmarkPrefix + c_sDelimiter + m_sType + c_sDelimiter + m_sDocID + c_sDelimiter + m_sAreaID
                End If
                ' The rebuilt name is cached, so later reads return it without joining again
                ' until a piece changes.
                Return m_sBookmarkName
            End Get
            Set(ByVal Value As String)
                ' Assigning a new joined name makes the cached pieces stale; clearing
                ' m_bSplitted makes the next Split parse this value.
                m_sBookmarkName = Value
                m_bSplitted = False
            End Set
        End Property

        '''****************************************************************************
        '''<summary>AreaType of associated area</summary>
        '''****************************************************************************
        Public Property Type() As Editor.TextInterface.AreaType
            Get
                ' Split fills m_sType from the name if needed; if the name does not parse, the
                ' code does not match any case and the result is Undefined.
                Me.Split()
                Select Case m_sType
                    Case "DA"
                        Return Editor.TextInterface.AreaType.DataArea
                    Case "MA"
                        Return Editor.TextInterface.AreaType.MacroArea
                    Case "NM"
                        Return Editor.TextInterface.AreaType.HypercubeNavMacroArea
                    Case "JP"
                        Return Editor.TextInterface.AreaType.JumpPoint
                    Case "PF"
                        Return Editor.TextInterface.AreaType.PageFloating
                    Case "BF"
                        Return Editor.TextInterface.AreaType.BackgroundFloating
                    Case "HA"
                        Return Editor.TextInterface.AreaType.HighlightArea
                    Case Else
                        Return Editor.TextInterface.AreaType.Undefined
                End Select
            End Get
            Set(ByVal Value As Editor.TextInterface.AreaType)
                ' Splitting first keeps the document and area ids of the existing name, so
                ' only the type piece changes when the name is rejoined; the other piece
                ' setters rely on the same order.
                Me.Split()
                Select Case Value
                    Case Editor.TextInterface.AreaType.DataArea
                        m_sType = "DA"
                    Case Editor.TextInterface.AreaType.MacroArea
                        m_sType = "MA"
                    Case Editor.TextInterface.AreaType.HypercubeNavMacroArea
                        m_sType = "NM"
                    Case Editor.TextInterface.AreaType.JumpPoint
                        m_sType = "JP"
                    Case Editor.TextInterface.AreaType.PageFloating
                        m_sType = "PF"
                    Case Editor.TextInterface.AreaType.BackgroundFloating
                        m_sType = "BF"
                    Case Editor.TextInterface.AreaType.HighlightArea
                        m_sType = "HA"
                    Case Else
                        ' Undefined and any unlisted value become an empty code, which reads
                        ' back as Undefined.
                        m_sType = ""
                End Select
                ' Forces BookmarkName to rebuild the joined name from the pieces on its next
                ' read.
                m_sBookmarkName = Nothing
            End Set
        End Property

        ''' <summary>
        ''' Raw type code without the enum mapping; unlike the Type setter, it accepts any code
        ''' that contains no delimiter.
        ''' </summary>
        Public Property TypeString() As String
            Get
                Me.Split()
                Return m_sType
            End Get
            Set(ByVal Value As String)
                ' The check runs before anything changes, so a rejected value leaves the name
                ' as it was.
                ScanForInvalidCharacters(Value)
                Me.Split()
                m_sType = Value
                m_sBookmarkName = Nothing
            End Set
        End Property

        '''****************************************************************************
        '''<summary>Document Id</summary>
        '''****************************************************************************
        Public Property DocumentId() As String
            Get
                Me.Split()
                Return m_sDocID
            End Get
            Set(ByVal Value As String)
                ' A document id containing the delimiter throws here, before Split runs.
                ScanForInvalidCharacters(Value)
                Me.Split()
                m_sDocID = Value
                m_sBookmarkName = Nothing
            End Set
        End Property

        '''****************************************************************************
        '''<summary>Area Id</summary>
        '''****************************************************************************
        Public Property IntAreaID() As Integer
            Get
                ' Parses the area id piece, so a non-numeric or missing piece makes
                ' Integer.Parse throw.
                Return Integer.Parse(Me.AreaID)
            End Get
            Set(ByVal Value As Integer)
                ' Goes through AreaID, so the same delimiter check and name rebuild apply; 12
                ' becomes "12".
                Me.AreaID = Value.ToString()
            End Set
        End Property

        '''****************************************************************************
        '''<summary>Area Id</summary>
        '''****************************************************************************
        Public Property AreaID() As String
            Get
                Me.Split()
                Return m_sAreaID
            End Get
            Set(ByVal Value As String)
                ' Same pattern as the other piece setters: validate, split to keep the other
                ' pieces, store, then clear the joined name.
                ScanForInvalidCharacters(Value)
                Me.Split()
                m_sAreaID = Value
                m_sBookmarkName = Nothing
            End Set
        End Property

        '''****************************************************************************
        '''<summary>Bookmarkname is valid</summary>
        '''****************************************************************************
        Public ReadOnly Property Valid() As Boolean
            Get
                ' After a piece setter the joined name is Nothing and Split returns False, yet
                ' pieces from an earlier successful parse are still in place (m_bSplitted
                ' True), so the name counts as valid.
                Dim bResult As Boolean = Me.Split()
                If (Not bResult) And (m_sBookmarkName Is Nothing) And m_bSplitted Then
                    bResult = True
                End If
                Return bResult
            End Get
        End Property

        '''****************************************************************************
        '''<summary>
        '''Scans for Invalid Characters and raises exception if there are some
        ''' currently not allowed characters: "_"
        '''</summary>
        '''****************************************************************************
        Private Sub ScanForInvalidCharacters(ByVal sString As String)
            ' IndexOfAny gives -1 when none of the characters occurs, so any result above -1
            ' means a delimiter was found.
            If sString.IndexOfAny(c_sInvalidCharacters.ToCharArray()) > -1 Then
                Throw New ArgumentException("Invalid character in Bookmarkname")
            End If
        End Sub

        '''****************************************************************************
        '''<summary>Splits Bookmarkname into its pieces</summary>
        '''****************************************************************************
        Private Function Split() As Boolean
            ' No joined name means pieces were edited directly; report False but keep the
            ' pieces.
            If m_sBookmarkName Is Nothing Then
                Return False
            End If
            ' Parse once per assigned name; later calls reuse the cached pieces.
            If Not m_bSplitted Then
                Dim aPieces() As String = m_sBookmarkName.Split(New Char() {c_sDelimiter})
                ' Exactly four pieces with the fixed prefix are required: "IA_DA_7_12" parses,
                ' while "IA_DA_7" (three pieces) or "XX_DA_7_12" does not and leaves the
                ' pieces untouched.
                If (aPieces(0) = c_sInteractiveBookmarkPrefix) And _
                   (aPieces.GetLength(0) = 4) Then
                    m_sType = aPieces(1)
                    m_sDocID = aPieces(2)
                    m_sAreaID = aPieces(3)
                    m_bSplitted = True
                Else
                    Return False
                End If
            End If
            Return True
        End Function

        '''****************************************************************************
        '''<summary>Is object equal to this object</summary>
        '''****************************************************************************
        Public Overridable Overloads Function Equals(ByVal obj As Object) As Boolean
            ' Follows CompareTo, so equality ignores the prefix: names with the same type,
            ' document id and area id are equal.
            Return Me.CompareTo(obj) = 0
        End Function


        '''****************************************************************************
        '''<summary>Compares this object to another one. Returns 0 if both equal.</summary>
        '''****************************************************************************
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            ' CType throws InvalidCastException for any other type; only Nothing is handled,
            ' and it sorts before this instance.
            Dim oBn As AreaBookmarkName = CType(obj, AreaBookmarkName)
            If oBn Is Nothing Then
                Return 1
            End If
            ' The order compares the type enum value first, then the document id, then the
            ' area id. Both ids are compared as strings, so area "10" sorts before area "9".
            Dim lResult As Integer = Me.Type.CompareTo(oBn.Type)
            If (lResult = 0) Then
                lResult = Me.DocumentId.CompareTo(oBn.DocumentId)
                If (lResult = 0) Then
                    lResult = Me.AreaID.CompareTo(oBn.AreaID)
                End If
            End If
            Return lResult
        End Function

        '''****************************************************************************
        '''<summary> Clone this object </summary>
        '''****************************************************************************
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' Copies through the joined name, so the clone parses on its own and later piece
            ' edits on either instance do not reach the other.
            Return New AreaBookmarkName(Me.BookmarkName)
        End Function

    End Class
#End Region


    '''****************************************************************************
    '''<summary>cached bookmark name</summary>
    '''****************************************************************************
    Private m_oBookmarkName As AreaBookmarkName


    '''****************************************************************************
    '''<summary>The IaWordDocument</summary>
    '''****************************************************************************
    Private m_oIaWordDoc As WordDocument

    Friend Shared KeepTextOfNewAreas As Boolean

    Private m_oChildAreas As ArrayList

    ''' <summary>
    ''' Sets nothing itself; the document, id and bookmark name come from Initialize.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Base implementation reports every area as valid; derived classes may override it.
    ''' </summary>
    Public Overridable ReadOnly Property IsValid() As Boolean
        Get
            Return True
        End Get
    End Property


    '''****************************************************************************
    '''<summary>Return the history information for the deleted text
    '''of an area. Why is this done here and not in IaWordDoc?</summary>
    '''****************************************************************************
    Public Function GetAreaDeletionInfo(ByVal oRange As MsWord.Range) As Object
        ' Offset of the deleted text inside the area, counted in area text; stays 0 when the
        ' deletion starts at or before the area start.
        Dim lAreaOffset As Integer = 0

        ' For an area starting at 100 and a deletion from 104 to 110, the offset is the length
        ' of the area text in 100..104, normally 4.
        If Me.Range.Start < oRange.Start Then
            ' Most probably a data area
            lAreaOffset = Me.GetRawText(Me.IaDoc.GetRange(Me.Range.Start, oRange.Start)).Length
        End If

        ' Only the part of the deleted range that overlaps this area is recorded.
        Dim strTextOfRange As String = Me.GetRawText(oRange)
        ' No overlap, an empty overlap or empty text yields Nothing, so deletions outside the
        ' area produce no record.
        If strTextOfRange = String.Empty Then
            Return Nothing
        Else
            ' End offset is start offset plus deleted length; in the example above, six
            ' deleted characters give offsets 4 to 10.
            Dim lAreaEndOffset As Integer = lAreaOffset + strTextOfRange.Length
            Return New SmIaAreaDeletionInfo(Me.Id, lAreaOffset, lAreaEndOffset, strTextOfRange)
        End If
    End Function

    '''****************************************************************************
    '''<summary>Return the raw text of an area. If rangeToIntersectWith is passed,
    ''' then return the area's text intersected by rangeToIntersectWith.</summary>
    '''****************************************************************************
    Protected Function GetRawText(Optional ByVal rangeToIntersectWith As MsWord.Range = Nothing) As String
        Dim sCurText As String

        ' Without an intersect range the whole area range is read.
        Dim rangeOfArea As MsWord.Range = Me.Range

        If Not rangeToIntersectWith Is Nothing Then
            Dim iIStart As Integer
            Dim iIEnd As Integer
            ' No overlap returns empty text instead of text outside the area.
            If Not Me.GetIntersectRange(rangeToIntersectWith, iIStart, iIEnd) Then
                Return String.Empty
            End If

            If (iIStart = iIEnd) Then
                ' Note that if Vis=Off then GetIntersectRange() will
                ' return the area of the cursor then, and would interpret
                ' any text inserted at the beginning of the area (but not as
                ' a child area of the former) as also being inserted into the
                ' first paragraph (and hence first data area) of the
                ' first macro area. This would often lead to incorrect
                ' behaviour, especially if we handle deletion and cut for
                ' a macro area by going through both the macro area and
                ' its data areas
                ' This point is not only relevant for the invisibility of
                ' macro areas, but also affects the deletion of text in 
                ' one or more data areas proper
                Return String.Empty
            End If

            ' Read only the overlapping span, built from the positions GetIntersectRange wrote
            ' back.
            rangeOfArea = Me.IaDoc.GetRange(iIStart, iIEnd)
        End If
        sCurText = rangeOfArea.Text
        ' DTS PR 13509
        sCurText = Me.IaDoc.WordDoc.Application.CleanString(sCurText)
        Return sCurText

    End Function


    '''****************************************************************************
    '''<summary>Cut a subrange from a range, confining it within the original range.
    '''If no intersection is possible, the first return value is < 0.</summary>
    '''****************************************************************************
    Protected Function GetIntersectRange(ByVal rangeToIntersectWith As MsWord.Range, ByRef lStart As Integer, ByRef lEnd As Integer) As Boolean
        ' LOG  
        Log(SmIaErrorLevel.Trace, "GetIntersectRange(start: " & lStart & ", end: " & lEnd & ")")

        With Me.Range
            ' Helper.Intersection receives the area span and the given span and writes the
            ' overlap into lStart and lEnd; a negative result is treated as no overlap.
            If TalleRia.InterActive.Internal.Helper.Intersection(.Start, .End, rangeToIntersectWith.Start, rangeToIntersectWith.End, lStart, lEnd) < 0 Then
                lStart = -1 'This is ok, if rangeToIntersectWith is not a part of IaArea (f.e. this is possible if visualization is off, so it is not a bug
                lEnd = -1
                ' LOG    
                Log(SmIaErrorLevel.Trace, "GetIntersectRange(Cursor is not in dictation area; returning -1, -1) EXIT")
                Return False
            End If

            ' LOG
            Log(SmIaErrorLevel.Trace, "GetIntersectRange(start: " & lStart & ", end: " & lEnd & ") EXIT")
            ' On success lStart and lEnd hold the overlap, which may be empty (start equal to
            ' end); GetRawText turns that into empty text.
            Return True
        End With
    End Function


    ''' <summary>
    ''' Start and end come straight from the area's Word range; setting them moves that range's
    ''' boundaries.
    ''' </summary>
    Public Overrides Property StartPosition() As Integer
        Get
            Return Me.Range.Start
        End Get
        Set(ByVal Value As Integer)
            Me.Range.Start = Value
        End Set
    End Property


    Public Overrides Property EndPosition() As Integer
        Get
            Return Me.Range.End
        End Get
        Set(ByVal Value As Integer)
            Me.Range.End = Value
        End Set
    End Property

    ''' <summary>
    ''' There are two set-up paths. A Word bookmark in info means an area already in the
    ''' document; anything else is treated as position data for a new area. Any exception is
    ''' logged and rethrown, and the trace log object is disposed in every case.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal doc As TextDocument, ByVal id As Integer, ByVal info As Object)
        Dim oDefaultLog As New SmIaWordDocumentLog("WordArea", "Initialize", id)
        Try

            Me.areaId = id
            ' The document is stored before the branch because the new-area path passes IaDoc
            ' to WordHelper.PosToRange.
            Me.m_oIaWordDoc = doc
            If ((Not info Is Nothing) AndAlso (TypeOf (info) Is MsWord.Bookmark)) Then
                ' The existing bookmark's name becomes the cached name, and its area id piece
                ' replaces the id passed in; a non-numeric id piece makes IntAreaID throw.
                Me.m_oBookmarkName = New AreaBookmarkName(CType(info, MsWord.Bookmark).Name)
                Me.areaId = Me.m_oBookmarkName.IntAreaID
                Me.OnInitExisting()
            Else
                ' New Area: Convert PositionList to Array of Ranges
                Create(WordHelper.PosToRange(IaDoc, info))
            End If

        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in Initialize: " + ex.ToString)
            Throw
        Finally
            oDefaultLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Empty by default; Initialize calls it only for areas adopted from an existing bookmark.
    ''' </summary>
    Protected Overridable Sub OnInitExisting()
    End Sub

    '''****************************************************************************
    '''<summary>Synchronizes the name of area with the area collection.
    ''' Track deleted text only when really using an existing WordDoc
    ''' (not when cloning and modifying or calling a test / injector)</summary>
    '''****************************************************************************
    Public Overridable Sub SynchronizeName(ByVal iNewID As Integer, ByVal bIgnoreExisting As Boolean)
        ' LOG         
        Dim oDefaultLog As New SmIaWordDocumentLog("WordArea", "SynchronizeName", iNewID, bIgnoreExisting)

        Try
            ' Nothing to do when the name already carries this document's id; otherwise the
            ' bookmark is recreated under a name with the new document id.
            If Me.m_oBookmarkName.DocumentId.Equals(Me.IaDoc.Id) Then
                Exit Sub
            End If

            ' Work on a clone so the cached name still holds the old name until the old
            ' bookmark has been deleted below.
            Dim oABN As AreaBookmarkName = CType(Me.m_oBookmarkName.Clone, AreaBookmarkName)
            'According to Ticket #777
            oABN.DocumentId = Me.IaDoc.Id 'on return from 'WordDoc.Close', the area's Doc might not be set yet.

            ' A negative id keeps the current area id; otherwise both the name and areaId take
            ' the new value.
            If iNewID > -1 Then
                oABN.IntAreaID = iNewID
                Me.areaId = iNewID
            End If

            ' Unless told to ignore it, an existing bookmark with the new name is an error;
            ' the exception reaches the outer handler and is logged and rethrown.
            If ((Not bIgnoreExisting) And Me.IaDoc.WordDoc.Bookmarks.Exists(oABN.BookmarkName)) Then
                Throw New ApplicationException("AreaBase.SynchronizeName: Bookmark " + oABN.BookmarkName + " already exists.")
            End If

            ' Capture the area's span before its bookmark is deleted; the duplicate keeps the
            ' positions for RestoreArea.
            Dim oRng As MsWord.Range = Me.Range.Duplicate
            ' DTS PR 5949
            Try
                ' Delete the bookmark.
                Me.IaDoc.GetBmk(Me.BookmarkName).Delete()
            Catch ex As Exception
                ' Don't care: bookmark does not exist...
            End Try
            ' ... and force anew recreation of the bookmark on the new WordDoc
            Me.m_oBookmarkName = oABN
            ' The delete above still uses the old name because the cached name is swapped only
            ' afterwards. RestoreArea reads BookmarkName, so it adds the bookmark under the
            ' new name at the captured span.
            Me.RestoreArea(oRng)
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in SynchronizeName: " + ex.ToString)
            Throw
        Finally
            oDefaultLog.Dispose()
        End Try
    End Sub

    '''****************************************************************************
    '''<summary> Return a hashtable of all the area-specific attributes. This is implemeted with UpdateAreaAttributes instead, but is needed for the WE</summary>
    '''****************************************************************************
    Public Function GetAreaAttributesHashtable() As System.Collections.Hashtable
        Return attributeTable
    End Function

    '''****************************************************************************
    '''<summary>Returns <c>True</c> if this area exists, otherwise <c>False</c></summary>
    '''****************************************************************************
    Public ReadOnly Property Exists() As Boolean
        Get
            ' True only while Word still holds a bookmark with this area's current name.
            Return Me.IaDoc.WordDoc.Bookmarks.Exists(Me.m_oBookmarkName.BookmarkName)
        End Get
    End Property


    '''****************************************************************************
    '''<summary>Inserts a space character in front of this area if there is a bookmark 
    ''' with the given name</summary>
    '''****************************************************************************
    Protected Sub InsertSpace(ByVal sBookmarkName As String, ByVal bBefore As Boolean, ByVal bAfter As Boolean)
        Dim bmkArea As MsWord.Bookmark = Me.IaDoc.GetBmk(sBookmarkName)
        Me.InsertSpace(bmkArea.Range, sBookmarkName, bBefore, bAfter)

        ' Move bookmark start a bit to the right
        If bBefore Then
            ' The bookmark itself is moved one character right so the space inserted in front
            ' stays outside it; the overload only narrows its own Range object.
            bmkArea.Start += 1
        End If

    End Sub

    '''****************************************************************************
    '''<summary> Inserts a space character in front of this area if there is a bookmark </summary>
    '''****************************************************************************
    Protected Sub InsertSpace( _
        ByVal oRng As MsWord.Range, _
        ByVal sIgnoreBookmark As String, _
        ByVal bBefore As Boolean, _
        ByVal bAfter As Boolean)

        ' 15.08.2003: Use Hidden fonts...
        ' ... to produce
        '     <MSD ... >   </MSD>
        ' in the raw xml data for empty fields
        Dim bResetHighlight As Boolean = True
        ' A highlight color of -1 turns off the highlight reset below; any other value gives
        ' each inserted space the automatic highlight color.
        If CType(Me.IaDoc, SmIaTextDocumentBase).VisualisationGuard.AutotextHighlightColor = -1 Then
            bResetHighlight = False
        End If
        If bBefore Then
            ' InsertBefore widens oRng to include the new space, so the range now starts at
            ' the space.
            oRng.InsertBefore(" ")
            ' Clears Hidden on the whole widened range, the area's own text included, not only
            ' on the new space.
            oRng.Font.Hidden = 0
            If (bResetHighlight) Then
                ' Only the first character, the inserted space, has its highlight reset.
                IaDoc.GetRange(oRng.Start, oRng.Start + 1).HighlightColorIndex = MsWord.WdColorIndex.wdAuto
            End If
        End If

        If bAfter Then
            ' InsertAfter likewise widens the range so it ends with the new space.
            oRng.InsertAfter(" ")
            oRng.Font.Hidden = 0
            If (bResetHighlight) Then
                ' Resets the highlight of the last character only, the trailing space.
                IaDoc.GetRange(oRng.End - 1, oRng.End).HighlightColorIndex = MsWord.WdColorIndex.wdAuto
            End If
        End If

        '  Adjust bookmarks
        Me.AdjustBookmarks(oRng, "", sIgnoreBookmark, False)

        ' Don't include space in area
        If bBefore Then
            ' Shrink the range back so the area excludes the padding; oRng is the caller's
            ' Range object, so the caller sees the narrowed range. A range 10-15 padded on
            ' both sides becomes 10-17, then 11-16.
            oRng.MoveStart(MsWord.WdUnits.wdCharacter, 1)
        End If

        If bAfter Then
            oRng.MoveEnd(MsWord.WdUnits.wdCharacter, -1)
        End If
    End Sub

  
    ''' <summary>
    ''' Word story type of the area range (main text, header, footnote and so on) returned as an
    ''' integer.
    ''' </summary>
    Public Overrides ReadOnly Property StoryId() As Integer
        Get
            Return Me.Range.StoryType
        End Get
    End Property

    ''' <summary>
    ''' Document set in Initialize; Nothing before that.
    ''' </summary>
    Protected ReadOnly Property IaDoc() As WordDocument
        Get
            Return Me.m_oIaWordDoc
        End Get
    End Property

    ''' <summary>
    ''' Current joined name; it changes when SynchronizeName swaps the cached name.
    ''' </summary>
    Public ReadOnly Property BookmarkName() As String
        Get
            Return Me.m_oBookmarkName.BookmarkName
        End Get
    End Property

    ''' <summary>
    ''' Removes the area's bookmark and, when bDeleteText is True, its text as well, while
    ''' keeping the user's selection and the zero-length bookmarks at both ends of the deleted
    ''' span.
    ''' </summary>
    Public Overrides Sub Delete(ByVal bDeleteText As Boolean)
        SmIaWordDocumentLog.MethodTrace("WordArea", "Delete", bDeleteText)

        ' An area whose bookmark is already gone returns here without touching any text.
        If Not Me.m_oIaWordDoc.WordDoc.Bookmarks.Exists(Me.m_oBookmarkName.BookmarkName) Then
            Log(SmIaErrorLevel.Error, "Bookmark of this area doesn't exist anymore - ignoring this because we would delete it anyway. The only bad thing about this is that if the text is still there we cannot delete it.")
            Exit Sub
        End If

        ' Save the selection and restore it at the end to ensure that all
        ' the area's zero length bookmarks are found (see FindZeroLengthBookmarks)
        Dim oSaveRange As MsWord.Range = Me.IaDoc.SelectionRange

        ' Captured before DeleteAreaAttributes removes the bookmark; oRng keeps the positions
        ' afterwards.
        Dim oRng As MsWord.Range = Me.Range
        Dim sTextWithoutHidden As String
        Dim sTextWithHidden As String
        ' In early attempts, this appeared to be the only safe way to get
        ' hold of the translation in SDK 6.0, obviously the only trace of
        ' hidden text in the Range object is its bookmark
        Dim oOldTextRetrievalMode As MsWord.TextRetrievalMode = oRng.TextRetrievalMode
        Try
            ' The text is read twice on a duplicate, with and without hidden text, so a
            ' difference shows that part of the area is hidden.
            Dim oClone As MsWord.Range = oRng.Duplicate
            oClone.TextRetrievalMode.IncludeHiddenText = True
            sTextWithHidden = oClone.Text
            oClone.TextRetrievalMode.IncludeHiddenText = False
            sTextWithoutHidden = oClone.Text
        Catch ex As Exception ' Shouldn't happen, but let's be thorough
            Log(SmIaErrorLevel.Error, "Exception in excluding typed text from deletion." + ex.ToString)
        Finally
            ' Restores the retrieval mode on the area range itself; if reading failed, both
            ' strings stay Nothing and no hidden-text adjustment happens below.
            oRng.TextRetrievalMode = oOldTextRetrievalMode
        End Try

        ' Clean up removes the bookmark
        Me.IaDoc.DeleteAreaAttributes(oRng)


        ' An empty range has nothing to delete; when bDeleteText is False or the area is
        ' empty, only the bookmark is removed through Cleanup.
        If bDeleteText AndAlso oRng.Start < oRng.End Then

            If sTextWithoutHidden IsNot Nothing And sTextWithHidden IsNot Nothing And sTextWithoutHidden <> sTextWithHidden Then
                ' With hidden text present, the start moves past the visible text so only the
                ' rest is deleted. For visible "abc" followed by hidden "XYZ", the start moves
                ' 3 characters and only "XYZ" goes; this relies on the visible text coming
                ' first.
                oRng.MoveStart(MsWord.WdUnits.wdCharacter, sTextWithoutHidden.Length)
            End If

            ' Collapsed copies mark the two ends of the span to delete, where zero-length
            ' bookmarks would otherwise be lost with the text.
            Dim oRngStart As MsWord.Range = oRng.Duplicate
            Dim oRngEnd As MsWord.Range = oRng.Duplicate
            oRngStart.Collapse(MsWord.WdCollapseDirection.wdCollapseStart)
            oRngEnd.Collapse(MsWord.WdCollapseDirection.wdCollapseEnd)

            Dim oZeroLenBmkStart As ArrayList
            Dim oZeroLenBmkEnd As ArrayList

            'We need the zero len bookmarks also prior to deletion
            oZeroLenBmkStart = Me.FindZeroLengthBookmarks(oRngStart)
            oZeroLenBmkEnd = Me.FindZeroLengthBookmarks(oRngEnd)
            Try
                ' One retry after 100 ms; a second failure propagates to the caller, and the
                ' original selection is then not restored.
                oRng.Delete()
            Catch ex As Exception
                Me.Log(SmIaErrorLevel.Error, "oRng.Delete failed in AreaBase.Delete (retrying after a short delay): " + ex.ToString)
                ' 4323: Failure could be due to the orientation manager
                System.Threading.Thread.Sleep(100)
                oRng.Delete()
            End Try
            'We need the zero len bookmarks also after deletion:
            'The zero len bookmarks that where just deleted => new zero len bookmarks
            Me.RecreateBookmarks(oRngStart, oZeroLenBmkStart)
            ' Each end gets back the bookmarks that were collected at it before the delete.
            Me.RecreateBookmarks(oRngEnd, oZeroLenBmkEnd)
        Else
            ' Cleanup only deletes the bookmark and ignores one that DeleteAreaAttributes
            ' already removed.
            Me.Cleanup()
        End If

        ' Restore the original selection.
        Me.IaDoc.SelectNoActivate(oSaveRange)

    End Sub

    '''****************************************************************************
    '''<summary>Get the zero length bookmarks (those who are at the insertion point) in the given range
    ''' Why can we not get them directly from IaDoc/bookmarks here?
    ''' => because the ranges can be equal, it would then contain too much!
    ''' the value here could be fool, if the ranges partially intersect.</summary>
    '''****************************************************************************
    Private Function FindZeroLengthBookmarks(ByVal rng As MsWord.Range) As ArrayList
        ' Returns the names, possibly none, of bookmarks in rng that have zero length; Delete
        ' passes collapsed ranges.
        Dim strColBmkName As New ArrayList
        For Each ocurBmk As MsWord.Bookmark In rng.Bookmarks
            ' Don't test on ocurBmk.Start = rng.Start, because the order
            ' of enumerator is arbitrary and because the testing is
            ' explicitly, not inclusively, on whether rng.Start and
            ' rng.End delimit a zero length range. (Otherwise,
            ' before 8.5.7 we would capture zero length bookmarks not 
            ' only at rng.Start, but also just after it.
            If ocurBmk.Start = ocurBmk.End Then
                strColBmkName.Add(ocurBmk.Name)
            End If
        Next
        Return strColBmkName
    End Function

    '''****************************************************************************
    '''<summary>Remove bookmark, text remains unchanged</summary>
    '''****************************************************************************    
    Public Overridable Sub Cleanup()
        SmIaWordDocumentLog.MethodTrace("WordArea", "Cleanup")

        ' Only remove bookmark, text remains unchanged
        Try
            ' Any failure, a missing bookmark included, is traced and swallowed, so Cleanup
            ' can run on an area that is already gone.
            Me.m_oIaWordDoc.GetBmk(Me.m_oBookmarkName.BookmarkName).Delete()
        Catch oEx As Exception
            SmIaWordDocumentLog.MethodTrace("WordArea", "Cleanup failed", "Bookmark " + Me.m_oBookmarkName.BookmarkName + " was not found")
            ' Area doesn't exist anymore
            ' Don't care...
        End Try

    End Sub

#Region "Restore"

    '''****************************************************************************
    '''<summary>Restore area after undo command by writing text and attributes</summary>
    '''****************************************************************************
    Protected Sub RestoreArea(ByVal iStartPos As Integer, ByVal iEndPos As Integer)
        SmIaWordDocumentLog.MethodTrace("WordArea", "RestoreArea", iStartPos, iEndPos)
        ' Positional overload: builds the range from the offsets and adds the bookmark there.
        Me.RestoreArea(Me.IaDoc.GetRange(iStartPos, iEndPos))
    End Sub

    '''****************************************************************************
    ''' <summary>Restore area after undo command by writing text and attributes.
    ''' This really adds text-char into the range! Because it also adds the 
    ''' bookmark (together with it's text-char), this is not a real bug as the 
    ''' text-char lies then IN the bookmark...but this would then(!) be illegal...
    ''' so we restore the original bookmark after this.</summary>
    '''****************************************************************************
    Protected Sub RestoreArea(ByVal oRng As MsWord.Range)
        SmIaWordDocumentLog.MethodTrace("WordArea", "RestoreArea")
        'We cannot restore an area to a position that is not valid anymore!
        'Because with ranges with start> end Word cannot handle it, so it
        ' throws an exception (which cannot be handled: In VBScript OPC)
        If oRng.Start > oRng.End Then
            ' An inverted range is only logged; Bookmarks.Add is still attempted with it.
            Me.Log(SmIaErrorLevel.Error, "SCOUT WordArea.RestoreArea: Invalid range: " + oRng.Start.ToString() + "-" + oRng.End.ToString())
        End If

        ' Adds the bookmark under the cached name, so callers that rename must set the cached
        ' name first, as SynchronizeName does.
        Me.m_oIaWordDoc.WordDoc.Bookmarks.Add(Me.BookmarkName, WordHelper.ToObj(oRng))

        Log(SmIaErrorLevel.Trace, "RestoredArea of Bookmark(" + Me.BookmarkName + ") Start: " + oRng.Start.ToString + " End: " + oRng.End.ToString)
    End Sub

#End Region

    '''****************************************************************************
    '''<summary>Check if space is needed before text is inserted</summary>
    '''****************************************************************************
    Private Function IsSpaceNeeded(ByVal oRng As MsWord.Range) As Boolean
        ' Form-protected sections always answer False and skip the slower checks.
        If oRng.Sections.First.ProtectedForForms Then
            'The code below takes to long for this case!!
            '.Select, the subsequent LE/EndOfLine in 'SimulateKeyPress()' and the other code
            ' (which actually should not be used in protected sections!!)
            ' costs some seconds which we would currently see!
            Return False
        End If

        Dim sTest As String = oRng.Text
        Dim lLen As Integer = Len(sTest)
        ' Only a single-character range can need a space; empty or longer text returns False.
        If (lLen <> 1) Then
            Return False
        End If
        Dim lCharCode As Integer = Asc(sTest)
        ' True unless the character is a space, 11 (manual line break), 13 (paragraph mark) or
        ' 9 (tab); "a" gives True, Chr(13) gives False.
        Return ((sTest <> " ") AndAlso (lCharCode <> 11) AndAlso (lCharCode <> 13) AndAlso (lCharCode <> 9))
    End Function

    '''****************************************************************************
    '''<summary>Logging method for shared methods</summary>
    '''****************************************************************************
    Private Shared Sub SharedLog(ByVal enLogLevel As TalleRia.InterActive.Internal.SmIaErrorLevel, ByVal str As String)
        ' Shared members have no bookmark name, so the source label is fixed.
        SmIaWordDocumentLog.Trace("SmIaWordDocument", "WordArea", str, enLogLevel)
    End Sub

    '''****************************************************************************
    '''<summary>Logging method</summary>
    '''****************************************************************************
    Private Sub Log(ByVal enLogLevel As TalleRia.InterActive.Internal.SmIaErrorLevel, ByVal str As String)
        ' Each entry carries the area's bookmark name, so the cached name must be set before
        ' logging.
        SmIaWordDocumentLog.Trace( _
            "SmIaWordDocument", _
            "WordArea(" & Me.BookmarkName & ")", _
            str, _
            enLogLevel)
    End Sub

    ''' <summary>
    ''' Returns whether this area has been added to the collection 
    ''' (i.e. it really exists)
    ''' </summary>
    Friend ReadOnly Property InAreaCollection() As Boolean
        Get
            ' True only when the document's area lookup returns an area for this bookmark
            ' name.
            Return Me.IaDoc.GetArea(Me.BookmarkName) IsNot Nothing
        End Get
    End Property

    '''****************************************************************************
    '''<summary>Attribute changed</summary>
    '''****************************************************************************
    Public Overrides Sub OnAttributeChanged(ByVal key As String, ByVal val As String)
        ' There is absolutely no need to
        ' go through the whole bureaucracy for area
        ' extensions with Word (no use of any other bookmarks;
        ' ranges are always defined from start of DA 1 to ends of the
        ' last DA of the area)!
    End Sub

    '''****************************************************************************
    '''<summary>Select area</summary>
    '''****************************************************************************
    Public Overrides Sub [Select]()
        Dim oDefaultLog As New SmIaWordDocumentLog("WordArea", "Select")
        Try
            ' Selects the whole area, then scrolls to its start so the beginning is visible
            ' even when the area is longer than the window.
            Me.Range.Select()

            ' Collapse the range at the start
            Dim oRng As MsWord.Range = Me.Range
            oRng.Collapse(MsWord.WdCollapseDirection.wdCollapseStart)
            Me.m_oIaWordDoc.WordDoc.ActiveWindow.ScrollIntoView(oRng)
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in Select: " + ex.ToString)
            Throw
        Finally
            oDefaultLog.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Leaves an insertion point at the area end by selecting a range collapsed there.
    ''' </summary>
    Public Overrides Sub SetCursorToEnd()
        Dim oDefaultLog As New SmIaWordDocumentLog("WordArea", "SetCursorToEnd")

        Try
            Dim oRng As MsWord.Range = Me.Range
            oRng.Collapse(MsWord.WdCollapseDirection.wdCollapseEnd)
            oRng.Select()
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in SetCursorToEnd: " + ex.ToString)
            Throw
        Finally
            oDefaultLog.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Leaves an insertion point at the area start by selecting a range collapsed there.
    ''' </summary>
    Public Overrides Sub SetCursorToStart()
        Dim oDefaultLog As New SmIaWordDocumentLog("WordArea", "SetCursorToStart")

        Try
            Dim oRng As MsWord.Range = Me.Range
            oRng.Collapse(MsWord.WdCollapseDirection.wdCollapseStart)
            oRng.Select()
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in SetCursorToStart: " + ex.ToString)
            Throw
        Finally
            oDefaultLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' True shows the area and False hides it; errors are logged and rethrown.
    ''' </summary>
    Public Overrides Sub Show(ByVal bShow As Boolean)
        Dim oDefaultLog As New SmIaWordDocumentLog("WordArea", "Show", bShow, Me.Id.ToString)

        Try
            If Not bShow Then
                Me.HideArea()
            Else
                Me.ShowArea()
            End If
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in Show: " + ex.ToString)
            Throw
        Finally
            oDefaultLog.Dispose()
        End Try
    End Sub
    Private Sub ShowArea()
        Dim oDefaultLog As New SmIaWordDocumentLog("WordArea", "ShowArea", Me.Id.ToString)

        Try
            ' Forces the document's selection-changed handling before the area is shown;
            ' afterwards the caret goes to the area end without activating the window.
            Me.IaDoc.ForceSelectionChanged()
            Me.IaDoc.ShowArea(Me.Range, Me.Id)
            Dim oRng As MsWord.Range = Me.Range.Duplicate
            oRng.Collapse(MsWord.WdCollapseDirection.wdCollapseEnd)
            'Here we also need to set the cursor to the end of the area: 
            Me.IaDoc.SelectNoActivate(oRng)
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in ShowArea: " + ex.ToString)
            Throw
        Finally
            oDefaultLog.Dispose()
        End Try
    End Sub

    '''****************************************************************************
    '''<summary>Check if area visible</summary>
    '''****************************************************************************
    Public Overrides Property Visible() As Boolean
        Get
            ' Visibility comes from the document's hidden-area state by area id, not from Word
            ' formatting.
            If Me.IaDoc.IsAreaHidden(Me.Id) Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property


    ''' <summary>The Word range of the area's bookmark.</summary>
    Public ReadOnly Property Range() As MsWord.Range
        Get
            Return Me.IaDoc.GetBmk(Me.BookmarkName).Range
        End Get
    End Property

    ''' <summary>
    ''' Marks a new area: its text is cleared unless KeepTextOfNewAreas is set, and its bookmark
    ''' is named from its type, id and the document id.
    ''' </summary>
    Protected Overridable Sub Create(ByVal range As MsWord.Range)
        If Not KeepTextOfNewAreas Then
            range.Text = ""
        End If
        Me.m_oBookmarkName = New AreaBookmarkName("")
        Me.m_oBookmarkName.Type = Me.Type
        Me.m_oBookmarkName.IntAreaID = Me.areaId
        Me.m_oBookmarkName.DocumentId = Me.IaDoc.Id
        Me.RestoreArea(range)
    End Sub

    ''' <summary>
    ''' Cuts every other bookmark but sIgnoreBookmark that begins strictly inside oRng and ends
    ''' beyond it, or begins before it and ends strictly inside it, back to oRng's edge; one
    ''' that encloses oRng, edge on edge included, stays. Then puts the bookmark sBookmarkName,
    ''' if given, back over text set into it (Word deletes a bookmark whose whole text is
    ''' replaced) or widens it over text inserted at its edge.
    ''' </summary>
    Protected Sub AdjustBookmarks(ByVal oRng As MsWord.Range, ByVal sBookmarkName As String, ByVal sIgnoreBookmark As String, ByVal bAdjustOthers As Boolean)
        Dim iStart As Integer = oRng.Start, iEnd As Integer = oRng.End
        For Each oBmk As MsWord.Bookmark In Me.IaDoc.WordDoc.Bookmarks
            If oBmk.Name = sBookmarkName OrElse oBmk.Name = sIgnoreBookmark OrElse oBmk.Start >= iEnd OrElse oBmk.End <= iStart Then Continue For
            If oBmk.Start > iStart AndAlso oBmk.End > iEnd Then
                oBmk.Start = iEnd
            ElseIf oBmk.Start < iStart AndAlso oBmk.End < iEnd Then
                oBmk.End = iStart
            End If
        Next
        If String.IsNullOrEmpty(sBookmarkName) OrElse sBookmarkName = sIgnoreBookmark Then Exit Sub
        If Me.IaDoc.WordDoc.Bookmarks.Exists(sBookmarkName) Then
            Dim oBmkRange As MsWord.Range = Me.IaDoc.GetBmk(sBookmarkName).Range
            iStart = Math.Min(oBmkRange.Start, iStart)
            iEnd = Math.Max(oBmkRange.End, iEnd)
        End If
        Me.IaDoc.WordDoc.Bookmarks.Add(sBookmarkName, WordHelper.ToObj(Me.IaDoc.GetRange(iStart, iEnd)))
    End Sub

    ''' <summary>Adds the named bookmarks that a deletion took away again at rng.</summary>
    Private Sub RecreateBookmarks(ByVal rng As MsWord.Range, ByVal names As ArrayList)
        For Each sName As String In names
            If Not Me.IaDoc.WordDoc.Bookmarks.Exists(sName) Then
                Me.IaDoc.WordDoc.Bookmarks.Add(sName, WordHelper.ToObj(rng))
            End If
        Next
    End Sub

    ''' <summary>Keeps the area's content in the document's memory and takes it out of the text.</summary>
    Private Sub HideArea()
        Dim oRng As MsWord.Range = Me.Range
        Me.IaDoc.HideArea(oRng, Me.Id, Me.BookmarkName)
        oRng.Text = ""
        Me.RestoreArea(oRng)
    End Sub

End Class
