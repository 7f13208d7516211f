' Does Word's part: opens the document named on the command line in the Word stand-in, hands it
' with the metadata to WordDocument.CreateDocument and runs the jobs on what comes back.
Module Program

    ''' <summary>
    ''' Runs the main thread as a single-threaded apartment, the threading model that COM objects
    ''' such as Word's expect from their callers.
    ''' </summary>
    <STAThread()> _
    Function Main(ByVal args() As String) As Integer
        ' Both the document path and the metadata file are needed; with fewer arguments the
        ' program prints its usage and returns exit code 2 before it starts Word, while a full run
        ' returns 0.
        If args.Length < 2 Then
            Console.WriteLine("usage: Example.exe DOCUMENT METADATA.xml")
            Return 2
        End If
        Dim oApp As New Microsoft.Office.Interop.Word.Application
        Dim oWordDoc As Microsoft.Office.Interop.Word.Document = oApp.Documents.Open(args(0))
        ' The metadata file is read as one string and handed to CreateDocument unchanged; the
        ' document's folder is kept because the autotext and bitmap files used later are looked up
        ' next to the document.
        Dim sMetadata As String = IO.File.ReadAllText(args(1))
        Dim sFolder As String = IO.Path.GetDirectoryName(args(0))

        Console.WriteLine("1. Open")
        ' The result is cast to WordDocument so that the later steps can reach WordDoc, GetAreas
        ' and the other members beyond ITextDocument; CType throws if the factory returns another
        ' type.
        Dim oDoc As ITextDocument = WordDocument.CreateDocument(oWordDoc, sMetadata, Nothing)
        Dim oWord As WordDocument = CType(oDoc, WordDocument)
        PrintAreas(oWord)
        Try
            ' Any exception is caught and only its message is printed, and a returned document is
            ' discarded, so oDoc stays the document used by every later step.
            WordDocument.CreateDocument(oWordDoc, "<ArrayOfAreaData><AreaData>", Nothing)
        Catch ex As Exception
            Console.WriteLine("   bad metadata refused: {0}", ex.Message)
        End Try
        Try
            ' Opens the same file a second time for a separate document. The filter catches only
            ' DllNotFoundException and EntryPointNotFoundException, so any other exception from
            ' CreateFactory ends the program.
            WordDocument.CreateFactory(oApp.Documents.Open(args(0)), sMetadata, IO.Path.GetTempPath(), False)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Console.WriteLine("   CreateFactory stops at the Windows proxy: {0}", ex.GetType().Name)
        End Try
        Console.WriteLine("2. Find areas")
        Dim oFirst As WordDictationArea = CType(oDoc.GetArea(1), WordDictationArea)
        ' The If prints "Nothing" when GetArea returns Nothing for an id that is not among the
        ' document's areas.
        Console.WriteLine("   GetArea(1): {0}, GetArea(99): {1}", oFirst.Range.Text, If(oDoc.GetArea(99) Is Nothing, "Nothing", "found"))
        Dim oSecond As WordDictationArea = CType(oDoc.GetArea(2), WordDictationArea)
        Dim iCount As Integer = 0
        ' The range ends one position before area 2 starts, so area 2 itself is left out of the
        ' count; with area 2 starting at 40, the range is 0 to 39.
        For Each oArea As WordArea In oWord.GetAreas(oWord.WordDoc.Range(0, oSecond.StartPosition - 1), AreaType.Dictation, False)
            iCount += 1
        Next
        Console.WriteLine("   dictation areas in 0-{0}, before area 2: {1}", oSecond.StartPosition - 1, iCount)
        ' Integer division puts a collapsed selection, a plain cursor, in the middle of area 2;
        ' start 40 and end 61 give 50.
        Dim iCursor As Integer = (oSecond.StartPosition + oSecond.EndPosition) \ 2
        oWord.WordDoc.ActiveWindow.Selection.SetRange(iCursor, iCursor)
        Dim ePos As CursorPosition
        ' ePos is passed without a value and printed afterwards, so GetCurrentArea reports the
        ' cursor's position through it.
        Dim oCurrent As IArea = oDoc.GetCurrentArea(ePos)
        Console.WriteLine("   current area at {0}: {1} ({2}); relative to area 1: {3}; valid: {4}", iCursor, oCurrent.Id, ePos, oDoc.GetRelativeCursorPos(1), oDoc.IsCursorInValidArea())

        Console.WriteLine("3. Dictation areas")
        oSecond.SetText("no acute findings.")
        Console.WriteLine("   SetText: '{0}', Length {1}", oSecond.Range.Text, oSecond.Length)
        ' Runs after SetText, so the arguments 3 and 8 apply to the text just set, and the printed
        ' text shows both calls in order.
        oSecond.SetTextFromTo("chronic", 3, 8)
        Dim oSplit As ISplitInfo = Nothing
        Console.WriteLine("   SetTextFromTo: '{0}'", oSecond.GetText(oSplit))
        oSecond.SelectFromTo(3, 10)
        Dim iStart, iEnd As Integer, bBefore As Boolean
        oSecond.GetSelection(iStart, iEnd, bBefore)
        Console.WriteLine("   selection {0}-{1}, SelectionStart {2}, SelectionEnd {3}", iStart, iEnd, oSecond.SelectionStart, oSecond.SelectionEnd)
        ' Math.Max keeps the position at 0 or above when area 1 starts at the first character;
        ' otherwise the cursor sits one position before area 1, outside it.
        iCursor = Math.Max(0, oFirst.StartPosition - 1)
        oWord.WordDoc.ActiveWindow.Selection.SetRange(iCursor, iCursor)
        oFirst.GetSelection(iStart, iEnd, bBefore)
        Console.WriteLine("   cursor at {0}, outside area 1: {1}-{2}, before it: {3}", iCursor, iStart, iEnd, bBefore)
        Console.WriteLine("4. Autotexts")
        Dim oAutotext As WordAutotextArea = CType(oDoc.GetArea(3), WordAutotextArea)
        oAutotext.SetAutotextFromString("review in clinic.", False, False)
        Console.WriteLine("   from string: '{0}'", oAutotext.Range.Text)
        ' Loads autotext.rtf from the document's folder; the lines before and after print the
        ' area's text so that string and file content can be compared.
        oAutotext.SetAutotext(IO.Path.Combine(sFolder, "autotext.rtf"), Nothing, "", False, False)
        Console.WriteLine("   from file: '{0}'", oAutotext.Range.Text)
        oWord.VisualisationGuard.Check()
        Console.WriteLine("   after Check: still an area: {0}", oAutotext.Exists)
        ' The remaining steps depend on this order: BitmapAndHybrid returns the three ids that
        ' SplitDeleteShow and Surroundings use, and Identity disposes the document, so it must run
        ' last.
        AutotextFromMemory(oApp, oWord, oAutotext, sFolder)
        JumpPoints(oWord)
        Dim aIds() As Integer = BitmapAndHybrid(oWord, sFolder)
        SplitDeleteShow(oWord, aIds(0), aIds(1), aIds(2))
        CursorAndSelection(oWord)
        Surroundings(oWord, aIds(2))
        MemoryAndFile(oApp, oWord)
        Identity(oWord)
        Return 0
    End Function

    Private Sub AutotextFromMemory(ByVal oApp As Microsoft.Office.Interop.Word.Application, ByVal oWord As WordDocument, ByVal oAutotext As WordAutotextArea, ByVal sFolder As String)
        ' Opens autotext.rtf as a document of its own with empty metadata, so that SaveToMemory
        ' can produce the byte arrays that SetAutotextFromMemory takes.
        Dim oSource As ITextDocument = WordDocument.CreateDocument(oApp.Documents.Open(IO.Path.Combine(sFolder, "autotext.rtf")), "", Nothing)
        Dim abData() As Byte = Nothing, abMeta() As Byte = Nothing
        oSource.SaveToMemory(abData, abMeta)
        oAutotext.SetAutotextFromMemory(abData, abMeta, False, False)
        Console.WriteLine("   from memory ({0} bytes): '{1}', highlight {2}", abData.Length, oAutotext.Range.Text, oAutotext.Range.HighlightColorIndex)
        oAutotext.SetAutotextFromString("", False, False)
        Console.WriteLine("   empty string changes nothing: '{0}'", oAutotext.Range.Text)
        ' Changes the first character straight through Word, not through the area; the positions
        ' are read before CheckHighlighting so the range printed afterwards still covers the
        ' edited text, even if the area no longer exists.
        oAutotext.Range.Characters.First.Text = "c"
        Dim iStart As Integer = oAutotext.StartPosition, iEnd As Integer = oAutotext.EndPosition
        oAutotext.CheckHighlighting()
        Console.WriteLine("   edited autotext becomes text: highlight {0}, still an area: {1}", oWord.WordDoc.Range(iStart, iEnd).HighlightColorIndex, oAutotext.Exists)
    End Sub

    Private Sub JumpPoints(ByVal oWord As WordDocument)
        Console.WriteLine("5. Jump points")
        ' CType throws if area 4 of the metadata is not a jump point.
        Dim oJump As WordJumpPoint = CType(oWord.GetArea(4), WordJumpPoint)
        oJump.GoTo()
        ' Word's Selection object follows the current selection, so the same oSel is read again
        ' after the second GoTo.
        Dim oSel As Microsoft.Office.Interop.Word.Selection = oWord.WordDoc.ActiveWindow.Selection
        Console.WriteLine("   GoTo selects '{0}' ({1}-{2}); text '{3}', changed: {4}", oSel.Range.Text, oSel.Start, oSel.End, oJump.GetText(), oJump.HasChanged)
        ' Writing into the selected range stands for text the user dictates over the jump point.
        oSel.Range.Text = "telephone call"
        Console.WriteLine("   after dictation: '{0}', changed: {1}", oJump.GetText(), oJump.HasChanged)
        oJump.GoTo()
        Console.WriteLine("   GoTo on a changed jump point puts the cursor at {0}", oSel.Start)
        oJump.CleanupJPFields(False)
        Console.WriteLine("   CleanupJPFields with no fields keeps '{0}'", oWord.WordDoc.Range(oJump.Range.Start, oJump.Range.End).Text)
    End Sub

    ' Returns the ids of the part of area 1 right of the bitmap, of the hybrid area and of the
    ' part of area 2 right of it.
    Private Function BitmapAndHybrid(ByVal oWord As WordDocument, ByVal sFolder As String) As Integer()
        Console.WriteLine("6. Bitmap and hybrid areas")
        Dim oSplit As ISplitInfo = Nothing, oDeletion As IDeletionInfo = Nothing
        Dim oFirst As WordArea = oWord.GetArea(1)
        ' Inserts the bitmap area at the middle of area 1 (start 10 and end 30 give 20); oSplit
        ' and oDeletion receive what the insertion split or removed.
        Dim oBitmap As WordBitmapArea = CType(oWord.InsertAreaAt(AreaType.BitmapArea, (oFirst.StartPosition + oFirst.EndPosition) \ 2, oSplit, oDeletion), WordBitmapArea)
        Console.WriteLine("   bitmap area {0} inserted, area 1 split into {1}", oBitmap.Id, If(oSplit Is Nothing, "nothing", String.Join(",", oSplit.NewAreaIds)))
        ' Only FileNotFoundException is caught, so any other failure with the missing file ends
        ' the program before sign.bmp is set.
        Try
            oBitmap.SetBitmap(IO.Path.Combine(sFolder, "missing.bmp"))
        Catch ex As IO.FileNotFoundException
            Console.WriteLine("   missing bitmap refused: {0}", ex.Message)
        End Try
        oBitmap.SetBitmap(IO.Path.Combine(sFolder, "sign.bmp"))
        Console.WriteLine("   SetBitmap: area {0}-{1}, inline shapes {2}", oBitmap.StartPosition, oBitmap.EndPosition, oBitmap.Range.InlineShapes.Count)
        Dim oSecond As WordArea = oWord.GetArea(2)
        ' Selects offsets 3 to 10 of area 2; with area 2 starting at 50 the selection is 53 to 60.
        oWord.WordDoc.ActiveWindow.Selection.SetRange(oSecond.Range.Start + 3, oSecond.Range.Start + 10)
        Dim oLeft As ISplitInfo = Nothing, oRight As ISplitInfo = Nothing
        Dim oHybrid As IHybridArea = oWord.CreateAreaFromSelection(oLeft, oRight)
        Console.WriteLine("   hybrid area {0} over '{1}'", oHybrid.Id, CType(oHybrid, WordArea).Range.Text)
        PrintAreas(oWord)
        ' If(a, b) gives oRight unless it is Nothing and oLeft otherwise, so the part after the
        ' hybrid area is taken from the right split when there is one.
        Dim oAfter As ISplitInfo = If(oRight, oLeft)
        ' The order is first part, hybrid area, second part, which Main passes on as aIds(0),
        ' aIds(1) and aIds(2).
        Return New Integer() {LastNewId(oSplit), oHybrid.Id, LastNewId(oAfter)}
    End Function

    Private Function LastNewId(ByVal oSplit As ISplitInfo) As Integer
        ' Takes the last id that a split created; NewAreaIds {5, 6} gives 6.
        Return oSplit.NewAreaIds(oSplit.NewAreaIds.Length - 1)
    End Function

    Private Function Describe(ByVal oSplit As ISplitInfo) As String
        If oSplit Is Nothing Then Return "no split"
        ' Joins both arrays with commas; area 3 split into 7 and 8 at 12 and 20 prints "area 3 ->
        ' new 7,8 at 12,20".
        Return String.Format("area {0} -> new {1} at {2}", oSplit.AreaId, String.Join(",", oSplit.NewAreaIds), String.Join(",", oSplit.SplitPositions))
    End Function

    Private Sub SplitDeleteShow(ByVal oWord As WordDocument, ByVal iFirstPart As Integer, ByVal iHybrid As Integer, ByVal iSecondPart As Integer)
        Console.WriteLine("7. Split, delete, hide and show")
        Console.WriteLine("   SplitArea({0}, 3): {1}", iFirstPart, Describe(oWord.SplitArea(iFirstPart, 3, True)))
        Dim oDeletion As IDeletionInfo = Nothing
        ' A position four characters into the part of area 2 that follows the hybrid area.
        Dim iPos As Integer = oWord.GetArea(iSecondPart).StartPosition + 4
        Dim oSplit As ISplitInfo = oWord.SplitArea(iPos, oDeletion)
        Console.WriteLine("   SplitArea at {0}: {1}", iPos, Describe(oSplit))
        ' Math.Max keeps the position at 0 or above; the position lies just before area 1, outside
        ' every area the output names.
        Console.WriteLine("   SplitArea outside any dictation area: {0}", Describe(oWord.SplitArea(Math.Max(0, oWord.GetArea(1).StartPosition - 1), oDeletion)))
        Dim oKeep As WordArea = oWord.GetArea(2)
        ' Text and positions are captured before Delete so that the same range can be read and
        ' compared after it.
        Dim sText As String = oKeep.Range.Text, iStart As Integer = oKeep.StartPosition, iEnd As Integer = oKeep.EndPosition
        oKeep.Delete(False)
        Console.WriteLine("   Delete(False) on area 2: still an area: {0}, text '{1}' stays: {2}", oKeep.Exists, sText, oWord.WordDoc.Range(iStart, iEnd).Text = sText)
        Dim oDrop As WordArea = oWord.GetArea(iHybrid)
        sText = oDrop.Range.Text
        iStart = oDrop.StartPosition
        iEnd = oDrop.EndPosition
        oDrop.Delete(True)
        ' The comparison is True when the text at the old range differs from the text the area
        ' held before Delete(True).
        Console.WriteLine("   Delete(True) on area {0}: text '{1}' gone: {2}", iHybrid, sText, oWord.WordDoc.Range(iStart, iEnd).Text <> sText)
        Dim iLastPart As Integer = LastNewId(oSplit)
        Dim oHide As WordArea = oWord.GetArea(iLastPart)
        oHide.Show(False)
        Console.WriteLine("   Show(False) on area {0}: Visible {1}, text '{2}', hidden: {3}", iLastPart, oHide.Visible, oHide.Range.Text, oWord.IsAreaHidden(iLastPart))
        oHide.Show(True)
        Console.WriteLine("   Show(True): Visible {0}, text '{1}'", oHide.Visible, oHide.Range.Text)
        Dim oFirst As WordArea = oWord.GetArea(1)
        ' Assigning Nothing to Priority two lines down is the removal that the next output line
        ' checks by reading it back.
        oFirst("Author") = "Dr. Lee"
        oFirst("Priority") = "high"
        oFirst("Priority") = Nothing
        Console.WriteLine("   attributes: Author '{0}', Priority removed: {1}", oFirst("Author"), oFirst("Priority") Is Nothing)
        Dim oSel As Microsoft.Office.Interop.Word.Selection = oWord.WordDoc.ActiveWindow.Selection
        oFirst.Select()
        ' Console.Write keeps the three selection results on one output line.
        Console.Write("   Select: {0}-{1}", oSel.Start, oSel.End)
        oFirst.SetCursorToStart()
        Console.Write(", SetCursorToStart: {0}-{1}", oSel.Start, oSel.End)
        oFirst.SetCursorToEnd()
        Console.WriteLine(", SetCursorToEnd: {0}-{1}", oSel.Start, oSel.End)
    End Sub

    Private Sub CursorAndSelection(ByVal oWord As WordDocument)
        Console.WriteLine("8. Cursor and selection")
        Dim iStart, iEnd As Integer
        oWord.SetActualCursorPosition(12, 20)
        oWord.GetActualCursorPosition(iStart, iEnd)
        Console.WriteLine("   SetActualCursorPosition(12, 20) -> {0}-{1}, IsSelection {2}", iStart, iEnd, oWord.IsSelection())
        ' StoreSelection keeps the 12 to 20 selection; HasSelectionChanged is read before and
        ' after the move to 3, then RestoreSelection goes back to the stored one.
        oWord.StoreSelection()
        Console.Write("   stored; changed: {0}", oWord.HasSelectionChanged())
        oWord.SetActualCursorPosition(3, 3)
        Console.Write(", after moving: {0}", oWord.HasSelectionChanged())
        Console.WriteLine(", RestoreSelection {0}", oWord.RestoreSelection())
        oWord.GetActualCursorPosition(iStart, iEnd)
        Console.WriteLine("   restored to {0}-{1}", iStart, iEnd)
        oWord.ClearSelection(Direction.Forwards)
        oWord.GetActualCursorPosition(iStart, iEnd)
        Console.WriteLine("   ClearSelection(Forward) -> {0}-{1}, IsSelection {2}", iStart, iEnd, oWord.IsSelection())
        Try
            ' A fresh TextSelection from GetTextSelection(False) is asked HasSelectionChanged
            ' without a Store; only IaException is caught, so other exceptions end the program.
            oWord.GetTextSelection(False).HasSelectionChanged()
        Catch ex As IaException
            Console.WriteLine("   HasSelectionChanged before Store refused: {0}", ex.Message)
        End Try
        oWord.SetActualCursorPosition(12, 20)
        ' The TextSelection is taken while 12 to 20 is selected and the selection is then moved to
        ' 0 to 5, so HasSelectionChanged and Restore work against 12 to 20.
        Dim oTextSel As TextSelection = oWord.GetTextSelection(True)
        oWord.SetActualCursorPosition(0, 5)
        Console.WriteLine("   GetTextSelection(True) sees the move: {0}", oTextSel.HasSelectionChanged())
        oTextSel.Restore()
        oWord.GetActualCursorPosition(iStart, iEnd)
        Console.WriteLine("   Restore -> {0}-{1}", iStart, iEnd)
        oWord.SetActualCursorPosition(0, 0)
        ' Takes the first run of word characters in the whole document text and searches for it
        ' lower-cased, so the search does not rely on the exact case of the document.
        Dim sWord As String = Text.RegularExpressions.Regex.Match(oWord.WordDoc.Range.Text, "\w+").Value
        Console.Write("   FindText '{0}' forward: {1}", sWord.ToLower(), oWord.FindText(sWord.ToLower(), Direction.Forwards))
        oWord.GetActualCursorPosition(iStart, iEnd)
        Console.WriteLine(" at {0}-{1}; 'absent' found: {2}", iStart, iEnd, oWord.FindText("absent", Direction.Forwards))
    End Sub

    Private Sub Surroundings(ByVal oWord As WordDocument, ByVal iPart As Integer)
        Console.WriteLine("9. Surroundings")
        Dim sText As String = Nothing, iPos As Integer
        ' Collapses the cursor at the start of the area whose id was passed in, so the
        ' surroundings are read around that area's start.
        oWord.SetActualCursorPosition(oWord.GetArea(iPart).StartPosition, oWord.GetArea(iPart).StartPosition)
        oWord.GetCursorSurroundings(2, 2, sText, iPos)
        Console.WriteLine("   GetCursorSurroundings(2, 2): '{0}' cursor at {1}", sText, iPos)
        oWord.GetAreaSurroundings(1, 2, 3, sText, iPos)
        Console.WriteLine("   GetAreaSurroundings(1, 2, 3): '{0}' area at {1}", sText, iPos)
        Try
            ' Only ArgumentException is caught; id 99 is not among the document's areas.
            oWord.GetAreaSurroundings(99, 2, 3, sText, iPos)
        Catch ex As ArgumentException
            Console.WriteLine("   unknown area refused: {0}", ex.Message)
        End Try
        Dim aLeft() As TalleRia.Interop.SmIaInternalTI.SSurroundingData = Nothing, aRight() As TalleRia.Interop.SmIaInternalTI.SSurroundingData = Nothing
        oWord.GetSurroundings(oWord.GetArea(iPart).StartPosition, oWord.GetArea(iPart).StartPosition, 3, 3, aLeft, aRight)
        ' Enumerable.Concat joins the two arrays, so the left pieces are printed before the right
        ' ones.
        For Each oData As TalleRia.Interop.SmIaInternalTI.SSurroundingData In aLeft.Concat(aRight)
            Console.WriteLine("   GetSurroundings: '{0}' {1} area {2}", oData.text, oData.type, oData.areaId)
        Next
        Console.WriteLine("   GetTextBetweenAreas(1, {0}): '{1}'", iPart, oWord.GetTextBetweenAreas(1, iPart))
        ' Both argument orders are printed so the output shows whether the order of the two ids
        ' changes the text returned.
        Console.WriteLine("   GetTextBetweenAreas({0}, 1): '{1}'", iPart, oWord.GetTextBetweenAreas(iPart, 1))
    End Sub

    Private Sub PrintAreas(ByVal oWord As WordDocument)
        For Each oArea As WordArea In oWord.AllAreas(True)
            ' The Author part is added only when the area has that attribute.
            Console.WriteLine("   area {0} {1} {2}-{3} '{4}'{5}", oArea.Id, oArea.Type, oArea.StartPosition, oArea.EndPosition, oArea.Range.Text, If(oArea("Author") Is Nothing, "", " Author " & oArea("Author")))
        Next
    End Sub

    Private Sub MemoryAndFile(ByVal oApp As Microsoft.Office.Interop.Word.Application, ByVal oWord As WordDocument)
        Console.WriteLine("10. Memory and file")
        Dim abData() As Byte = Nothing, abMeta() As Byte = Nothing
        oWord.SaveToMemory(abData, abMeta)
        ' A new empty Word document with empty metadata is the target, so everything printed
        ' afterwards comes from the saved bytes.
        Dim oCopy As WordDocument = CType(WordDocument.CreateDocument(oApp.Documents.Add(), "", Nothing), WordDocument)
        oCopy.LoadFromMemory(abData, abMeta)
        ' Word ends a document's text with a paragraph mark, a carriage return, which TrimEnd
        ' removes before printing.
        Console.WriteLine("   loaded from memory: '{0}'", oCopy.WordDoc.Range.Text.TrimEnd(ChrW(13)))
        PrintAreas(oCopy)
        Try
            ' Three bytes that SaveToMemory did not produce are loaded with the saved metadata;
            ' only InvalidOperationException is caught.
            oCopy.LoadFromMemory(New Byte() {60, 120, 62}, abMeta)
        Catch ex As InvalidOperationException
            Console.WriteLine("   bytes that are no saved document refused: {0}", ex.Message)
        End Try
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "SmIaExample.rtf")
        oWord.Save(sFile, Nothing)
        ' Reopened with empty metadata, so the areas that PrintAreas lists afterwards come from
        ' the saved file itself.
        Dim oReopened As WordDocument = CType(WordDocument.CreateDocument(oApp.Documents.Open(sFile), "", Nothing), WordDocument)
        Console.WriteLine("   saved to {0} and opened again: '{1}'", sFile, oReopened.WordDoc.Range.Text.TrimEnd(ChrW(13)))
        PrintAreas(oReopened)
    End Sub

    Private Sub Identity(ByVal oWord As WordDocument)
        Console.WriteLine("11. Identity and properties")
        oWord.Id = "REPORT-7"
        oWord.Guid = System.Guid.NewGuid().ToString()
        oWord.RecoveryId = "recovery-1"
        oWord.FormatString = "A4"
        ' Guid.NewGuid().ToString() gives 32 hexadecimal digits and 4 hyphens, so Length = 36
        ' tells that the Guid property returns the value as set.
        Console.WriteLine("   Id {0}, bookmark of area 1 '{1}', Guid set: {2}, RecoveryId {3}, FormatString {4}", oWord.Id, oWord.GetArea(1).BookmarkName, oWord.Guid.Length = 36, oWord.RecoveryId, oWord.FormatString)
        Console.WriteLine("   LastAreaId {0}, TextLength {1}", oWord.LastAreaId, oWord.TextLength)
        oWord.RemoveAdditionalMetaData()
        Console.WriteLine("   after RemoveAdditionalMetaData: Id '{0}', Guid '{1}', RecoveryId '{2}', FormatString '{3}', LastAreaId {4}", oWord.Id, oWord.Guid, oWord.RecoveryId, oWord.FormatString, oWord.LastAreaId)
        ' The last use of oWord in the program; the following line only checks WordDoc after
        ' Dispose.
        oWord.Dispose()
        Console.WriteLine("   disposed: WordDoc is Nothing: {0}", oWord.WordDoc Is Nothing)
    End Sub

End Module
