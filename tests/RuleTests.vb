' The rules that the jobs rest on: which areas a filter yields, which bookmarks are areas of
' which type, what metadata gives, how surroundings are cut, and what split and delete keep.
<TestFixture>
Public Class RuleTests

    <Test>
    Public Sub AreaFiltersByTypeRangeAndEnclosing()
        Dim oDoc As WordDocument = Report.Open()
        Dim oFilter As ITextDocument = oDoc
        ' The type flags combine with Or, and only autotext area 3 falls outside them.
        Assert.AreEqual("1:10-22 2:35-48 4:72-77", Report.Areas(oFilter.GetAreas(AreaType.Dictation Or AreaType.JumpPoint, True)))
        ' With False, every area overlapping 40-60 comes back: 2 (35-48) and 3 (55-65).
        Assert.AreEqual("2:35-48 3:55-65", Report.Areas(oDoc.GetAreas(oDoc.WordDoc.Range(40, 60), AreaType.All, False)))
        ' 23-34 is the gap between area 1, which ends at 22, and area 2, which starts at 35.
        Assert.AreEqual("", Report.Areas(oDoc.GetAreas(oDoc.WordDoc.Range(23, 34), AreaType.All, False)))
        Dim oEnum As IEnumerator = oDoc.GetAreas(oDoc.WordDoc.Range(0, 30), AreaType.All, False).GetEnumerator()
        While oEnum.MoveNext() : End While
        Assert.IsFalse(oEnum.MoveNext())
        Dim oComparer As New SortingBookmarkComparer()
        Dim oAt3 As Microsoft.Office.Interop.Word.Bookmark = oDoc.WordDoc.Bookmarks.Add("B", oDoc.WordDoc.Range(3, 3))
        Dim oAt7 As Microsoft.Office.Interop.Word.Bookmark = oDoc.WordDoc.Bookmarks.Add("A", oDoc.WordDoc.Range(7, 7))
        Assert.AreEqual(-oComparer.Compare(oAt3, oAt7), oComparer.Compare(oAt7, oAt3))
        oDoc = Report.Open(Report.Text, "<ArrayOfAreaData>" &
            "<AreaData><type>Dictation</type><id>1</id><from>10</from><to>48</to></AreaData>" &
            "<AreaData><type>Dictation</type><id>2</id><from>35</from><to>45</to></AreaData>" &
            "<AreaData><type>Dictation</type><id>5</id><from>38</from><to>48</to></AreaData></ArrayOfAreaData>")
        ' Range 36-40 lies wholly inside areas 1 (10-48) and 2 (35-45) and only overlaps area 5
        ' (38-48); False returns all three, True returns only area 5.
        Assert.AreEqual("1:10-48 2:35-45 5:38-48", Report.Areas(oDoc.GetAreas(oDoc.WordDoc.Range(36, 40), AreaType.All, False)))
        Assert.AreEqual("5:38-48", Report.Areas(oDoc.GetAreas(oDoc.WordDoc.Range(36, 40), AreaType.All, True)))
        Report.Selection(oDoc).SetRange(40, 40)
        ' Areas 1, 2 and 5 all hold position 40, and 2 and 5 are both ten characters long; the
        ' expected result is 2, the one that starts earlier.
        Assert.AreEqual(2, oDoc.GetCurrentArea(Nothing).Id)
    End Sub

    <Test>
    Public Sub BookmarkNamesGiveTheAreaTypes()
        ' Codes MA, NM and HA give Autotext, SpeechRelatedAutotext and HybridArea. "Note" and
        ' IA_DA_5, which lacks the document-id slot, give no area.
        Dim sRtf As String = Report.RtfFile("{\*\bkmkstart IA_MA__7}one{\*\bkmkend IA_MA__7} {\*\bkmkstart IA_NM__8}two{\*\bkmkend IA_NM__8} " &
            "{\*\bkmkstart IA_HA__9}three{\*\bkmkend IA_HA__9} {\*\bkmkstart Note}four{\*\bkmkend Note} {\*\bkmkstart IA_DA_5}five{\*\bkmkend IA_DA_5}")
        Dim oDoc As WordDocument = CType(WordDocument.CreateDocument(Report.App.Documents.Open(sRtf), "", Nothing), WordDocument)
        Assert.AreEqual({AreaType.Autotext, AreaType.SpeechRelatedAutotext, AreaType.HybridArea}, oDoc.AllAreas(True).Cast(Of WordArea)().Select(Function(a) a.Type).ToArray())
        ' The bookmark groups add no characters, so "one" is 0-3, "two" is 4-7 and "three" is 8-13
        ' in the story.
        Assert.AreEqual("7:0-3 8:4-7 9:8-13", Report.Areas(oDoc.AllAreas(True)))
        Dim oName As New WordArea.AreaBookmarkName("IA_JP_R7_12")
        Assert.AreEqual({"JumpPoint", "R7", "12"}, {oName.Type.ToString(), oName.DocumentId, oName.IntAreaID.ToString()})
        ' Changing the type rewrites only the code in the name, from JP to PF.
        oName.Type = AreaType.BitmapArea
        Assert.AreEqual("IA_PF_R7_12", oName.BookmarkName)
        Assert.AreEqual(AreaType.Undefined, New WordArea.AreaBookmarkName("IA_XX_R7_12").Type)
        Assert.Throws(Of ArgumentException)(Sub() oName.DocumentId = "R_7")
    End Sub

    <Test>
    Public Sub MetadataGivesAreasAndTheNextId()
        ' Ids come from the metadata, here 7 and 3, and the next inserted area gets 9.
        Dim oDoc As WordDocument = Report.Open(Report.Text, "<ArrayOfAreaData>" &
            "<AreaData><type>SpeechRelatedAutotext</type><id>7</id><from>10</from><to>22</to></AreaData>" &
            "<AreaData><type>HybridArea</type><id>3</id><from>35</from><to>48</to></AreaData></ArrayOfAreaData>")
        Assert.AreEqual("7:10-22 3:35-48", Report.Areas(oDoc.AllAreas(True)))
        Assert.AreEqual(AreaType.SpeechRelatedAutotext, oDoc.GetArea(7).Type)
        Assert.AreEqual(AreaType.HybridArea, oDoc.GetArea(3).Type)
        Assert.AreEqual(9, oDoc.InsertAreaAt(AreaType.JumpPoint, 70, Nothing, Nothing).Id)
        oDoc = Report.Open()
        ' LastAreaId is lowered to 1 and the document is rebuilt from the same Word document with
        ' empty metadata, yet the next id is still 5, above the highest existing id, 4.
        oDoc.LastAreaId = 1
        oDoc = CType(WordDocument.CreateDocument(oDoc.WordDoc, "", Nothing), WordDocument)
        Assert.AreEqual(5, oDoc.InsertAreaAt(AreaType.JumpPoint, 70, Nothing, Nothing).Id)
        Assert.AreEqual("", Report.Areas(Report.Open(Report.Text, "").AllAreas(True)))
        Dim ex As IaException = Assert.Throws(Of IaException)(Sub() Report.Open(Report.Text, "<ArrayOfAreaData><AreaData>"))
        StringAssert.StartsWith("Invalid metadata", ex.Message)
    End Sub

    <Test>
    Public Sub SurroundingsAreCutAtAreasAndJumpPoints()
        Dim oDoc As WordDocument = Report.Open()
        Dim aLeft() As TalleRia.Interop.SmIaInternalTI.SSurroundingData = Nothing, aRight() As TalleRia.Interop.SmIaInternalTI.SSurroundingData = Nothing
        ' At 40 in area 2 (35-48), the left side is cut at the area start into ": " (id -1,
        ' outside any area) and "norma" (35-40); the right side begins with "l study".
        oDoc.GetSurroundings(40, 40, 2, 2, aLeft, aRight)
        Assert.AreEqual({": |inText|-1", "norma|inDictationArea|2"}, aLeft.Select(Function(d) d.text & "|" & d.type.ToString() & "|" & d.areaId).ToArray())
        Assert.AreEqual("l study|inDictationArea|2", aRight.Select(Function(d) d.text & "|" & d.type.ToString() & "|" & d.areaId).First())
        ' Inside jump point 4 (72-77) at 74, "[." (72-74) is typed JumppointStart and "..]"
        ' (74-77) is typed JumppointEnding.
        oDoc.GetSurroundings(74, 74, 3, 3, aLeft, aRight)
        Assert.AreEqual({"[.|JumppointStart|4", "..]|JumppointEnding|4"}, aLeft.Skip(1).Concat(aRight).Select(Function(d) d.text & "|" & d.type.ToString() & "|" & d.areaId).ToArray())
        ' Reversed ids give an empty string. With -1 as the first id the span starts at the
        ' document start, so the text before area 1 at 10 is "Findings: ".
        Assert.AreEqual("", oDoc.GetTextBetweenAreas(2, 1))
        Assert.AreEqual("Findings: ", oDoc.GetTextBetweenAreas(-1, 1))
        Dim oNested As WordDocument = Report.Open("Plan: follow [...] up. End.", "<ArrayOfAreaData>" &
            "<AreaData><type>Autotext</type><id>1</id><from>6</from><to>22</to></AreaData>" &
            "<AreaData><type>JumpPoint</type><id>2</id><from>13</from><to>18</to></AreaData></ArrayOfAreaData>")
        ' The selection 8-15 runs into jump point 2 (13-18) inside autotext 1 (6-22), and the new
        ' area stops at the jump point's start, giving "llow " (8-13).
        Report.Selection(oNested).SetRange(8, 15)
        Assert.AreEqual("llow ", CType(oNested.CreateAreaFromSelection(Nothing, Nothing), WordArea).Range.Text)
    End Sub

    <Test>
    Public Sub SplitAndDeleteKeepWhatLiesBeside()
        Dim oDoc As WordDocument = Report.Open()
        ' Position 30 lies in no area, so no split happens.
        Assert.IsNull(oDoc.SplitArea(30, Nothing))
        ' The bitmap area at 48, area 2's end, holds no picture; deleting area 2's 13 characters
        ' moves it from 48 to 35.
        Dim oBeside As WordArea = CType(oDoc.InsertAreaAt(AreaType.BitmapArea, 48, Nothing, Nothing), WordArea)
        oDoc.GetArea(2).Delete(True)
        Assert.IsTrue(oBeside.Exists)
        Assert.AreEqual({35, 35}, {oBeside.StartPosition, oBeside.EndPosition})
        Dim oDeletion As IDeletionInfo = Nothing
        Dim oSplit As ISplitInfo = oDoc.SplitArea(oDoc.WordDoc.Range(15, 18), oDeletion)
        Assert.IsNotNull(oDeletion)
        Assert.AreEqual(1, oSplit.AreaId)
        Assert.AreEqual(2, oSplit.NewAreaIds.Length)
        oDoc.GetArea(3).Delete(False)
        Assert.IsTrue(oDoc.WordDoc.Range.Text.Contains("follow up."))
        oDoc = Report.Open("Findings: lungs\u160?clear.", "<ArrayOfAreaData>" &
            "<AreaData><type>Dictation</type><id>1</id><from>10</from><to>22</to></AreaData></ArrayOfAreaData>")
        oDoc.SplitArea(oDoc.WordDoc.Range(15, 18), oDeletion)
        Assert.AreEqual(" cl", oDeletion.AreaDeletionInfos(0).Text)
        oDoc = Report.Open("abcdefghijklmnopqrstuvwxyz", "<ArrayOfAreaData>" &
            "<AreaData><type>Dictation</type><id>1</id><from>10</from><to>20</to></AreaData>" &
            "<AreaData><type>Autotext</type><id>2</id><from>5</from><to>12</to></AreaData>" &
            "<AreaData><type>Autotext</type><id>3</id><from>18</from><to>25</to></AreaData></ArrayOfAreaData>")
        ' Autotexts 2 (5-12) and 3 (18-25) overlap dictation 1 (10-20); splitting at 15 leaves
        ' area 1 running from 12, the end of area 2, to 15.
        oDoc.SplitArea(15, Nothing)
        Assert.AreEqual({12, 15}, {oDoc.GetArea(1).StartPosition, oDoc.GetArea(1).EndPosition})
    End Sub

    <Test>
    Public Sub TextSetIntoAnAreaStaysOutOfTheAreaBeside()
        Dim oDoc As WordDocument = Report.Open("Plan: follow up.Next week", "<ArrayOfAreaData>" &
            "<AreaData><type>Autotext</type><id>1</id><from>6</from><to>16</to></AreaData>" &
            "<AreaData><type>Dictation</type><id>2</id><from>16</from><to>25</to></AreaData></ArrayOfAreaData>")
        ' Autotext 1 (6-16) touches dictation 2 (16-25). With both flags True, "xyz" is expected
        ' at 7-10, and the nine-character dictation area moves to 11-20, so the new text stays out
        ' of it.
        CType(oDoc.GetArea(1), WordAutotextArea).SetAutotextFromString("xyz", True, True)
        Assert.AreEqual("1:7-10 2:11-20", Report.Areas(oDoc.AllAreas(True)))
        oDoc = Report.Open("Hx: coughfor two days.", "<ArrayOfAreaData>" &
            "<AreaData><type>Dictation</type><id>1</id><from>4</from><to>9</to></AreaData>" &
            "<AreaData><type>Autotext</type><id>2</id><from>9</from><to>22</to></AreaData></ArrayOfAreaData>")
        ' The 16 new characters fill 4-20, and the adjoining autotext keeps its 13 characters,
        ' moving from 9-22 to 20-33.
        CType(oDoc.GetArea(1), WordDictationArea).SetText("fever and cough ")
        Assert.AreEqual("1:4-20 2:20-33", Report.Areas(oDoc.AllAreas(True)))
        oDoc = Report.Open("Findings: lungs clear.", "<ArrayOfAreaData>" &
            "<AreaData><type>Dictation</type><id>1</id><from>10</from><to>22</to></AreaData></ArrayOfAreaData>")
        Dim oSplit As ISplitInfo = Nothing
        Dim oBitmap As WordBitmapArea = CType(oDoc.InsertAreaAt(AreaType.BitmapArea, 15, oSplit, Nothing), WordBitmapArea)
        oBitmap.SetBitmap(IO.Path.GetTempFileName())
        ' The part to the right of the picture was 15-22 before it and is 16-23 after it.
        Dim oRight As WordDictationArea = CType(oDoc.GetArea(oSplit.NewAreaIds(oSplit.NewAreaIds.Length - 1)), WordDictationArea)
        Assert.AreEqual({16, 23}, {oRight.StartPosition, oRight.EndPosition})
        ' Setting this part's text must leave the picture beside it at 15-16.
        oRight.SetText("fine.")
        Assert.AreEqual({15, 16, 1}, {oBitmap.StartPosition, oBitmap.EndPosition, oDoc.WordDoc.Range.InlineShapes.Count})
        ' The hybrid area shares either its start (4-14) or its end (0-9) with dictation 4-9;
        ' "fever" has the same length as "cough", so the hybrid bounds must not move.
        For Each iHybrid As Integer() In {New Integer() {4, 14}, New Integer() {0, 9}}
            oDoc = Report.Open("Hx: cough now. End.", String.Format("<ArrayOfAreaData>" &
                "<AreaData><type>HybridArea</type><id>1</id><from>{0}</from><to>{1}</to></AreaData>" &
                "<AreaData><type>Dictation</type><id>2</id><from>4</from><to>9</to></AreaData></ArrayOfAreaData>", iHybrid(0), iHybrid(1)))
            CType(oDoc.GetArea(2), WordDictationArea).SetText("fever")
            Assert.AreEqual({iHybrid(0), iHybrid(1)}, {oDoc.GetArea(1).StartPosition, oDoc.GetArea(1).EndPosition})
        Next
    End Sub

End Class
