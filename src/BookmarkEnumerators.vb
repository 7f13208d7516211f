' Enumerates the marked areas of a Word document that pass a set of filter options.
' WordAreaEnumerator.Initialize turns the options into a list of Word ranges: the selection
' stretched to one end of the story, a range passed in by the caller, or every range the document
' supplies. MoveNext walks those ranges in order and reads each range's bookmarks through a
' SortingBookmarkEnumerator, which returns them in groups that share a start position. Each
' candidate is then filtered, and a bookmark that passes is resolved to a WordArea through the
' parent collection or the document. Initialize must run before MoveNext.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Word
Imports TalleRia.InterActive.Editor.TextInterface
Imports TalleRia.InterActive.Editor.Internal
Imports TalleRia.InterActive.Internal

''' --------------------------------------------------------------------------------
''' <summary>
''' Special BookmarkEnumerator which Collects all bookmarks at a specific position and
''' improves storing of large number of bookmarks
''' </summary>
''' --------------------------------------------------------------------------------
<ComVisible(False)> _
Public Class SortingBookmarkEnumerator
  Implements IEnumerator

  ''' <summary>
  ''' parentEnum is the only source of Bookmark objects; it is read forward once, and Reset is the
  ''' only place that rewinds it.
  ''' </summary>
  Public Sub New(ByVal parentEnum As IEnumerator)
    m_oParentEnum = parentEnum
  End Sub

  ''' <summary>
  ''' The sorted list stores each bookmark as both key and value, so the key is the bookmark
  ''' itself; this is only valid after MoveNext has returned True.
  ''' </summary>
  Public ReadOnly Property Current() As Object Implements IEnumerator.Current
    Get
      Dim entry As DictionaryEntry = CType(m_oBmkStartingAtTheSamePositionEnumerator.Current, DictionaryEntry)
      Return entry.Key
    End Get
  End Property

  ''' <summary>
  ''' A group is built only when none is active. When the group's enumerator runs out, the group
  ''' is dropped and the call recurses to build the next one, so False is returned only once
  ''' BuildBmkStartingAtTheSamePosition collects nothing.
  ''' </summary>
  Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
    If m_oBmkStartingAtTheSamePosition Is Nothing Then
      If Not BuildBmkStartingAtTheSamePosition() Then
        Return False
      End If

      m_oBmkStartingAtTheSamePositionEnumerator = _
        m_oBmkStartingAtTheSamePosition.GetEnumerator()
    End If

    Dim res As Boolean = m_oBmkStartingAtTheSamePositionEnumerator.MoveNext()

    If Not res Then
      m_oBmkStartingAtTheSamePosition = Nothing
      Return MoveNext()
    End If

    Return res
  End Function

  Public Sub Reset() Implements IEnumerator.Reset
    m_oBmkStartingAtTheSamePosition = Nothing
    m_oBmkStartingAtTheSamePositionEnumerator = Nothing
    m_oFirstBmk = Nothing
    m_oParentEnum.Reset()
  End Sub

  ''' <summary>
  ''' Collects the bookmarks that follow one another in the parent's order with the same Start,
  ''' sorted by SortingBookmarkComparer. Example: A(10-20), B(10-15), C(30-40) gives the group {A,
  ''' B}, and C is kept to open the next group. Returns False only when the parent is exhausted
  ''' and nothing was collected.
  ''' </summary>
  Private Function BuildBmkStartingAtTheSamePosition() As Boolean
    SmIaWordDocumentLog.MethodTrace("SortingBookmarkEnumerator", "BuildBmkStartingAtTheSamePosition", "xxx")

    m_oBmkStartingAtTheSamePosition = _
       New SortedList(New SortingBookmarkComparer)

    Try
      Dim bmk As Bookmark = Nothing

      ' m_oFirstBmk is the bookmark that closed the previous group by having a different start.
      ' Reading its Name throws if it has been deleted since then, and in that case it is
      ' dropped.
      If Not m_oFirstBmk Is Nothing Then
        Try
          Dim name As String = m_oFirstBmk.Name
        Catch ex As Exception
          m_oFirstBmk = Nothing
        End Try

        If Not m_oFirstBmk Is Nothing Then
          m_oBmkStartingAtTheSamePosition.Add(m_oFirstBmk, m_oFirstBmk)
          bmk = m_oFirstBmk
          m_oFirstBmk = Nothing
        End If
      End If

      Dim bmkAlreadyExisting As Boolean = False

      While m_oParentEnum.MoveNext()
        Try
          bmkAlreadyExisting = False

          Dim curBmk As Bookmark = CType(m_oParentEnum.Current, Bookmark)

          ' bmk is the group's first bookmark and its Start is the group's key. A duplicate is
          ' detected only against this first bookmark, by equal Name, Start and End.
          If bmk Is Nothing Then
            bmk = CType(m_oParentEnum.Current, Bookmark)
          Else
            If bmk.Name = curBmk.Name _
               AndAlso bmk.Start = curBmk.Start _
               AndAlso bmk.End = curBmk.End Then
              bmkAlreadyExisting = True
            End If

            ' The first bookmark with another start closes the group and is saved for the next
            ' call. True is correct here because the group already holds at least bmk.
            If curBmk.Start <> bmk.Start Then
              m_oFirstBmk = curBmk
              Return True
            End If
          End If

          If Not bmkAlreadyExisting Then
            m_oBmkStartingAtTheSamePosition.Add(curBmk, curBmk)
          End If

        Catch ex As Exception
          ' A failure here skips only the current bookmark, for example a deleted bookmark or
          ' SortedList.Add rejecting a key it already holds, and the loop goes on with the next
          ' one.
          SmIaWordDocumentLog.Trace("SmIaWordAreaEnumerator", "BuildBmkStartingAtTheSamePosition", _
            "Ignoring exception: bmk has propably been deleted in synchronize or bmk has already been added." + _
            ex.ToString(), SmIaErrorLevel.Debug)
        End Try
      End While

    Catch ex As Exception
      SmIaWordDocumentLog.Trace("SmIaWordAreaEnumerator", "BuildBmkStartingAtTheSamePosition", _
        "Exception: " + ex.ToString(), SmIaErrorLevel.Debug)
    End Try

    ' Reached when the parent enumerator is exhausted. The last group is returned, and an empty
    ' list ends the enumeration.
    Return m_oBmkStartingAtTheSamePosition.Count > 0
  End Function

  ''' <summary>
  ''' Holds only one start position's group at a time, so its size is bounded by that group rather
  ''' than by all bookmarks in the range.
  ''' </summary>
  Private m_oBmkStartingAtTheSamePosition As SortedList
  Private m_oBmkStartingAtTheSamePositionEnumerator As IEnumerator

  Private m_oParentEnum As IEnumerator
  Private m_oFirstBmk As Bookmark
End Class

''' --------------------------------------------------------------------------------
''' <summary>
''' Other BookmarkEnumerators are not well verified for Areas and they can not handle
''' duplicated Areas with same name and position. This does not work in complex
''' Documents especially Termvec-Documents (which can split Laudlines with HiddenText
''' into several Areas). One can not use SortedList because of its limitations with large
''' number of entries.
''' </summary>
''' --------------------------------------------------------------------------------
Public Class WordAreaEnumerator
  Implements IEnumerator

  Public Sub New()
    SmIaWordDocumentLog.MethodTrace("AreaEnumerator", "New", "xxx")
  End Sub

#Region "IEnumerator Implementation"
  ''' <summary>
  ''' Builds the list of ranges to search and sets up the table filter. It must finish before
  ''' MoveNext because it places the range enumerator on the first range.
  ''' </summary>
  Public Overloads Sub Initialize( _
      ByVal oParent As WordAreaCollection, _
      ByVal oFilterOptions As AreaCollection.AreaFilterOptions)

    SmIaWordDocumentLog.MethodTrace("AreaEnumerator", "Initialize", _
      oFilterOptions.AreaTypes.ToString & ",ExpandDirection:" & CStr(oFilterOptions.ExpandDirection) & _
      ",RestrictToSel:" & oFilterOptions.RestrictToSelection)

    Reset()

    m_oFilterRanges.Clear()
    ' A value of -1 means no table boundary is stored; MoveNext tests for values above -1.
    m_iStartPosition = -1
    m_iEndPosition = -1
    m_bWithinTable = False

    Dim bOK As Boolean = False

    ' this is currently internal -> filter by amending the range
    Dim newRange As Microsoft.Office.Interop.Word.Range

    If oFilterOptions.FurtherOptions Is Nothing Then

      If oFilterOptions.RestrictToSelection Then
        ' The selection range is duplicated so that stretching it below does not move the
        ' document's own selection.
        newRange = CType(oParent.Document, WordDocument).SelectionRange.Duplicate()

        Select Case oFilterOptions.ExpandDirection
          Case Direction.ForwardDirection
            bOK = True

            ' A collapsed range at the selection start tests whether the cursor is in a table.
            ' If it is, the start is stored so that MoveNext can drop bookmarks lying wholly
            ' before it.
            Dim oTableCheckRange As Microsoft.Office.Interop.Word.Range = CType(oParent.Document, WordDocument).GetRange(newRange.Start, newRange.Start)
            m_bWithinTable = oTableCheckRange.Information(Microsoft.Office.Interop.Word.WdInformation.wdWithInTable)
            If m_bWithinTable Then
              m_iStartPosition = newRange.Start
              SmIaWordDocumentLog.Trace("SmIaWordAreaEnumerator", "Initialize", _
                  "TABLE WORKAROUND: " & _
                  "Cursor is in Table. Selection has to be expanded to the end. " & _
                  "Storing StartPosition of Selection: " & m_iStartPosition, SmIaErrorLevel.Debug)
            End If

            ' Example: a selection of 120-130 in a 500-character story becomes 120-500.
            newRange.MoveEnd(Unit:=WdUnits.wdStory, Count:=1)

          Case Direction.BackwardDirection
            bOK = True

            ' The backward case mirrors the forward one: it tests the selection end, and if that
            ' is in a table the end is stored for MoveNext.
            Dim oTableCheckRange As Microsoft.Office.Interop.Word.Range = CType(oParent.Document, WordDocument).GetRange(newRange.End, newRange.End)
            m_bWithinTable = oTableCheckRange.Information(Microsoft.Office.Interop.Word.WdInformation.wdWithInTable)
            If m_bWithinTable Then
              m_iEndPosition = newRange.End
              SmIaWordDocumentLog.Trace("SmIaWordAreaEnumerator", "Initialize", _
                  "TABLE WORKAROUND: " & _
                  "Cursor is in Table. Selection has to be expanded to the start. " & _
                  "Storing EndPosition of Selection: " & m_iEndPosition, SmIaErrorLevel.Debug)
            End If

            ' Example: a selection of 120-130 becomes 0-130.
            newRange.MoveStart(Unit:=WdUnits.wdStory, Count:=-1)
        End Select

        m_oFilterRanges.Add(newRange)
      Else
        ' In this branch newRange stays Nothing, so the ranges from GetRanges are not widened
        ' below.
        For Each oRange As Microsoft.Office.Interop.Word.Range In CType(oParent.Document, WordDocument).GetRanges()
          m_oFilterRanges.Add(oRange)
        Next
      End If
    Else
      ' FurtherOptions carries a Word Range. It is duplicated so that the widening below does
      ' not change the caller's range.
      newRange = CType(oFilterOptions.FurtherOptions, Microsoft.Office.Interop.Word.Range).Duplicate

      m_oFilterRanges.Add(newRange)
    End If

    ' bOK is True only in the forward and backward selection cases. The widening therefore
    ' applies to a caller-supplied range and to a selection with any other ExpandDirection; for
    ' example, 50-60 becomes 49-60.
    If Not newRange Is Nothing AndAlso Not bOK Then
      ' bookmark checking is lower-exclusive, therefore we want one character in front of the range
      newRange.MoveStart(Microsoft.Office.Interop.Word.WdUnits.wdCharacter, -1)
    End If

    m_oParent = oParent
    m_oFilterOptions = oFilterOptions

    ' Enumerator is started _before_ the collection
    Reset()
    ' NextBookmark reads CurrentRange straight away, so the range enumerator must already sit on
    ' the first range.
    NextRange()
  End Sub

  Private Function NextRange() As Boolean
    m_bOnRange = m_oFilterRangeEnum.MoveNext()
    Return m_bOnRange
  End Function

  ''' <summary>
  ''' Advances to the next bookmark across all ranges. A True result means CurrentBookmark holds a
  ''' bookmark, and False means the last range is used up.
  ''' </summary>
  Private Function NextBookmark() As Boolean
    If CurrentRange Is Nothing Then
      Return False
    End If

    If (CurrentRange.Bookmarks.Count = 0 AndAlso CurrentRange.Start < CurrentRange.End) Then
      ' Hack to select areas which already were deleted in previous versions of the range
      ' Areas which are inside the range but were deleted before the range was created
      ' cannot be closed since they are missing. By expanding the range in section but
      ' outside of shrink the last area of the range is closed.
      SmIaWordDocumentLog.Trace("SmIaWordAreaEnumerator", "NextBookmark", "currentRange(" & _
        CurrentRange.Start() & "-" & CurrentRange.End() & ") has no bookmarks -> moveStart.", SmIaErrorLevel.Debug)

      CurrentRange.MoveStart(Microsoft.Office.Interop.Word.WdUnits.wdCharacter, 1)
    End If

    If m_oBookmarkEnum Is Nothing Then
      ' The bookmark enumerator is created lazily, once for each range.
      m_oBookmarkEnum = New SortingBookmarkEnumerator(CurrentRange.Bookmarks.GetEnumerator())
    End If

    If Not m_oBookmarkEnum.MoveNext() Then
      If Not NextRange() Then
        Return False
      End If

      ' Clearing it makes the recursive call build an enumerator over the new range's bookmarks.
      m_oBookmarkEnum = Nothing
      Return NextBookmark()
    End If

    Return True
  End Function

  ''' <summary>
  ''' Nothing while the range enumerator sits before the first range or past the last one.
  ''' </summary>
  Private ReadOnly Property CurrentRange() As Microsoft.Office.Interop.Word.Range
    Get
      If Not m_bOnRange Then Return Nothing
      Return CType(m_oFilterRangeEnum.Current, Microsoft.Office.Interop.Word.Range)
    End Get
  End Property

  Private ReadOnly Property CurrentBookmark() As Microsoft.Office.Interop.Word.Bookmark
    Get
      Return CType(m_oBookmarkEnum.Current, Microsoft.Office.Interop.Word.Bookmark)
    End Get
  End Property

  ' it is very conveniently to have an enumerator for AreaBookmarkNames, so that the invalid
  ' names are filtered out, however I don't know how to store the requested 
  ' AreaBookmarkName in our AreaCollection, so I modified the enumerator for Areas handling
  ' and simply store the widely used m_curAreaName instance and query the current Area
  ' by calling the Parent Collections AreaByBookmarkName
  Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
    Get
      ' Returns the area set by the last successful MoveNext, or Nothing before the first one.
      SmIaWordDocumentLog.MethodTrace("AreaEnumerator", "Current", "xxx")
      If (m_oCurArea Is Nothing) Then
        SmIaWordDocumentLog.Trace("SmIaWordDocument", "Current", _
          "returns nothing", SmIaErrorLevel.Error)
      Else
        SmIaWordDocumentLog.Trace("SmIaWordDocument", "Current", _
          String.Format("returns {0}", m_oCurArea.BookmarkName), SmIaErrorLevel.Debug)
      End If
      Return m_oCurArea
    End Get
  End Property

  ''' <summary>
  ''' The outer loop keeps fetching bookmarks until one resolves to an area. The inner loop
  ''' repeats while the current bookmark is being skipped; each skip has already advanced through
  ''' NextBookmark, so the loop re-reads CurrentBookmark.
  ''' </summary>
  Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
    SmIaWordDocumentLog.MethodTrace("AreaEnumerator", "MoveNext", "xxx")

    Dim bBookmarkFound As Boolean
    Dim oCandidateBookmark As Bookmark

    Do
      bBookmarkFound = NextBookmark()
      If Not bBookmarkFound Then
        Return False
      End If

      Dim bContinue As Boolean = True

      While bContinue
        oCandidateBookmark = CurrentBookmark
        Try
          ' Reading Name throws for a deleted bookmark. bContinue is cleared only after the read
          ' succeeds, so after the Catch advances, the loop checks the next bookmark.
          Dim sName As String = oCandidateBookmark.Name
          bContinue = False

          If m_bWithinTable Then
            If m_iStartPosition > -1 Then
              ' A bookmark is dropped only when both its ends lie before the stored start. With
              ' a stored start of 100, 40-90 is dropped and 90-120 is kept.
              If oCandidateBookmark.Start < m_iStartPosition AndAlso _
                oCandidateBookmark.End < m_iStartPosition Then
                SmIaWordDocumentLog.Trace("SmIaWordAreaEnumerator", "MoveNext", _
                  "TABLE WORKAROUND: Ignoring Bmk: " & oCandidateBookmark.Name & _
                  ": " & oCandidateBookmark.Start & "-" & oCandidateBookmark.End & _
                  " (Stored StartPosition: " & m_iStartPosition & ")", SmIaErrorLevel.Debug)

                bContinue = True
                If Not NextBookmark() Then
                  Return False
                End If
              End If
            ElseIf m_iEndPosition > -1 Then
              ' TABLE WORKAROUND: Selection mittig in Tabelle -> alle Bmk Nummern ingorieren, die größer .end
              ' und größer .start sind, da sie unmittelbar dahinter komplett deakitvert werden.
              If oCandidateBookmark.End > m_iEndPosition AndAlso oCandidateBookmark.Start > m_iEndPosition Then
                SmIaWordDocumentLog.Trace("SmIaWordAreaEnumerator", "MoveNext", _
                  "TABLE WORKAROUND: Ignoring Bmk: " & oCandidateBookmark.Name & _
                  ": " & oCandidateBookmark.Start & "-" & oCandidateBookmark.End & _
                  " (Stored EndPosition: " & m_iEndPosition & ")", SmIaErrorLevel.Debug)

                bContinue = True
                If Not NextBookmark() Then
                  Return False
                End If
              End If
            End If
          End If

        Catch
          If Not NextBookmark() Then
            Return False
          End If
        End Try
      End While

      ' for backwards compatibility, we emit invalid Area bookmarks to the ai provider
      ' first, the validity is checked like CreateValueMap in NetAI
      ' set area collections internal current Area record to oCandidateBookmark record
      ' first, test, if this area is already in collection:
      If IsValidAreaBookmark(oCandidateBookmark) Then
        Dim bIncludeArea As Boolean = True

        ' filter Ranges containing Areas outside of filter Range (e.g. Areas around Tables) anyway
        If m_oFilterOptions.ExcludeEnclosingAreas AndAlso _
          (oCandidateBookmark.End >= CurrentRange.End And oCandidateBookmark.Start <= CurrentRange.Start) Then
          bIncludeArea = False
        End If

        If bIncludeArea Then
          ' The parent collection is searched by name first. If it has no such area, the
          ' document may still supply one.
          m_oCurArea = m_oParent.AreaByBookmarkName(m_curBmkName.BookmarkName)
          If m_oCurArea Is Nothing Then
            ' area found which is not within the area colletion. check if AI consumer wants it:
            m_oCurArea = CType(m_oParent.Document, WordDocument).OnAreaNotInAreaCollection(m_curBmkName, oCandidateBookmark)
          End If

          ' Only an area that is not Nothing ends the loop; otherwise the next bookmark is
          ' tried.
          If Not m_oCurArea Is Nothing Then
            Exit Do
          End If
        End If
      End If
    Loop While True


    Return Not m_oCurArea Is Nothing
  End Function

  ''' <summary>
  ''' AreaTypes is used as a bit mask: the bookmark passes when its name is valid and its type
  ''' shares at least one bit with the mask.
  ''' </summary>
  Private Function IsValidAreaBookmark( _
        ByVal bmk As Bookmark) As Boolean

    m_curBmkName.BookmarkName = bmk.Name
    Return m_curBmkName.Valid AndAlso CBool(m_curBmkName.Type And m_oFilterOptions.AreaTypes)
  End Function

  ''' <summary>
  ''' Restarts over the stored ranges. Unlike Initialize, it does not move onto the first range.
  ''' </summary>
  Public Sub Reset() Implements System.Collections.IEnumerator.Reset
    SmIaWordDocumentLog.MethodTrace("AreaEnumerator", "Reset", "xxx")
    m_oFilterRangeEnum = m_oFilterRanges.GetEnumerator()
    m_bOnRange = False
    m_oBookmarkEnum = Nothing
    m_oCurArea = Nothing
  End Sub
#End Region

#Region "member variables"
  Private m_oCurArea As WordArea
  ''' <summary>
  ''' One instance is reused for every bookmark, so it always holds the most recently checked
  ''' name.
  ''' </summary>
  Private m_curBmkName As WordArea.AreaBookmarkName = New WordArea.AreaBookmarkName("")

  Private m_oParent As WordAreaCollection
  Private m_oBookmarkEnum As IEnumerator

  'AreaCollection.AreaFilterOption Values could change during runtime
  Private m_oFilterOptions As AreaCollection.AreaFilterOptions

  ' Stores Ranges selected based on m_oFilterOptions which are enumerated by m_oBookmarkEnum
  Private m_oFilterRangeEnum As IEnumerator
  ' True while m_oFilterRangeEnum sits on a range, as its last MoveNext returned.
  Private m_bOnRange As Boolean
  ''' <summary>
  ''' Filled by Initialize and walked by m_oFilterRangeEnum.
  ''' </summary>
  Private m_oFilterRanges As ArrayList = New ArrayList

  ' Workaround members to handle Tables
  Private m_iStartPosition As Integer
  Private m_iEndPosition As Integer
  ''' <summary>
  ''' Set from the selection edge in Initialize and used to switch on the table filter in
  ''' MoveNext. At most one of the two positions is set per Initialize.
  ''' </summary>
  Private m_bWithinTable As Boolean
#End Region

End Class
