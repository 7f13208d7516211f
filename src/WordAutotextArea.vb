' Keeps track of inserted template text blocks in a Word document so they can be highlighted until
' someone edits them. The three SetAutotext entry points each pair an insertion routine with its
' argument and pass both to InternalSetAutotext. When an existing area is initialised, StoreText
' splits the area into pieces around jump points and fields and stores each piece's text. The
' visualisation guard later calls CheckHighlighting. If any piece's text differs from what was
' stored, Cleanup removes the highlight and clears Word's undo list. Show moves the cursor to a
' jump point inside the area.
Imports TalleRia.InterActive.Editor.TextInterface
Imports TalleRia.InterActive.Internal
Imports TalleRia.InterActive.Editor.Internal

Partial Public Class WordAutotextArea
    Inherits WordArea
    Implements TalleRia.InterActive.Editor.TextInterface.IAutotextArea
    Implements IInternalAutotextArea

#Region "Fields"

    ''' <summary>
    ''' Pieces of the area that lie between jump points and fields, each holding its text as it
    ''' was when stored; Nothing until StoreText runs, and HasChanged and Highlight then do
    ''' nothing.
    ''' </summary>
    Private m_oColControlledRanges As Collection
    ''' <summary>
    ''' Backing field for SpeechRelated, which decides whether Type reports
    ''' SpeechRelatedAutotext or Autotext.
    ''' </summary>
    Private m_speechRelated As Boolean

#End Region

    ''' <summary>
    ''' Inserts text from a file into the area.
    ''' </summary>
    ''' <param name="fileName">The name and path of the RTF file to insert.</param>
    ''' <param name="metaData">Currently unused parameter</param>
    Public Sub SetAutotext(ByVal fileName As String, ByVal metaData As Object, ByVal AutotextName As String, ByVal leadingBlank As Boolean, ByVal trailingBlank As Boolean) Implements TalleRia.InterActive.Editor.TextInterface.IAutotextArea.SetAutotext
        SmIaWordDocumentLog.MethodTrace("WordAutoTextArea", "SetAutoText", _
            New Object() {"fileName: " & fileName & ", AutoTextName: " & AutotextName _
            & ", leadingBlank: " & leadingBlank _
            & ", trailingBlank: " & trailingBlank})
        ' A null or empty file name returns before anything is inserted.
        If fileName = vbNullString Or fileName = "" Then
            Exit Sub
        End If

        ' The file name and autotext name travel as one boxed structure through the Object
        ' argument, and InsertTextFromFile casts it back.
        Dim args As InsertTextFromFileArgs
        args.FileName = fileName
        args.AutotextName = AutotextName
        ' Nothing is inserted here: the insertion routine and its argument go to
        ' InternalSetAutotext together with the blank flags.
        Me.InternalSetAutotext(New InsertTextForMacro(AddressOf Me.InsertTextFromFile), args, leadingBlank, trailingBlank)
    End Sub


    ''' <summary>
    ''' Inserts text from a string(byte array) into the area.
    ''' </summary>
    ''' <param name="documentData">The string(byte array) to insert.</param>
    Public Sub SetAutotextFromMemory(ByVal documentData As Byte(), ByVal metaData As Byte(), ByVal leadingBlank As Boolean, ByVal trailingBlank As Boolean) Implements TalleRia.InterActive.Editor.TextInterface.IAutotextArea.SetAutotextFromMemory
        ' Null data returns without inserting; an empty array is still passed on to
        ' deserialisation.
        If documentData Is Nothing Then
            Return
        End If

        InternalSetAutotext(New InsertTextForMacro(AddressOf Me.InsertTextFromMemory), documentData, leadingBlank, trailingBlank)
    End Sub


    ''' <summary>
    ''' Inserts text from a string into the area.
    ''' </summary>
    ''' <param name="text">The string to insert.</param>
    Public Sub SetAutotextFromString(ByVal text As String, ByVal leadingBlank As Boolean, ByVal trailingBlank As Boolean) Implements TalleRia.InterActive.Editor.TextInterface.IAutotextArea.SetAutotextFromString
        ' A null or empty string inserts nothing.
        If text = vbNullString Or text = "" Then
            Exit Sub
        End If
        InternalSetAutotext(New InsertTextForMacro(AddressOf Me.InsertTextFromString), text, leadingBlank, trailingBlank)
    End Sub


    ' Insert Text from a file (rft, docx)
    Private Sub InsertTextFromFile(ByVal oRng As Microsoft.Office.Interop.Word.Range, ByVal args As Object, ByRef bDeleteDummyParagraph As Boolean)
        ' With an empty AutotextName the whole file is inserted and bDeleteDummyParagraph
        ' becomes True. With a name, only the range of that name inside the file is inserted,
        ' and the flag becomes False.
        Dim data As InsertTextFromFileArgs = CType(args, InsertTextFromFileArgs)

        'Insert the file
        oRng.InsertFile(data.FileName, data.AutotextName, _
                        False, False, False)

        ' Did we add an autotext? 
        bDeleteDummyParagraph = data.AutotextName.Length = 0

        ' A bookmark with the autotext's name that was brought into the document is deleted.
        ' If that fails, for example because the autotext was empty and no bookmark exists,
        ' the exception is only logged at Info level.
        If Not bDeleteDummyParagraph Then
            ' Since text was transfered to document, bookmark is not needed any more.
            Try
                ' Autotext would now not keep its original meta data, so it will be deleted from memory.
                IaDoc.GetBmk(data.AutotextName).Delete()
            Catch ex As Exception
                Log(SmIaErrorLevel.Info, "SetAutotext: Exception was thrown while deleting Autotext bookmark. " _
                      + "This is ok when it is an empty Autotext. (exception message: " + ex.Message)
            End Try
        End If
    End Sub


    ' Insert text from string (rft, docx)
    Private Sub InsertTextFromString(ByVal oRng As Microsoft.Office.Interop.Word.Range, ByVal args As Object, ByRef bDeleteDummyParagraph As Boolean)
        ' Assigning Text replaces whatever the range held with the plain string, so no
        ' formatting is carried over.
        oRng.Text = CStr(args)

        ' Hidden flag has to be 0 and not False for new content
        oRng.Font.Hidden = 0
        bDeleteDummyParagraph = False
    End Sub


    ' Insert text from memory (vwd)
    Private Sub InsertTextFromMemory(ByVal oRng As Microsoft.Office.Interop.Word.Range, ByVal args As Object, ByRef bDeleteDummyParagraph As Boolean)
        ' The bytes are deserialised into a document representation, and its elements are then
        ' searched by story type.
        Dim vwd As DocumentMemoryRepresentation = IaDoc.DeserializeDocumentData(CType(args, Byte()))
        bDeleteDummyParagraph = True

        Dim i As Integer
        For i = 0 To vwd.DataElements.Length - 1
            Dim rde As RangeDataElement = vwd.DataElements(i)

            ' Only the first main-text-story element is loaded into the range and the loop
            ' stops there; header, footer and other story elements are skipped.
            Select Case rde.StoryType
                Case Microsoft.Office.Interop.Word.WdStoryType.wdMainTextStory
                    IaDoc.LoadRangeFromMemory(oRng, rde, True, True)
                    Exit For
            End Select
        Next i
    End Sub

    ''' <summary>
    ''' Goes through the jump points inside the area in the order GetAreas returns them. It
    ''' keeps going while each one lies inside the one before it, and stops at the first one
    ''' that does not. Example: if A is followed by B and B lies outside A, the cursor goes to
    ''' A; if B lies inside A and the list ends, the loop variable keeps B. With no jump points
    ''' nothing happens.
    ''' </summary>
    Private Sub CheckAndGotoJumpPoint()
        Dim oJumpPoint As WordJumpPoint = Nothing
        Dim oPrevJumpPoint As WordJumpPoint = Nothing

        ' Find jump points
        Dim oAreas As IAreaCollection = IaDoc.GetAreas(Me.Range, AreaType.JumpPoint, True) ' Returns an empty collection if no jumppoints are found.
        For Each oJumpPoint In oAreas
            If oPrevJumpPoint IsNot Nothing Then
                If Not oJumpPoint.Range.InRange(oPrevJumpPoint.Range) Then
                    oJumpPoint = oPrevJumpPoint
                    Exit For
                End If
            End If

            oPrevJumpPoint = oJumpPoint
        Next

        ' Go to first jumppoint
        If oJumpPoint IsNot Nothing Then
            ' Moves the cursor to the chosen jump point.
            oJumpPoint.GoTo()
        End If

    End Sub

    ''' <summary>
    ''' The base class shows or hides the area first; only when it is shown does the cursor move
    ''' to a jump point inside it.
    ''' </summary>
    Public Overrides Sub Show(ByVal showArea As Boolean)
        SmIaWordDocumentLog.MethodTrace("WordAutoTextArea", "Show", showArea)

        MyBase.Show(showArea)
        If showArea Then
            CheckAndGotoJumpPoint()
        End If
    End Sub

    Public Property SpeechRelated() As Boolean Implements IInternalAutotextArea.SpeechRelated
        Set(ByVal value As Boolean)
            m_speechRelated = value
        End Set
        Get
            Return m_speechRelated
        End Get
    End Property

    ''' <summary>
    ''' For an existing area, the text of each piece is stored now, so later edits can be
    ''' detected against it.
    ''' </summary>
    Protected Overrides Sub OnInitExisting()
        StoreText()
    End Sub


    ''' <summary>
    ''' A speech-related autotext and a plain one differ only in the type they report here, and
    ''' the guard looks for both types.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AreaType
        Get
            If m_speechRelated Then
                Return AreaType.SpeechRelatedAutotext
            Else
                Return AreaType.Autotext
            End If
        End Get
    End Property

    ''' <summary>
    ''' Remove markup from area.
    ''' </summary>
    Public Overrides Sub Cleanup()
        ' Turning Highlight off sets every stored piece back to wdAuto before the base cleanup
        ' runs.
        Highlight = False
        MyBase.Cleanup()
        ' Clear the Undo list of the Word object model, so Ctrl-Z will not pass
        ' text corrected from a voice command.
        IaDoc.WordDoc.UndoClear()
    End Sub

    ''' <summary>
    ''' Writing True applies the guard's AutotextHighlightColor to each stored piece, and
    ''' writing False applies wdAuto. Nothing happens before StoreText has run.
    ''' </summary>
    Private WriteOnly Property Highlight() As Boolean
        Set(ByVal value As Boolean)
            If m_oColControlledRanges IsNot Nothing Then
                Dim colorIndex As Microsoft.Office.Interop.Word.WdColorIndex = Microsoft.Office.Interop.Word.WdColorIndex.wdAuto
                If value Then
                    colorIndex = CType(DirectCast(IaDoc, SmIaTextDocumentBase).VisualisationGuard.AutotextHighlightColor, Microsoft.Office.Interop.Word.WdColorIndex)
                End If

                ' If the configured colour equals wdByAuthor, the ranges are left untouched.
                If colorIndex <> Microsoft.Office.Interop.Word.WdColorIndex.wdByAuthor Then
                    Log(SmIaErrorLevel.VERBOSE, "Highlight set to " & colorIndex.ToString)
                    Dim oControlledRange As ControlledRange = Nothing
                    For Each oControlledRange In m_oColControlledRanges
                        ' The colour is written only where it differs, which avoids needless
                        ' changes to the document.
                        If oControlledRange.Range.HighlightColorIndex <> colorIndex Then
                            oControlledRange.Range.HighlightColorIndex = colorIndex
                        End If
                    Next

                    ' After the loop the variable holds the last piece. A collapsed range at
                    ' its end is set to wdAuto, so the end of the autotext is not highlighted.
                    If oControlledRange IsNot Nothing Then
                        ' Collapse at end of range!
                        Dim oUnhighlightedRange As Microsoft.Office.Interop.Word.Range = oControlledRange.Range.Duplicate()
                        oUnhighlightedRange.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseEnd)
                        ' Remove highlight at end of document
                        oUnhighlightedRange.HighlightColorIndex = Microsoft.Office.Interop.Word.WdColorIndex.wdAuto
                    End If
                End If
            End If
        End Set
    End Property

    Public Sub RefreshHighlighting()
        Highlight = True
    End Sub


    ''' <summary>
    ''' Walks the excluded ranges and keeps the gaps between them. Example: an area from 100 to
    ''' 200 with excluded ranges 120–130 and 150–160 gives pieces 100–120, 130–150 and 160–200.
    ''' Duplicate gives each piece its own Range object, whose bounds Word moves as text around
    ''' it is edited.
    ''' </summary>
    Private Sub StoreText()
        m_oColControlledRanges = New Collection()
        Dim docRange As Microsoft.Office.Interop.Word.Range = Me.Range
        Dim iAreaStart As Integer = docRange.Start
        For Each excludedRange As TalleRia.InterActive.Internal.OptimizedRanges.Range In FindExcludedRanges()
            ' When an excluded range starts exactly where the previous gap begins, no empty
            ' piece is added.
            If iAreaStart <> excludedRange.Start Then
                Try
                    m_oColControlledRanges.Add( _
                        New ControlledRange(IaDoc.GetRange(Me.Range.StoryType, iAreaStart, excludedRange.Start).Duplicate()))
                Catch ex As Exception
                    Log(SmIaErrorLevel.Warning, "Exception in StoreText: " & ex.ToString())
                End Try
            End If
            ' The next gap begins after the current excluded range, which assumes the ranges
            ' come in ascending order.
            iAreaStart = excludedRange.End

            'HACK:
            'Couldn't figure out a way to set highlighting to automatic - setting the highlighting
            'to wdBlack always yielded wdYellow as color.
            ' Replacing by setting the highlight color to wdAuto


            Try
                ' Jump points and fields inside the autotext are set to wdAuto so they are not
                ' highlighted; if this fails, for example on a field, it is ignored.
                IaDoc.GetRange(Me.Range.StoryType, excludedRange.Start, excludedRange.End).HighlightColorIndex = Microsoft.Office.Interop.Word.WdColorIndex.wdAuto

            Catch ex As Exception

                'This is also done for fields. This is not important, so we just leave them alone.
            End Try


        Next
        ' Adds the text after the last excluded range, or the whole area when nothing was
        ' excluded.
        If iAreaStart < docRange.End Then
            m_oColControlledRanges.Add( _
            New ControlledRange(IaDoc.GetRange(docRange.StoryType, iAreaStart, docRange.End).Duplicate()))
        End If
    End Sub

    ''' <summary>
    ''' Collects the start and end of every jump point that lies inside this area and of every
    ''' field in it; these spans are left out of change detection and highlighting.
    ''' </summary>
    Private Function FindExcludedRanges() As TalleRia.InterActive.Internal.OptimizedRanges
        Dim result As New TalleRia.InterActive.Internal.OptimizedRanges()
        If Not Exists Then
            Return Nothing
        End If
        Dim oJumpPoint As WordJumpPoint
        For Each oJumpPoint In IaDoc.GetAreas(Me.Range, AreaType.JumpPoint, True)
            If oJumpPoint.Range.InRange(Me.Range) Then
                result.AddRange(oJumpPoint.Range.Start, oJumpPoint.Range.End)
            End If
        Next
        For Each field As Microsoft.Office.Interop.Word.Field In WordHelper.GetWordFields(Me.Range)
            result.AddRange(WordHelper.GetWordFieldStart(field), WordHelper.GetWordFieldEnd(field))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Works around a bug in Word XP #895159
    ''' "Autotext highlighting changes on save"
    ''' </summary>
    Public Sub CheckHighlighting()
        Log(SmIaErrorLevel.VERBOSE, "CheckHighlighting")
        ' Any edit to a stored piece removes the highlight permanently through Cleanup, which
        ' also clears the undo list.
        If HasChanged Then
            Me.Cleanup()
        End If
    End Sub

    ''' <summary>
    ''' True as soon as one stored piece's current text differs from its stored text; False when
    ''' nothing has been stored yet.
    ''' </summary>
    Private ReadOnly Property HasChanged() As Boolean
        Get
            If m_oColControlledRanges Is Nothing Then
                Return False
            End If

            Dim oControlledRange As ControlledRange
            For Each oControlledRange In m_oColControlledRanges
                If oControlledRange.HasChanged Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ' Writes a log message to the log file
    Private Sub Log(ByVal enLogLevel As SmIaErrorLevel, ByVal str As String)
        ' Exceptions from the trace are swallowed so that logging can never interrupt editing.
        Try
            SmIaWordDocumentLog.Trace("SmIaWordDocument", "AutoText(" & BookmarkName & ")", str, _
                                      enLogLevel)
        Catch exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Pairs a Word range with its text as it was when the range was created.
    ''' </summary>
    Private Class ControlledRange
        Public Sub New(ByVal oRng As Microsoft.Office.Interop.Word.Range)
            m_oRng = oRng
            m_sText = oRng.Text
        End Sub

        Public ReadOnly Property HasChanged() As Boolean
            Get
                ' This is an exact string comparison, so any change, even whitespace, counts.
                Return Not m_sText.Equals(m_oRng.Text)
            End Get
        End Property

        Public ReadOnly Property Range() As Microsoft.Office.Interop.Word.Range
            Get
                Return m_oRng
            End Get
        End Property

        ''' <summary>
        ''' Clamps the range to the given limits. Example: a range 90–210 with limits 100 and
        ''' 200 becomes 100–200; a range already inside is unchanged.
        ''' </summary>
        Public Sub AdjustRange(ByVal iMinRangeStart As Integer, ByVal iMaxRangeEnd As Integer)
            If m_oRng.Start < iMinRangeStart Then
                m_oRng.Start = iMinRangeStart
            End If
            If m_oRng.End > iMaxRangeEnd Then
                m_oRng.End = iMaxRangeEnd
            End If
        End Sub


        Private m_oRng As Microsoft.Office.Interop.Word.Range
        Private m_sText As String
    End Class

    ''' <summary>
    ''' Signature shared by the three insertion routines: each fills the given range from args
    ''' and reports through bDeleteDummyParagraph whether a dummy paragraph should be removed.
    ''' </summary>
    Public Delegate Sub InsertTextForMacro(ByVal oRng As Microsoft.Office.Interop.Word.Range, ByVal args As Object, ByRef bDeleteDummyParagraph As Boolean)

    ''' <summary>
    ''' Carries both file-insertion arguments through the single Object parameter of the
    ''' insertion delegate.
    ''' </summary>
    Private Structure InsertTextFromFileArgs
        Public FileName As String
        Public AutotextName As String
    End Structure

    ''' <summary>
    ''' Replaces the area's content with what insertText puts into its range, drops the dummy
    ''' final paragraph when asked, marks the area over the new content with the blanks asked
    ''' for outside it, gives the areas brought in new ids and highlights the autotext.
    ''' </summary>
    Private Sub InternalSetAutotext(ByVal insertText As InsertTextForMacro, ByVal args As Object, ByVal leadingBlank As Boolean, ByVal trailingBlank As Boolean)
        Try
            IaDoc.BeginChanging()
            Highlight = False
            Dim oRng As Microsoft.Office.Interop.Word.Range = Me.Range
            oRng.Text = ""
            Dim bDeleteDummyParagraph As Boolean
            insertText(oRng, args, bDeleteDummyParagraph)
            If bDeleteDummyParagraph AndAlso oRng.End > oRng.Start AndAlso IaDoc.GetRange(oRng.End - 1, oRng.End).Text = vbCr Then
                IaDoc.GetRange(oRng.End - 1, oRng.End).Delete()
            End If
            Me.RestoreArea(oRng)
            Me.InsertSpace(Me.BookmarkName, leadingBlank, trailingBlank)
            WordJumpPoint.EnsureDocVariablesExist(Me.Range)
            IaDoc.SynchronizeAreaBookmarks(Me.Range, True)
            StoreText()
            Highlight = True
        Finally
            IaDoc.EndChanging()
        End Try
    End Sub

End Class
