' Wraps one dictation area of a Word document. Text is read through GetText and written through
' SetText or SetTextFromTo, and the cursor is reported or set as offsets from the area's start.
' Before text is read, DoSplit runs MarkAllNonText. That collects every nested area, field, inline
' shape and table lying partly or wholly inside the area into m_oSplitAreaRanges, and trims area
' edges that such ranges overlap. GetRangesBetweenIASAs then cuts the area into the text segments
' between those ranges. DoSplit records each segment with AddValidSegment, and UpdateArea maps the
' segments back to Word positions, shrinks this area to the first one and creates a new dictation
' area for each other one.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Word

Imports TalleRia.InterActive.Internal
Imports TalleRia.InterActive.Editor.TextInterface

''' <summary>
''' Split state lives in instance fields between MarkAllNonText, GetRangesBetweenIASAs and
''' UpdateArea, so these steps rely on running in that order on the same instance.
''' </summary>
Public Class WordDictationArea
    Inherits WordArea
    Implements IDictationArea


    Public Overrides ReadOnly Property Type() As AreaType
        Get
            Return AreaType.DictationArea
        End Get
    End Property

    Function GetText(ByRef pSplitInfo As ISplitInfo) As String Implements IDictationArea.GetText
        Using oLog As New SmIaWordDocumentLog("WordDictationArea", "GetText")
            Try

                ' Splitting first moves fields, pictures, tables and nested areas out of this
                ' area, so the text read afterwards covers only the first text segment.
                ' pSplitInfo is Nothing when the area holds a single segment.
                pSplitInfo = DoSplit(Nothing)
                Return WordHelper.AntiAllCapsGetText(Range())
            Catch ex As Exception
                Log(SmIaErrorLevel.Exception, "Exception in GetText: " + ex.ToString())
                Throw
            End Try
        End Using
    End Function

    Shadows Sub SetText(ByVal text As String) Implements IDictationArea.SetText
        Using oLog As New SmIaWordDocumentLog("WordDictationArea", "SetText", text)
            Try
                ' Passing -1 for both offsets makes GetRange return the whole area, so all of
                ' its content is replaced.
                SetTextFromTo(text, -1, -1)
            Catch ex As Exception
                Log(SmIaErrorLevel.Exception, "Exception in SetText: " + ex.ToString())
                Throw
            End Try
        End Using
    End Sub

    Sub SetTextFromTo(ByVal text As String, ByVal fromPos As Integer, ByVal toPos As Integer) Implements IDictationArea.SetTextFromTo
        Using oLog As New SmIaWordDocumentLog("WordDictationArea", "SetTextFromTo", text, fromPos, toPos)
            Try
                ' The offsets are relative to the area start; for example, an area at 100..150
                ' with 5 and 10 gives the range 105..110.
                Dim oRangeInsContent As Range = GetRange(fromPos, toPos)

                Try
                    If Not (text Is Nothing) Then
                        WordHelper.SetTextOfRange(oRangeInsContent, text)
                    Else
                        ' A Nothing text replaces the range with an empty paragraph instead of
                        ' text.
                        oRangeInsContent.InsertParagraph()
                    End If
                Catch ex As Exception
                    Log(SmIaErrorLevel.Exception, "SetTextOfRange in SetText didn't succeed (retrying after a short delay): " + ex.ToString())
                    ' There is one retry after 100 ms. A second failure is not caught here and
                    ' reaches the outer handler, which logs it and rethrows.
                    System.Threading.Thread.Sleep(100)
                    WordHelper.SetTextOfRange(oRangeInsContent, text)
                End Try

                Try
                    ' This uses the same single-retry pattern as the text insertion, and a
                    ' second failure also propagates to the outer handler.
                    AdjustBookmarks(oRangeInsContent, BookmarkName, "", False)
                Catch ex As Exception
                    Log(SmIaErrorLevel.Exception, "AdjustBookmarks in SetText didn't succeed (retrying after a short delay): " + ex.ToString())
                    System.Threading.Thread.Sleep(100)
                    AdjustBookmarks(oRangeInsContent, BookmarkName, "", False)
                End Try

                ' Failures in this formatting and cursor step are only logged, so the text
                ' change stays in place even if they occur.
                Try
                    ' specify default color indicator and font background color
                    oRangeInsContent.HighlightColorIndex = WdColorIndex.wdAuto
                    oRangeInsContent.Font.Hidden = 0

                    ' new in 3.0: move selection to the end of inserted text
                    oRangeInsContent.Collapse(WdCollapseDirection.wdCollapseEnd)
                    ' Collapsing to the end first leaves the cursor just after the inserted
                    ' text instead of selecting it.
                    IaDoc.SelectNoActivate(oRangeInsContent)
                Catch ex As Exception
                    Log(SmIaErrorLevel.Exception, "Setting HighlightColorIndex, or setting the cursor to the End in SetText didn't succeed: " + ex.ToString())
                End Try


            Catch ex As Exception
                Log(SmIaErrorLevel.Exception, "Exception in SetTextFromTo: " + ex.ToString())
                Throw
            End Try
        End Using
    End Sub

    Public ReadOnly Property SelectionStart() As Integer Implements IDictationArea.SelectionStart
        Get
            ' Each read calls GetSelection again; the result is an offset from the area start,
            ' or -1 when the selection lies outside the area.
            Dim iStart, iEnd As Integer
            Dim bBefore As Boolean
            GetSelection(iStart, iEnd, bBefore)
            Return iStart
        End Get
    End Property

    Public ReadOnly Property SelectionEnd() As Integer Implements IDictationArea.SelectionEnd
        Get
            Dim iStart, iEnd As Integer
            Dim bBefore As Boolean
            GetSelection(iStart, iEnd, bBefore)
            Return iEnd
        End Get
    End Property

    Public ReadOnly Property Length() As Integer Implements IDictationArea.Length
        Get
            Dim da As Range = Range
            ' This is measured in Word positions, so fields, pictures and table markers inside
            ' the area add to the length, unlike the text positions that DoSplit uses.
            Return da.End - da.Start
        End Get
    End Property

    Sub GetSelection(ByRef lStart As Integer, ByRef lEnd As Integer, ByRef bBeforeArea As Boolean) Implements IDictationArea.GetSelection
        Log(SmIaErrorLevel.Debug, "GetSelection(start: " & lStart & ", end: " & lEnd & ")")
        ' new in 3.0: disadvantage of GetSelection(): since the last 100msec, GetSelection() cannot be used
        ' in a UpdateArea() anymore. so, when you create a new area (this will trigger the timer's "tick"
        ' event, and use GetSelection() within the EndAreaDictEnd event (or if you call UpdateArea yourself),
        ' the call to GetSelection() will always return -1, -1

        Dim oAreaRange As Range = GetRange()
        ' The selection is taken from the document's active window, so the result depends on
        ' which window Word currently has active.
        Dim oSelectionRange As Range = IaDoc.WordDoc.ActiveWindow.Selection.Range
        ' When Helper.Intersection returns a non-negative result, lStart and lEnd are shifted
        ' from document positions to offsets from the area start. For example, area 200..260
        ' with selection 210..215 gives 10..15.
        If (Helper.Intersection(oAreaRange.Start, oAreaRange.End, oSelectionRange.Start, oSelectionRange.End, lStart, lEnd) >= 0) Then
            lStart -= oAreaRange.Start
            lEnd -= oAreaRange.Start
        Else
            ' bBeforeArea is written only on this path; when the selection overlaps the area,
            ' it keeps the caller's value.
            lStart = -1
            lEnd = -1
            ' return true if cursor is at the left of this area
            bBeforeArea = oSelectionRange.End < oAreaRange.Start

            Log(SmIaErrorLevel.Debug, "GetSelection(Cursor is not in dictation area; returning -1, -1) EXIT")
            Exit Sub
        End If

        Log(SmIaErrorLevel.Debug, "GetSelection(start: " & lStart & ", end: " & lEnd & ") EXIT")
    End Sub

    Sub SelectFromTo(ByVal fromPos As Integer, ByVal toPos As Integer) Implements IDictationArea.SelectFromTo
        Using oLog As New SmIaWordDocumentLog("WordDictationArea", "SelectFromTo", fromPos, toPos)
            Try
                ' fromPos and toPos are offsets from the area start, so an area at 200 with 3
                ' and 7 selects 203..207; neither offset is checked against the area end.
                IaDoc.WordDoc.ActiveWindow.Selection.SetRange(Range.Start + fromPos, Range.Start + toPos)
                IaDoc.WordDoc.ActiveWindow.ScrollIntoView(IaDoc.WordDoc.ActiveWindow.Selection.Range)
            Catch ex As Exception
                Log(SmIaErrorLevel.Exception, "Exception in SelectFromTo: " + ex.ToString())
                Throw
            End Try
        End Using

    End Sub

