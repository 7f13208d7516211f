' One test per job of the example, each on a fresh report opened as the example opens it.
<TestFixture>
Public Class JobTests

    <Test>
    Public Sub OpenBuildsTheAreasOfTheMetadata()
        Dim oDoc As WordDocument = Report.Open()
        ' Every area is expected at the from and to of Report.Metadata, in order of start.
        Assert.AreEqual("1:10-22 2:35-48 3:55-65 4:72-77", Report.Areas(oDoc.AllAreas(True)))
        Assert.AreEqual({AreaType.Dictation, AreaType.Dictation, AreaType.Autotext, AreaType.JumpPoint}, oDoc.AllAreas(True).Cast(Of WordArea)().Select(Function(a) a.Type).ToArray())
        ' CreateFactory with the same document and metadata is expected to throw
        ' DllNotFoundException, unlike CreateDocument, which all other tests use.
        Assert.Throws(Of DllNotFoundException)(Sub() WordDocument.CreateFactory(Report.App.Documents.Open(Report.RtfFile(Report.Text)), Report.Metadata, Nothing, False))
    End Sub

    <Test>
    Public Sub FindAreas()
        Dim oDoc As WordDocument = Report.Open()
        Assert.AreEqual("normal study.", oDoc.GetArea(2).Range.Text)
        Assert.IsNull(oDoc.GetArea(99))
        ' Range 0-30 reaches only area 1 (10-22), because area 2 begins at 35.
        Assert.AreEqual("1:10-22", Report.Areas(oDoc.GetAreas(oDoc.WordDoc.Range(0, 30), AreaType.Dictation, False)))
        ' Position 40 lies inside area 2 (35-48) and away from both its ends, so it counts as
        ' content.
        Report.Selection(oDoc).SetRange(40, 40)
        Dim ePos As CursorPosition
        Assert.AreEqual(2, oDoc.GetCurrentArea(ePos).Id)
        Assert.AreEqual(CursorPosition.OnContent, ePos)
        Assert.AreEqual({CursorPosition.OnContent, CursorPosition.Both}, {oDoc.GetRelativeCursorPos(2), oDoc.GetRelativeCursorPos(1)})
        Assert.IsTrue(oDoc.IsCursorInValidArea())
        ' A collapsed cursor exactly at an area's first position, 35, gives OnStart; at its end
        ' position, 48, it gives OnEnd.
        Report.Selection(oDoc).SetRange(35, 35)
        Assert.AreEqual(CursorPosition.OnStart, oDoc.GetRelativeCursorPos(2))
        Report.Selection(oDoc).SetRange(48, 48)
        Assert.AreEqual(CursorPosition.OnEnd, oDoc.GetRelativeCursorPos(2))
        ' Hybrid area 1 (0-14) encloses dictation area 2 (4-9), and a cursor at 4 is resolved to
        ' the inner dictation area, at its start.
        oDoc = Report.Open("Hx: cough now. End.", "<ArrayOfAreaData>" &
            "<AreaData><type>HybridArea</type><id>1</id><from>0</from><to>14</to></AreaData>" &
            "<AreaData><type>Dictation</type><id>2</id><from>4</from><to>9</to></AreaData></ArrayOfAreaData>")
        Report.Selection(oDoc).SetRange(4, 4)
        Assert.AreEqual(2, oDoc.GetCurrentArea(ePos).Id)
        Assert.AreEqual(CursorPosition.OnStart, ePos)
    End Sub

    <Test>
    Public Sub DictationText()
        Dim oArea As WordDictationArea = CType(Report.Open().GetArea(2), WordDictationArea)
        oArea.SetText("no acute findings.")
        ' Offsets count from the area's own text: in "no acute findings." the word "acute" spans
        ' 3-8, so replacing 3 to 8 yields "no chronic findings.", which is 20 characters.
        oArea.SetTextFromTo("chronic", 3, 8)
        Assert.AreEqual("no chronic findings.", oArea.GetText(Nothing))
        Assert.AreEqual(20, oArea.Length)
        oArea.SelectFromTo(3, 10)
        Dim iStart, iEnd As Integer, bBefore As Boolean
        oArea.GetSelection(iStart, iEnd, bBefore)
        Assert.AreEqual({3, 10}, {iStart, iEnd})
    End Sub

    <Test>
    Public Sub AutotextsFromStringFileAndMemory()
        Dim oDoc As WordDocument = Report.Open()
        Dim oArea As WordAutotextArea = CType(oDoc.GetArea(3), WordAutotextArea)
        oArea.SetAutotextFromString("review in clinic.", False, False)
        Assert.AreEqual("review in clinic.", oArea.Range.Text)
        ' Report.RtfFile ends the text with \par, yet the area is expected to hold the sentence
        ' without a paragraph mark.
        oArea.SetAutotext(Report.RtfFile("Control in six weeks."), Nothing, "", False, False)
        Assert.AreEqual("Control in six weeks.", oArea.Range.Text)
        Dim abData() As Byte = Nothing, abMeta() As Byte = Nothing
        Report.Open("Call the ward.", "").SaveToMemory(abData, abMeta)
        oArea.SetAutotextFromMemory(abData, abMeta, False, False)
        Assert.AreEqual("Call the ward.", oArea.Range.Text)
        Assert.AreEqual(Microsoft.Office.Interop.Word.WdColorIndex.wdGreen, oArea.Range.HighlightColorIndex)
        ' Changing the first character and then running the guard check is expected to drop the
        ' area and clear the highlight over 55 to 69, where "Call the ward." (14 characters)
        ' stood.
        oArea.Range.Characters.First.Text = "c"
        oDoc.VisualisationGuard.Check()
        Assert.IsFalse(oArea.Exists)
        Assert.AreEqual(Microsoft.Office.Interop.Word.WdColorIndex.wdAuto, oDoc.WordDoc.Range(55, 69).HighlightColorIndex)
    End Sub

    <Test>
    Public Sub JumpPointGoToAndChange()
        Dim oDoc As WordDocument = Report.Open()
        Dim oJump As WordJumpPoint = CType(oDoc.GetArea(4), WordJumpPoint)
        ' GoTo selects only the placeholder inside the brackets, 73-76.
        oJump.GoTo()
        Assert.AreEqual("...", Report.Selection(oDoc).Range.Text)
        Assert.IsFalse(oJump.HasChanged)
        Report.Selection(oDoc).Range.Text = "call"
        Assert.AreEqual("[call]", oJump.GetText())
        Assert.IsTrue(oJump.HasChanged)
        ' Once the jump point has changed, GoTo puts the selection start before the closing
        ' bracket: "[call]" spans 72-78, so the start lands at 77.
        oJump.GoTo()
        Assert.AreEqual(oJump.EndPosition - 1, Report.Selection(oDoc).Start)
        ' Position 40 lies in dictation area 2, and the new jump point shows "[...]" until its
        ' text attribute is set.
        Dim oInserted As WordJumpPoint = CType(oDoc.InsertAreaAt(AreaType.JumpPoint, 40, Nothing, Nothing), WordJumpPoint)
        Assert.AreEqual("[...]", oInserted.Range.Text)
        oInserted(SmIaTextDocumentBase.JumpPointTextAttribute) = "≤?"
        Assert.AreEqual("[≤?]", oInserted.Range.Text)
        ' After cleanup, the inserted jump point's text is gone entirely while "[call]" stays; the
        ' trailing vbCr is the document's final paragraph mark.
        oInserted.CleanupJPFields(False)
        Assert.AreEqual(Report.Text.Replace("[...]", "[call]") & vbCr, oDoc.WordDoc.Range.Text)
    End Sub

    <Test>
    Public Sub BitmapAndHybridAreas()
        Dim oDoc As WordDocument = Report.Open()
        Dim oSplit As ISplitInfo = Nothing, oDeletion As IDeletionInfo = Nothing
        ' Position 15 lies inside dictation area 1 (10-22), so the insertion splits that area.
        Dim oBitmap As WordBitmapArea = CType(oDoc.InsertAreaAt(AreaType.BitmapArea, 15, oSplit, oDeletion), WordBitmapArea)
        Assert.AreEqual(1, oSplit.AreaId)
        oBitmap.SetBitmap(IO.Path.GetTempFileName())
        ' The picture takes one character, 15-16, which shifts all later text right by one.
        Assert.AreEqual({15, 16, 1}, {oBitmap.StartPosition, oBitmap.EndPosition, oBitmap.Range.InlineShapes.Count})
        ' "normal" was at 35-41 before the picture and is at 36-42 after it.
        Report.Selection(oDoc).SetRange(36, 42)
        Dim oHybrid As IHybridArea = oDoc.CreateAreaFromSelection(Nothing, Nothing)
        Assert.AreEqual(AreaType.HybridArea, oHybrid.Type)
        Assert.AreEqual("normal", CType(oHybrid, WordArea).Range.Text)
    End Sub

    <Test>
    Public Sub SplitDeleteShowAndAttributes()
        Dim oDoc As WordDocument = Report.Open()
        ' Offset 5 counts from the area start, so area 1 keeps its first five characters, "lungs"
        ' (10-15).
        Dim oSplit As ISplitInfo = oDoc.SplitArea(1, 5, True)
        Assert.AreEqual(2, oSplit.NewAreaIds.Length)
        Assert.AreEqual("lungs", oDoc.GetArea(1).Range.Text)
        ' This overload takes a document position: 42 inside area 2 (35-48) cuts the area to
        ' "normal " (35-42).
        oDoc.SplitArea(42, Nothing)
        Assert.AreEqual("normal ", oDoc.GetArea(2).Range.Text)
        Dim oArea As WordArea = oDoc.GetArea(2)
        ' Delete(True) removes the area's text as well; Delete(False) below removes only the area
        ' and keeps "lungs".
        oArea.Delete(True)
        Assert.IsFalse(oDoc.WordDoc.Range.Text.Contains("normal"))
        oArea = oDoc.GetArea(1)
        oArea.Delete(False)
        Assert.IsFalse(oArea.Exists)
        Assert.IsTrue(oDoc.WordDoc.Range.Text.Contains("lungs"))
        Dim oAutotext As WordArea = oDoc.GetArea(3)
        ' Hiding empties the range and turns Visible to False; showing brings back "follow up.".
        oAutotext.Show(False)
        Assert.AreEqual({"", "False"}, {oAutotext.Range.Text, oAutotext.Visible.ToString()})
        oAutotext.Show(True)
        Assert.AreEqual({"follow up.", "True"}, {oAutotext.Range.Text, oAutotext.Visible.ToString()})
        oAutotext.Select()
        Assert.AreEqual(oAutotext.Range.Text, Report.Selection(oDoc).Range.Text)
        oAutotext.SetCursorToStart()
        Assert.AreEqual(oAutotext.StartPosition, Report.Selection(oDoc).End)
        oAutotext.SetCursorToEnd()
        Assert.AreEqual(oAutotext.EndPosition, Report.Selection(oDoc).Start)
    End Sub

    <Test>
    Public Sub CursorAndSelection()
        Dim oDoc As WordDocument = Report.Open()
        Dim iStart, iEnd As Integer
        oDoc.SetActualCursorPosition(12, 20)
        oDoc.GetActualCursorPosition(iStart, iEnd)
        Assert.AreEqual({12, 20}, {iStart, iEnd})
        Assert.IsTrue(oDoc.IsSelection())
        oDoc.StoreSelection()
        oDoc.SetActualCursorPosition(3, 3)
        Assert.IsTrue(oDoc.HasSelectionChanged())
        oDoc.RestoreSelection()
        Assert.IsFalse(oDoc.HasSelectionChanged())
        ' Forwards collapses 12-20 onto its end, 20; Backwards collapses it onto its start, 12.
        oDoc.ClearSelection(Direction.Forwards)
        oDoc.GetActualCursorPosition(iStart, iEnd)
        Assert.AreEqual({20, 20}, {iStart, iEnd})
        oDoc.SetActualCursorPosition(12, 20)
        oDoc.ClearSelection(Direction.Backwards)
        oDoc.GetActualCursorPosition(iStart, iEnd)
        Assert.AreEqual({12, 12}, {iStart, iEnd})
        Dim oTextSel As TextSelection = oDoc.GetTextSelection(True)
        oDoc.SetActualCursorPosition(0, 5)
        Assert.IsTrue(oTextSel.HasSelectionChanged())
        ' The lower-case pattern is expected to find and select "Plan" at 49-53.
        Assert.IsTrue(oDoc.FindText("plan", Direction.Forwards))
        oDoc.GetActualCursorPosition(iStart, iEnd)
        Assert.AreEqual("Plan", oDoc.WordDoc.Range(iStart, iEnd).Text)
        Assert.IsFalse(oDoc.FindText("absent", Direction.Forwards))
    End Sub

    <Test>
    Public Sub Surroundings()
        Dim oDoc As WordDocument = Report.Open()
        Dim sText As String = Nothing, iPos As Integer
        oDoc.SetActualCursorPosition(35, 35)
        ' The text starts at "Impression: " (23-35) and runs through "normal ". iPos is the
        ' cursor's offset within it: 35 minus 23, which is 12.
        oDoc.GetCursorSurroundings(2, 1, sText, iPos)
        Assert.AreEqual("Impression: normal ", sText)
        Assert.AreEqual(12, iPos)
        ' The two characters before iPos are ": ", the end of "Findings: " just left of area 1 at
        ' 10.
        oDoc.GetAreaSurroundings(1, 1, 1, sText, iPos)
        Assert.AreEqual({": ", "2"}, {sText.Substring(0, iPos), iPos.ToString()})
        Assert.AreEqual(" Impression: ", oDoc.GetTextBetweenAreas(1, 2))
    End Sub

    <Test>
    Public Sub MemoryAndFileKeepAreasAttributesAndText()
        Dim oDoc As WordDocument = Report.Open()
        oDoc.GetArea(2)("Author") = "Dr. Lee"
        Dim abData() As Byte = Nothing, abMeta() As Byte = Nothing
        oDoc.SaveToMemory(abData, abMeta)
        Dim oCopy As WordDocument = Report.Open("", "")
        oCopy.LoadFromMemory(abData, abMeta)
        Assert.AreEqual(Report.Text & vbCr, oCopy.WordDoc.Range.Text)
        Assert.AreEqual("1:10-22 2:35-48 3:55-65 4:72-77", Report.Areas(oCopy.AllAreas(True)))
        Assert.AreEqual("Dr. Lee", oCopy.GetArea(2)("Author"))
        Dim sFile As String = IO.Path.GetTempFileName()
        oDoc.Save(sFile, Nothing)
        ' The file is reopened with empty metadata, so the areas and the attribute must come from
        ' the saved file itself.
        Dim oReopened As WordDocument = CType(WordDocument.CreateDocument(Report.App.Documents.Open(sFile), "", Nothing), WordDocument)
        Assert.AreEqual("normal study.", oReopened.GetArea(2).Range.Text)
        Assert.AreEqual("Dr. Lee", oReopened.GetArea(2)("Author"))
        Assert.AreEqual(5, oReopened.LastAreaId)
        oDoc.Save(IO.Path.ChangeExtension(sFile, ".dot"), Nothing)
        Assert.AreEqual(CInt(Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatTemplate), oDoc.WordDoc.SaveFormat)
    End Sub

    <Test>
    Public Sub IdentityAndProperties()
        Dim oDoc As WordDocument = Report.Open()
        oDoc.Id = "R7"
        oDoc.Guid = "g-1"
        oDoc.RecoveryId = "r-1"
        oDoc.FormatString = "A4"
        ' The name joins IA, the type code DA, the document id and the area id with underscores.
        Assert.AreEqual("IA_DA_R7_1", oDoc.GetArea(1).BookmarkName)
        ' TextLength counts the final paragraph mark: 77 characters plus one.
        Assert.AreEqual(Report.Text.Length + 1, oDoc.TextLength)
        oDoc.RemoveAdditionalMetaData()
        Assert.AreEqual({"", "", "", ""}, {oDoc.Id, oDoc.Guid, oDoc.RecoveryId, oDoc.FormatString})
        ' The cleared id leaves its slot empty, which gives two underscores in a row.
        Assert.AreEqual("IA_DA__1", oDoc.GetArea(1).BookmarkName)
        oDoc.Dispose()
        Assert.IsNull(oDoc.WordDoc)
    End Sub

End Class
