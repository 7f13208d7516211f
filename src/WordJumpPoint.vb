' Manages a bracketed placeholder area in a Word document, built as a row of locked DOCVARIABLE
' fields. Each character, brackets included, is its own field whose code names a document variable
' "IA_DV_<character code>" holding that character. Create lays down the opening bracket, the body
' characters and the closing bracket, then sets the area over them. HasChanged and
' InitialStateChanged compare the live text with the expected "[body]" string, and
' CheckJumpPointBorders re-adds lost bracket fields. OnAttributeChanged swaps in a new body unless
' the shared AttributeLock is set, and CleanupJPFields removes the fields once per mode, tracked
' by the m_bCleaned flags.
Option Strict On

Imports System.Runtime.InteropServices
Imports SmIaTextDocument
Imports SmIaTextInterface
Imports TalleRia.Internal.Log
Imports System.Windows.Forms
Imports TalleRia.InterActive.Editor.TextInterface
Imports TalleRia.InterActive.Internal
Imports TalleRia.InterActive.Editor.TextInterface.AreaType
Imports WordInterop = Microsoft.Office.Interop.Word

Public Class WordJumpPoint
    Inherits WordArea
    Implements IJumpPointArea
    Implements IJumpPointAreaEx
#Region "Fields"
    ''' <summary>
    ''' Field codes recognised by IsJPField besides the IA_DV_ variable form; they match only
    ''' when the whole trimmed code equals them.
    ''' </summary>
    Private Const c_sFieldCodeBrackets As String = "IA_JP_BRACKET"
    Private Const c_sFieldCodeBody As String = "IA_JP_BODY"
    Private Const c_sOriginalJumpPointBody As String = "..."
    Private Const c_chOpeningBracket As Char = "["c
    Private Const c_chClosingBracket As Char = "]"c
    Private Const c_sOriginalJPString As String = "[...]"
    Private Const c_sDocVariablePrefix As String = "IA_DV_"
    ''' <summary>
    ''' Set once body fields (or all fields) have been deleted, so CleanupJPFields does not
    ''' rescan; UpdateJumpPointBody resets both after rebuilding the body.
    ''' </summary>
    Private m_bCleanedBody As Boolean
    Private m_bCleanedCompletely As Boolean
    ''' <summary>
    ''' Sticky: once HasChanged finds differing text this stays True, and UpdateJumpPointBody
    ''' then no longer overwrites the user's text.
    ''' </summary>
    Private m_bHasChanged As Boolean
    ''' <summary>
    ''' Nothing means the defaults "..." and "[...]" apply, via the OriginalJumpPointBody and
    ''' OriginalJPString properties.
    ''' </summary>
    Private m_sOriginalJumpPointBody As String
    Private m_sOriginalJPString As String


#End Region

#Region "Construction"

    Public Sub New()
        MyBase.New()
    End Sub


#End Region