#Region "IAInternal code"

    Friend Shadows Function DoSplit(ByVal alsoSplitAtRange As Range) As ISplitInfo
        ' This fills m_oSplitAreaRanges, which GetRangesBetweenIASAs reads next; it may also
        ' move this area's borders.
        MarkAllNonText(alsoSplitAtRange)

        ' calculate big area's new start positions
        Dim oList As Collection = GetRangesBetweenIASAs()

        Dim arrSplitPositions As Integer()
        Dim iAreaIndex As Integer
        ' With a single segment nothing is split, and the function ends without Return, so it
        ' yields Nothing.
        If oList.Count > 1 Then

            ' create list for split positions
            ReDim arrSplitPositions(oList.Count - 2)

            ' calculate split information
            iAreaIndex = 0
            For Each oSegment As IADASegment In oList
                ' Every segment except the first contributes its text start as a split
                ' position. For example, area 100..200 with a field at 130..140 gives segments
                ' with text 0..30 and 30..90, and split positions {30}.
                If iAreaIndex <> 0 Then arrSplitPositions(iAreaIndex - 1) = oSegment.m_iTextStartCharPos
                ' The segments are stored as text positions, not Word positions, and are
                ' turned back into Word ranges by UpdateArea.
                Me.AddValidSegment(-1, oSegment.m_iTextStartCharPos, oSegment.m_iTextEndCharPos)
                iAreaIndex += 1
            Next oSegment

            ' split the area off
            Return New SmIaSplitInfo(Id, UpdateArea(), arrSplitPositions)

        End If
    End Function

    ''' <summary>
    ''' Add a valid segment to the border object from which the area is actually rebuild
    ''' </summary>
    ''' <remarks>
    ''' Valid segments can come from different areas (if that area was created by an areasplit/merge
    ''' operation). This is beacuase the text from segment doesn't have to be unique to one specific
    ''' area.
    ''' </remarks>
    Sub AddValidSegment(ByVal lNewID As Integer, ByVal lStartCharPos As Integer, ByVal lEndCharPos As Integer)
        Log(SmIaErrorLevel.Debug, "AddValidSegment(NewID: " & lNewID & ", StartCharPos: " & lStartCharPos & ", EndCharPos: " & lEndCharPos & ")")

        ' The collection is created lazily and set back to Nothing by UpdateArea once it has
        ' been consumed.
        If (m_oValidSegments Is Nothing) Then
            m_oValidSegments = New Collection()
        End If

        Dim seg As New IAValidSegment()
        seg.m_iDAID = lNewID
        seg.m_iStartCharPos = lStartCharPos
        seg.m_iEndCharPos = lEndCharPos
        m_oValidSegments.Add(seg)

        Log(SmIaErrorLevel.Debug, "AddValidSegment EXIT")
    End Sub

    ''' <summary>
    ''' When no valid segment exists UpdateArea keeps all text
    ''' </summary>
    Function UpdateArea() As Integer()
        Log(SmIaErrorLevel.Debug, "UpdateArea")

        Dim seg As IAValidSegment
        Dim piRes As Integer()

        ' get all ranges/segments that should be valid (no transitions)
        Dim oSegs As Collection = GetRangesBetweenIASAs()

        Dim bFirstOne As Boolean = True

        ' With no recorded segments the function ends without Return, yields Nothing and
        ' leaves the area unchanged.
        If Not (m_oValidSegments Is Nothing) Then
            ' redo all segments and create new sub-dicareas
            ReDim piRes(m_oValidSegments.Count - 1)
            Dim i As Integer = 0
            Log(SmIaErrorLevel.Debug, "UpdateArea (valid segments:" & m_oValidSegments.Count & ")")
            For Each seg In m_oValidSegments

                ' The start prefers the next segment, so a position on a boundary lands after
                ' the split range; the end does not, so it lands before it. With segments
                ' 100..130 (text 0..30) and 140..200 (text 30..90), start 30 maps to 140 and
                ' end 30 maps to 130.
                Dim iStartChar As Integer = TextPos2WordPos(oSegs, seg.m_iStartCharPos, True)
                Dim iEndChar As Integer = TextPos2WordPos(oSegs, seg.m_iEndCharPos, False)

                If (bFirstOne) Then
                    ' The first segment reuses this area, so its Id stays first in the result.
                    Me.RestoreArea(iStartChar, iEndChar)
                    bFirstOne = False
                    piRes(i) = Me.Id
                Else
                    Try
                        ' The shared flag is set only around the insertion and cleared in
                        ' Finally, so an exception in InsertAreaAt cannot leave it set.
                        WordArea.KeepTextOfNewAreas = True
                        Dim pSplitInfo As ISplitInfo
                        Dim pDeletionInfo As IDeletionInfo
                        ' The split and deletion information that InsertAreaAt returns is
                        ' discarded here.
                        Dim pArea As IArea = IaDoc.InsertAreaAt(AreaType.DictationArea, IaDoc.GetRange(iStartChar, iEndChar), pSplitInfo, pDeletionInfo)
                        piRes(i) = pArea.Id
                    Finally
                        WordArea.KeepTextOfNewAreas = False
                    End Try
                End If

                i += 1

                Log(SmIaErrorLevel.Debug, "UpdateArea (new area: ID:" & seg.m_iDAID & ", Start: " & iStartChar & ", End: " & iEndChar & " (these are word positions))")
            Next seg

            ' reset border object
            m_oValidSegments = Nothing

            Log(SmIaErrorLevel.Debug, "UpdateArea EXIT")

            Return piRes
        Else
            Log(SmIaErrorLevel.Debug, "UpdateArea EXIT")
        End If
    End Function

    Private Sub MarkAllNonText(ByVal alsoSplitAtRange As Range)
        Log(SmIaErrorLevel.Debug, "")

        Dim oAreaRange As Range = Range

        Dim oWrdAreaBorders As New OptimizedRanges()

        ' second split area through alsoSplitInfo to be able to delete 
        If Not (alsoSplitAtRange Is Nothing) Then
            Dim oDelRange As Range = alsoSplitAtRange
            ' The extra range counts only when it lies strictly inside the area; a non-empty
            ' one is deleted first, and its bounds after the deletion are then added as a
            ' split range.
            If (oAreaRange.Start < oDelRange.Start And oAreaRange.End > oDelRange.End) Then
                ' delete also splitRange
                If (oDelRange.Start <> oDelRange.End) Then
                    oDelRange.Delete()
                End If
                AddSplitArea(oWrdAreaBorders, oDelRange.Start, oDelRange.End)
            End If
            oDelRange = Nothing
        End If

        ' find all areas
        Dim oAreas As WordAreaCollection = IaDoc.GetAreas(Range, AreaType.All, True)
        For Each oArea As WordArea In oAreas
            AddSplitArea(oWrdAreaBorders, oArea.Range.Start, oArea.Range.End)
        Next oArea

        ' find all commands
        For Each oWrdFld As Field In WordHelper.GetWordFields(oAreaRange)
            AddSplitArea(oWrdAreaBorders, WordHelper.GetWordFieldStart(oWrdFld), WordHelper.GetWordFieldEnd(oWrdFld))
        Next oWrdFld

        ' all objects (pictures and everything)
        For Each oWrdIS As InlineShape In oAreaRange.InlineShapes
            AddSplitArea(oWrdAreaBorders, oWrdIS.Range.Start, oWrdIS.Range.End)
        Next oWrdIS

        ' next all tables and their cells
        For Each oWrdTbl As Table In oAreaRange.Tables
            ' InRange is true when this area lies inside the table. Only the cell ends then
            ' split the area; otherwise the whole table is treated as a split range.
            If (Range.InRange(oWrdTbl.Range)) Then
                ' referable tables; only add the ends of each cell
                For Each oWrdCell As Cell In oAreaRange.Cells
                    ' A two-position span around each cell's end is marked, so text inside a
                    ' cell stays in one segment.
                    AddSplitArea(oWrdAreaBorders, oWrdCell.Range.End - 1, oWrdCell.Range.End + 1)
                Next oWrdCell
            Else
                AddSplitArea(oWrdAreaBorders, oWrdTbl.Range.Start, oWrdTbl.Range.End)
            End If
        Next oWrdTbl

        ' The collected ranges become Word ranges in m_oSplitAreaRanges, which later steps
        ' read in collection order.
        BuildSplitAreaRanges(oWrdAreaBorders)

        ' This must run after BuildSplitAreaRanges because it inspects the first and last
        ' entries of m_oSplitAreaRanges.
        AdjustAreaBorders()
    End Sub

    Private Sub AddSplitArea(ByRef oSortedList As OptimizedRanges, ByVal iRangeStart As Integer, ByVal iRangeEnd As Integer)

        ' Ranges that only touch the area (ending at its start or starting at its end) are
        ' dropped, as are ranges covering all of it. Partial overlaps at the edges are kept
        ' for AdjustAreaBorders.
        Dim iStartRange As Integer = Range.Start
        Dim iEndRange As Integer = Range.End

        ' check if new area has to be split...
        If iRangeEnd <= iStartRange Or iRangeStart >= iEndRange Then Exit Sub

        ' check if new area has to be split...
        If (iRangeStart <= iStartRange And iRangeEnd >= iEndRange) Then Exit Sub

        ' ok, add area...

        ' store range of split area
        oSortedList.AddRange(iRangeStart, iRangeEnd)
    End Sub

    Private Sub BuildSplitAreaRanges(ByRef oSortedList As OptimizedRanges)
        ' Each call replaces the previous list, so old split ranges never carry over.
        Me.m_oSplitAreaRanges = New Collection()

        For Each elem As OptimizedRanges.Range In oSortedList
            Me.m_oSplitAreaRanges.Add(IaDoc.GetRange(elem.Start, elem.End))
        Next elem
    End Sub

    Private Function GetRangesBetweenIASAs() As Collection
        ' initialize collection for text segments
        Dim oList As New Collection()
        Dim Seg As IADASegment

        ' Text positions count only characters outside the split ranges, so they are
        ' independent of field and picture sizes.
        Dim oArea As Range = Me.Range()
        ' get current start
        Dim iOld As Integer = oArea.Start
        Dim iCurr As Integer
        ' initialize char pos for first segment
        Dim iCharPos As Integer = 0

        ' go through all SAs and collect segments between them
        For Each rng As Range In Me.m_oSplitAreaRanges
            ' get split area start
            iCurr = rng.Start

            ' create new DA segment
            Seg = New IADASegment()

            ' save old range
            Seg.m_oRNG = IaDoc.GetRange(iOld, iCurr)
            ' save matching text start/end pos (char pos in WordBasic)
            Seg.m_iTextStartCharPos = iCharPos
            ' For example, area 100..200 with a split range at 130..140 gives a first segment
            ' 100..130 with text 0..30. The next segment starts at 140 with text 30, so a
            ' segment end and the next segment start share one text position. Segment lengths
            ' are non-negative only if the split ranges come in ascending, non-overlapping
            ' order.
            iCharPos = iCharPos + (iCurr - iOld)
            Seg.m_iTextEndCharPos = iCharPos

            ' add segment to list
            oList.Add(Seg)

            ' restart area segment at end of current split area
            iOld = rng.End
        Next rng

        ' add segment from last offset to end of area
        Seg = New IADASegment()
        Seg.m_iTextStartCharPos = iCharPos
        ' The trailing segment is always added, so the result holds at least one segment even
        ' when there are no split ranges.
        Seg.m_oRNG = IaDoc.GetRange(iOld, oArea.End)
        iCharPos = iCharPos + (oArea.End - iOld)
        Seg.m_iTextEndCharPos = iCharPos
        oList.Add(Seg)

        Return oList
    End Function

    ''' <summary>
    ''' Returns the corresponding word position for an iTextPos.
    ''' </summary>
    ''' <param name="bPreferNext">If true then next segment's start is returned.</param>
    ''' <remarks>
    ''' ASSERTION: bPreferNext must only be true if pos coincides with end of segment, else false
    ''' </remarks>
    Private Function TextPos2WordPos(ByRef roSegs As Collection, ByVal iTextPos As Integer, ByVal bPreferNext As Boolean) As Integer

        ' The result stays -1 when no segment contains the position.
        Dim iWordPos As Integer = -1
        For Each druSeg As IADASegment In roSegs
            ' ASSERTION: only end of range pos can be in multiple ranges at a time
            If _
                (druSeg.m_iTextStartCharPos <= iTextPos And iTextPos <= druSeg.m_iTextEndCharPos) _
            Then
                ' A text position maps to the segment's Word start plus its distance into the
                ' segment; for example, 45 in segment 140..200 with text 30..90 gives 155. If
                ' bPreferNext is set but only one segment matches, as at text 0 or the final
                ' end, that match is returned after the loop.
                iWordPos = druSeg.m_oRNG.Start + iTextPos - druSeg.m_iTextStartCharPos
                ' return first match
                If Not bPreferNext Then
                    Return iWordPos
                Else
                    ' if bPreferNext == true we skip this application and prefer the next
                    ' this is used if an area begin and end is detemined (we look if text pos
                    ' is already in a dic area, and if the sentence will continue at the beginning of the
                    ' next segment)
                    bPreferNext = False
                End If
            End If
        Next druSeg

        Return iWordPos
    End Function

#End Region

#Region "Helper functions"
    Private Function GetRange(Optional ByVal lStartOffset As Integer = -1, Optional ByVal lEndOffset As Integer = -1) As Range
        Dim rg As Range = Range
        Dim lStart As Integer = rg.Start

        If lStartOffset <> -1 Then
            rg.MoveStart(WdUnits.wdCharacter, WordHelper.ToObj(lStartOffset))
        End If
        If lEndOffset <> -1 Then
            ' End is computed from the original start rather than the moved start, so both
            ' offsets count from the area start, and -1 leaves that border unchanged.
            rg.End = lStart + lEndOffset
        End If

        Return rg
    End Function

    Private Sub AdjustAreaBorders()
        ' If an area crosses dic. area boundaries, then adjust the relevant boundary

        ' adjust borders at start
        Dim oRg As Range = Range
        ' The Collection is 1-based, so index 1 is the first split range and Count is the last
        ' one.
        If (m_oSplitAreaRanges.Count > 0) Then
            Dim oSARange As Range = DirectCast(m_oSplitAreaRanges(1), Range)
            ' A split range that straddles the area start moves the start to the range's end.
            ' For example, area 100..200 with a field at 90..110 becomes 110..200, and the
            ' field is removed from the list.
            If (oSARange.End > oRg.Start And oSARange.Start <= oRg.Start) Then
                RestoreArea(IaDoc.GetRange(oSARange.End, oRg.End))
                m_oSplitAreaRanges.Remove(1)
                oRg = Range
            End If
        End If

        ' adjust borders at end
        If (m_oSplitAreaRanges.Count > 0) Then
            Dim oSARange As Range = DirectCast(m_oSplitAreaRanges(m_oSplitAreaRanges.Count), Range)
            ' A split range that straddles the area end likewise moves the end to that range's
            ' start.
            If (oSARange.Start < oRg.End And oSARange.End >= oRg.End) Then
                RestoreArea(IaDoc.GetRange(oRg.Start, oSARange.Start))
                m_oSplitAreaRanges.Remove(m_oSplitAreaRanges.Count)
            End If
        End If
    End Sub