#Region "Jump Point Fields (Private Methods)"

    ''' <summary>
    ''' Collects fields only from the parts of the area not covered by other areas, so fields of
    ''' nested areas are never returned or deleted.
    ''' </summary>
    Private Function GetJPFields(ByVal bBodyOnly As Boolean) As ArrayList
        Dim oAL As New ArrayList
        For Each oRange As OptimizedRanges.Range In GetAreaRanges()
            oAL.AddRange(GetJPFields(IaDoc.GetRange(Me.Range.StoryType, oRange.Start, oRange.End), bBodyOnly))
        Next
        Return oAL
    End Function

    ''' <summary>
    ''' Re-adds the document variables needed by jump-point fields in a range, so their results
    ''' can resolve. The Hashtable keeps each character code once, e.g. three "IA_DV_46" fields
    ''' give one variable. Any exception, including from Integer.Parse on an empty digit group,
    ''' is logged and stops the remaining additions.
    ''' </summary>
    Friend Shared Sub EnsureDocVariablesExist(ByVal oRng As WordInterop.Range)

        Try
            Dim oHT As New Hashtable
            Dim oRX As New Text.RegularExpressions.Regex("(?<Prefix>IA_DV_)(?<Character>\d*)")
            For Each oFld As WordInterop.Field In GetJPFields(oRng, False)
                Dim oMatch As Text.RegularExpressions.Match = oRX.Match(oFld.Code.Text)
                If oMatch.Success Then
                    oHT(Integer.Parse(oMatch.Groups("Character").Value)) = 1
                End If
            Next

            For Each iCharacterCode As Integer In oHT.Keys
                AddCharacterVariable(ChrW(iCharacterCode), CType(oRng.Parent, WordInterop.Document))
            Next

        Catch ex As Exception
            LogStatic(SmIaErrorLevel.SmIaError, "Error in EnsureDocVariablesExist which is ignored: " + ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Body fields are always included; bracket fields only when bBodyOnly is False.
    ''' </summary>
    Friend Shared Function GetJPFields(ByVal oRng As WordInterop.Range, ByVal bBodyOnly As Boolean) As Collection
        Dim col As New Collection
        For Each oField As WordInterop.Field In WordHelper.GetWordFields(oRng)
            If IsJPField(oField, True, Not bBodyOnly, Not bBodyOnly) Then
                col.Add(oField)
            End If
        Next

        Return col
    End Function

#End Region

#Region "Override IaWordArea"

    ''' <summary>
    ''' An empty range (start equal to end) counts as invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            With Me.Range
                Return .Start < .End
            End With
        End Get
    End Property

    Public Overrides ReadOnly Property Type() As AreaType
        Get
            Return AreaType.JumpPoint
        End Get
    End Property

    ''' <summary>
    ''' val becomes the new body, e.g. "name" gives the expected string "[name]". With
    ''' AttributeLock set, only the expected strings change and the fields are left as they are;
    ''' otherwise the body is rebuilt and undo history cleared so the rebuild cannot be undone.
    ''' </summary>
    Public Overrides Sub OnAttributeChanged(ByVal key As String, ByVal val As String)
        If SmIaTextDocumentBase.IsAttributeKey(key) Then
            If val Is Nothing Then
                m_sOriginalJumpPointBody = Nothing
                m_sOriginalJPString = Nothing
            Else
                m_sOriginalJumpPointBody = val
                m_sOriginalJPString = c_chOpeningBracket & val & c_chClosingBracket
            End If
            If Not m_bLocked Then
                UpdateJumpPointBody()
                IaDoc.WordDoc.UndoClear()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared, so one lock holds for every jump point at once.
    ''' </summary>
    Public Shared Property AttributeLock() As Boolean
        Get
            Return m_bLocked
        End Get
        Set(ByVal bValue As Boolean)
            m_bLocked = bValue
        End Set
    End Property
    ''' <summary>
    ''' Unlike HasChanged, this compares case-sensitively, does not cache, and does not repair
    ''' brackets.
    ''' </summary>
    Public ReadOnly Property InitialStateChanged() As Boolean
        Get
            If Me.Range.Duplicate.Text <> OriginalJPString Then
                Return True
            End If
            Return False
        End Get
    End Property
    Private ReadOnly Property OriginalJumpPointBody() As String
        Get
            If m_sOriginalJumpPointBody Is Nothing Then
                Return c_sOriginalJumpPointBody
            Else
                Return m_sOriginalJumpPointBody
            End If
        End Get
    End Property
    Private ReadOnly Property OriginalJPString() As String
        Get
            If m_sOriginalJPString Is Nothing Then
                Return c_sOriginalJPString
            Else
                Return m_sOriginalJPString
            End If
        End Get
    End Property

    Private Shared m_bLocked As Boolean = False

    ''' <summary>
    ''' Does nothing after the user has changed the text. Body fields are removed first, then
    ''' the new body goes right after the first remaining jump-point field, normally the opening
    ''' bracket; with none found it goes at the area start.
    ''' </summary>
    Private Sub UpdateJumpPointBody()
        If Not m_bHasChanged Then
            Try
                IaDoc.BeginChanging()
                CleanupJPFields(True)
                ' Reset because the body is about to be re-created; otherwise later cleanups
                ' would skip the new fields.
                m_bCleanedBody = False
                m_bCleanedCompletely = False
                m_bHasChanged = False
                Dim iInsertionPos As Integer = Range.Start
                Dim bFoundOpeningField As Boolean
                For Each oField As WordInterop.Field In GetJPFields(Range, False)
                    ' Stops on the second iteration, so only the first field sets the
                    ' insertion point.
                    If bFoundOpeningField Then Exit For
                    iInsertionPos = WordHelper.GetWordFieldEnd(oField)
                    bFoundOpeningField = True
                Next
                InsertOriginalBody(IaDoc.GetRange(Me.Range.StoryType, iInsertionPos, iInsertionPos))
            Finally
                IaDoc.EndChanging()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' One field per character, in order, because AddCharacterField moves oRng past each new
    ''' field; "..." yields three fields on IA_DV_46.
    ''' </summary>
    Private Sub InsertOriginalBody(ByVal oRng As WordInterop.Range)
        For Each chr As Char In OriginalJumpPointBody
            AddCharacterField(chr, oRng)
        Next
    End Sub

#End Region

#Region "IJumpPointArea"

    ''' <summary>
    ''' Puts the cursor inside the brackets: an unchanged "[...]" selects "...", so dictation
    ''' replaces it, while a changed area gets a collapsed cursor just before "]" so text is
    ''' appended. Errors are logged and rethrown.
    ''' </summary>
    Public Sub [GoTo]() Implements IJumpPointArea.[GoTo]
        Using aLog As New SmIaWordDocumentLog(NameOf(WordJumpPoint), NameOf([GoTo]))
            Try
                Dim oTmpRng As WordInterop.Range = Me.Range.Duplicate

                ' The trailing bracket is dropped first in both cases, which is why collapsing
                ' to the end lands before "]".
                If oTmpRng.Characters.Last.Text = "]" Then
                    oTmpRng.MoveEnd(WordInterop.WdUnits.wdCharacter, -1)
                End If

                If HasChanged Then
                    oTmpRng.Collapse(WordInterop.WdCollapseDirection.wdCollapseEnd)
                Else
                    If oTmpRng.Characters.First.Text = "[" Then
                        oTmpRng.MoveStart(WordInterop.WdUnits.wdCharacter, 1)
                    End If
                End If
                IaDoc.SelectNoActivate(oTmpRng)
            Catch ex As Exception
                SmIaWordDocumentLog.Trace(NameOf(WordJumpPoint), NameOf([GoTo]), ex.ToString, SmIaErrorLevel.SmIaError)
                Throw
            End Try
        End Using
    End Sub
    Public Function GetText() As String Implements IJumpPointArea.GetText
        Return Range.Text
    End Function
#End Region

#Region "IJumpPointAreaEx"
    ''' <summary>
    ''' Case-insensitive: "[...]" and "[...]" in other case both count as unchanged. When the
    ''' texts differ and the brackets needed repair, the getter exits returning False without
    ''' setting the flag, so the next call checks again; otherwise the flag is set and stays
    ''' set.
    ''' </summary>
    Public ReadOnly Property HasChanged() As Boolean Implements IJumpPointAreaEx.HasChanged
        Get
            If Not m_bHasChanged Then
                Dim oRng As WordInterop.Range = Me.Range.Duplicate
                '' compare strings in lower case
                Dim sString As String = oRng.Text
                Dim sJPString As String = OriginalJPString
                If sString Is Nothing Then
                    sString = ""
                End If
                sString = sString.ToLower()
                sJPString = sJPString.ToLower()
                If sString <> sJPString Then
                    ' Hidden text is included so that bracket fields still present but hidden
                    ' are seen by the border check.
                    oRng.TextRetrievalMode.IncludeHiddenText = True
                    ' it could be that the open/close bracket may be deleted during dictation...
                    Dim sText As String = oRng.Text
                    If CheckJumpPointBorders(sText) Then Exit Property
                    ' Same values as the comparison above, so once the border check did not
                    ' repair anything this always sets the flag.
                    If sString <> sJPString Then
                        m_bHasChanged = True
                        Log(SmIaErrorLevel.SmIaInformation, $"HasChanged changed to true because strings don't match (orig: {OriginalJPString}, actual: {oRng.Text})")
                    End If
                End If
            End If

            Return m_bHasChanged
        End Get
    End Property
#End Region

#Region "Cleanup"
    ''' <summary>
    ''' All fields, brackets included, are deleted before the base cleanup, which runs only
    ''' while the area still exists.
    ''' </summary>
    Public Overrides Sub Cleanup()
        Try
            IaDoc.BeginChanging()
            CleanupJPFields(False)
            If Exists Then
                MyBase.Cleanup()
            End If
        Finally
            IaDoc.EndChanging()
        End Try
    End Sub
    ''' <summary>
    ''' After renaming, the text is read including hidden text and any missing bracket fields
    ''' are restored.
    ''' </summary>
    Public Overrides Sub SynchronizeName(ByVal iNewID As Integer, ByVal bIgnoreExisting As Boolean)
        MyBase.SynchronizeName(iNewID, bIgnoreExisting)
        ' check borders
        Dim oRng As WordInterop.Range = Me.Range
        oRng.TextRetrievalMode.IncludeHiddenText = True
        CheckJumpPointBorders(WordHelper.AntiProtectionGetText(oRng))
    End Sub

    ''' <summary>
    ''' Returns True only when a bracket was missing from the text and at least one jump-point
    ''' field remained to rebuild around. Example: text "...]" with first field a body field
    ''' gets a new "[" field at the area start, and the area is reset to span from the first
    ''' field's start to the last field's end. With no fields nothing is repaired and False is
    ''' returned.
    ''' </summary>
    Private Function CheckJumpPointBorders(ByVal sAreaText As String) As Boolean
        If sAreaText Is Nothing Then
            'in some case we had null, but the area still exists in the bookmarks
            Log(SmIaErrorLevel.SmIaError, "Destroyed Jumppoint detected")
            Return False
        End If

        Dim bResult As Boolean
        If (Not sAreaText.StartsWith(CStr(c_chOpeningBracket))) _
            OrElse (Not sAreaText.EndsWith(CStr(c_chClosingBracket))) Then
            Dim col As ArrayList = GetJPFields(False)
            If col.Count > 0 Then
                If Not IsJPField(CType(col(0), WordInterop.Field), False, True, False) Then
                    col.Insert(0, AddCharacterField(CStr(c_chOpeningBracket), IaDoc.GetRange(Me.Range.Start, Me.Range.Start)))
                End If
                If Not IsJPField(CType(col(col.Count - 1), WordInterop.Field), False, False, True) Then
                    col.Add(AddCharacterField(CStr(c_chClosingBracket), IaDoc.GetRange(Me.Range.End, Me.Range.End)))
                End If
                RestoreArea(WordHelper.GetWordFieldStart(CType(col(0), WordInterop.Field)), WordHelper.GetWordFieldEnd(CType(col(col.Count - 1), WordInterop.Field)))
                bResult = True
            End If
        End If
        Return bResult
    End Function
    Public Sub CleanupJPFields(ByVal bBodyOnly As Boolean)
        ' Runs a body-only pass only if the body is not yet cleaned, and a full pass only if
        ' not completely cleaned, so each kind of deletion happens once until
        ' UpdateJumpPointBody resets the flags.
        If (bBodyOnly And Not m_bCleanedBody) Or (Not bBodyOnly And Not m_bCleanedCompletely) Then
            Dim al As ArrayList = Me.GetJPFields(bBodyOnly)
            If al.Count > 0 Then
                Dim bDeleted As Boolean
                Try
                    IaDoc.BeginChanging()
                    For Each oField As WordInterop.Field In al
                        oField.Delete()
                        bDeleted = True
                    Next
                Finally
                    IaDoc.EndChanging()
                End Try
                If bDeleted Then
                    ' Undo history is cleared only when fields were actually deleted.
                    IaDoc.WordDoc.UndoClear()
                End If
            End If
            '' clean body first
            m_bCleanedBody = True
            ' then cleanup the whole area
            m_bCleanedCompletely = Not bBodyOnly
        End If
    End Sub

    ''' <summary>
    ''' Each AddCharacterField leaves range collapsed after the field it added; resetting Start
    ''' to startPos makes range cover all inserted fields before RestoreArea sets the area to
    ''' it.
    ''' </summary>
    Protected Overrides Sub Create(ByVal range As WordInterop.Range)
        Try
            IaDoc.BeginChanging()
            MyBase.Create(range)
            Dim startPos As Integer = range.Start
            AddCharacterField(CStr(c_chOpeningBracket), range)
            InsertOriginalBody(range)
            AddCharacterField(CStr(c_chClosingBracket), range)
            range.Start = startPos
            RestoreArea(range)
        Finally
            IaDoc.EndChanging()
        End Try
    End Sub
#End Region

#Region "CharacterField"
    ''' <summary>
    ''' Name is the prefix plus the character code, e.g. "[" gives "IA_DV_91" and "]" gives
    ''' "IA_DV_93"; IsJPField relies on these two names to tell brackets from body.
    ''' </summary>
    Private Shared Function GetCharacterVariableName(ByVal chr As Char) As String
        Return c_sDocVariablePrefix & AscW(chr).ToString
    End Function

    Private Sub AddCharacterVariable(ByVal chr As String)

        AddCharacterVariable(chr, IaDoc.WordDoc)

    End Sub

    ''' <summary>
    ''' Failures from Variables.Add are swallowed, so calling this for an existing variable is
    ''' harmless.
    ''' </summary>
    Private Shared Sub AddCharacterVariable(ByVal chr As String, ByVal wordDoc As WordInterop.Document)

        Try
            wordDoc.Variables.Add(GetCharacterVariableName(CChar(chr)), chr)
        Catch ex As Exception
            'ignore the error - the variable already exists or (in case we protect) we have no permission
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a DOCVARIABLE field showing the character, locked so updates leave its result
    ''' alone, with codes hidden and highlight reset. oRng is moved to the field end so
    ''' consecutive calls insert in sequence; the field is returned for callers that track
    ''' bracket positions.
    ''' </summary>
    Private Function AddCharacterField(ByVal oCharacter As String, ByRef oRng As WordInterop.Range) As WordInterop.Field
        If oRng Is Nothing Then
            Throw New ArgumentException("Range cannot be null", "oRng")
        End If
        If IaDoc.WordDoc.Fields Is Nothing Then
            Throw New ApplicationException("WordInterop.Document.Fields is not set to an instance of an object.")
        End If
        ' The variable must exist before the field is added, otherwise the field has no value
        ' to display.
        AddCharacterVariable(CChar(oCharacter))
        Dim oField As WordInterop.Field = IaDoc.WordDoc.Fields.Add(oRng, WordInterop.WdFieldType.wdFieldDocVariable,
                                               GetCharacterVariableName(CChar(oCharacter)), System.Reflection.Missing.Value)

        oField.Result.HighlightColorIndex = WordInterop.WdColorIndex.wdAuto
        oField.ShowCodes = False
        oField.Locked = True
        Dim iInsertionPos As Integer = WordHelper.GetWordFieldEnd(oField)
        oRng.SetRange(iInsertionPos, iInsertionPos)
        Return oField
    End Function

#End Region

#Region "Private Helpers"
    ''' <summary>
    ''' Gets a collection of ranges in the jump point range which do not belong to other bookmarks, that is all white spaces within the jump point without the jump point itself
    ''' </summary>
    Private Function GetAreaRanges() As IEnumerable
        Dim oAreaRngs As New OptimizedRanges

        ' Set during enumeration so areas found by GetAreas are not synchronised as new areas.
        IaDoc.AvoidSynchronisationOfNewAreas = True

        For Each oWordArea As WordArea In IaDoc.GetAreas(Me.Range, AreaType.Any, True)
            If oWordArea.BookmarkName <> Me.BookmarkName Then
                AddSplitArea(oAreaRngs, oWordArea.Range.Start, oWordArea.Range.End)
            End If
        Next

        Dim res As IEnumerable = oAreaRngs.GetWhiteSpaces(Me.Range.Start, Me.Range.End)
        IaDoc.AvoidSynchronisationOfNewAreas = False
        Return res
    End Function

    ''' <summary>
    ''' Adds (and splits if necessary) an area to a a list of ranges
    ''' </summary>
    Private Sub AddSplitArea(ByRef oSortedList As OptimizedRanges, ByVal iRangeStart As Integer, ByVal iRangeEnd As Integer)
        ' Areas fully outside the jump point, or covering it entirely, are skipped; only
        ' partial overlaps and nested areas are recorded. Example: jump point 10–20 records an
        ' area at 12–15 but not one at 5–25.
        Dim iThisRangeStart As Integer = Me.Range.Start
        Dim iThisRangeEnd As Integer = Me.Range.End
        '' is the new range within the jump point range? (i.e. a nested area)
        If iRangeEnd <= iThisRangeStart Or iRangeStart >= iThisRangeEnd Then Exit Sub
        '' does the new range overlap the jump point?
        If iRangeStart <= iThisRangeStart And iRangeEnd >= iThisRangeEnd Then
            '' new block: jp is completely overlapped
            Exit Sub
        End If

        oSortedList.AddRange(iRangeStart, iRangeEnd)
    End Sub

    ''' <summary>
    ''' Flags select which kinds to accept. A code with the IA_DV_ prefix is a body field if it
    ''' names neither bracket variable, an opening bracket if it names IA_DV_91, a closing one
    ''' if IA_DV_93. Other codes must equal IA_JP_BODY, or IA_JP_BRACKET with the matching
    ''' bracket as the field result.
    ''' </summary>
    Private Shared Function IsJPField(ByVal oFld As WordInterop.Field,
        ByVal isBodyField As Boolean,
        ByVal isOpenBracketField As Boolean, ByVal isCloseBracketField As Boolean) As Boolean
        Dim sfldCode As String = oFld.Code.Text.Trim()

        ' simply search for word field variable which starts with IA_DV_...
        If sfldCode.IndexOf(c_sDocVariablePrefix) > -1 Then
            If isBodyField = True AndAlso sfldCode.IndexOf(GetCharacterVariableName("["c)) = -1 AndAlso sfldCode.IndexOf(GetCharacterVariableName("]"c)) = -1 Then
                Return True
            End If
            If isOpenBracketField = True AndAlso sfldCode.IndexOf(GetCharacterVariableName("["c)) > -1 Then
                Return True
            End If
            If isCloseBracketField = True AndAlso sfldCode.IndexOf(GetCharacterVariableName("]"c)) > -1 Then
                Return True
            End If
            Return False
        End If

        If sfldCode = c_sFieldCodeBody And isBodyField = True Then
            Return True
        Else
            If sfldCode = c_sFieldCodeBrackets Then
                If isOpenBracketField AndAlso oFld.Result.Text = CStr(c_chOpeningBracket) OrElse
                    isCloseBracketField AndAlso oFld.Result.Text = CStr(c_chClosingBracket) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function
#End Region

#Region "Private Logging"

    Private Sub Log(ByVal logLevel As SmIaErrorLevel, ByVal str As String)
        SmIaWordDocumentLog.Trace("SmIaWordDocument", NameOf(WordJumpPoint), str, logLevel)
    End Sub

    ''' <summary>
    ''' Shared counterpart of Log for shared members, writing to the same trace source.
    ''' </summary>
    Private Shared Sub LogStatic(ByVal logLevel As SmIaErrorLevel, ByVal str As String)
        SmIaWordDocumentLog.Trace("SmIaWordDocument", NameOf(WordJumpPoint), str, logLevel)
    End Sub

#End Region

End Class