#End Region

    Private Sub Log(ByVal enLogLevel As SmIaErrorLevel, ByVal str As String)
        ' Every trace line carries the bookmark name, which tells apart the messages from
        ' different areas.
        SmIaWordDocumentLog.MethodTrace("SmIaWordDocument", "WordDictationArea(" & BookmarkName & ")", str, enLogLevel)
    End Sub

#Region "Class Members"

    ''' <summary>
    ''' This holds IAValidSegment entries between DoSplit and UpdateArea, and is Nothing the
    ''' rest of the time.
    ''' </summary>
    Private m_oValidSegments As Collection
    ''' <summary>
    ''' This holds the Word ranges of the split ranges found by the last MarkAllNonText, which
    ''' GetRangesBetweenIASAs and AdjustAreaBorders read.
    ''' </summary>
    Private m_oSplitAreaRanges As New Collection()

    Private Class IAValidSegment
        ''' <summary>
        ''' DoSplit always passes -1 here, and UpdateArea only writes the value to the log.
        ''' </summary>
        Public m_iDAID As Integer
        Public m_iStartCharPos As Integer
        Public m_iEndCharPos As Integer
    End Class

    Private Class IADASegment
        ''' <summary>
        ''' The Word range of the segment, paired with its text positions, which have the split
        ''' ranges removed.
        ''' </summary>
        Public m_oRNG As Range
        Public m_iTextStartCharPos As Integer
        Public m_iTextEndCharPos As Integer
    End Class

    Friend Class SplitAreaBorder
        Implements IComparable

        ''' <summary>
        ''' The counter is Shared, so all instances draw from one sequence until it is reset
        ''' here.
        ''' </summary>
        Public Shared Sub StartNewOptimisation()
            s_iBorderCount = 0
        End Sub

        Public Sub New(ByVal iBorderPosition As Integer, ByVal bStartBorder As Boolean)
            s_iBorderCount += 1
            m_iSignedBorderCount = s_iBorderCount
            ' The sign records whether the border is a start border, and the magnitude records
            ' the order in which borders were created.
            If bStartBorder Then m_iSignedBorderCount = -m_iSignedBorderCount

            m_iBorderPosition = iBorderPosition
        End Sub

        Public ReadOnly Property StartBorder() As Boolean
            Get
                Return (m_iSignedBorderCount < 0)
            End Get
        End Property
        Public ReadOnly Property BorderPosition() As Integer
            Get
                Return m_iBorderPosition
            End Get
        End Property

        Private Shared s_iBorderCount As Integer
        Private m_iBorderPosition As Integer
        Private m_iSignedBorderCount As Integer

#Region "IComparable Members"
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

            Dim oBorder As SplitAreaBorder = DirectCast(obj, SplitAreaBorder)

            ' A Nothing argument gets -1, so this border sorts before it; an argument of
            ' another type makes DirectCast throw.
            If (oBorder Is Nothing) Then
                Return -1
            End If

            Dim iRes As Integer = m_iBorderPosition.CompareTo(oBorder.m_iBorderPosition)

            If (iRes = 0) Then
                ' At equal positions start borders (negative) sort before end borders. Among
                ' start borders the later-created one comes first, for example -3 before -1,
                ' while among end borders the earlier one comes first.
                iRes = m_iSignedBorderCount.CompareTo(oBorder.m_iSignedBorderCount)
            End If

            Return iRes
        End Function
#End Region
    End Class
#End Region
End Class
