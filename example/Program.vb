' Does Word's part: opens the document named on the command line in the Word stand-in, hands it
' with the metadata to WordDocument.CreateDocument and runs the jobs on what comes back.
Module Program

    <STAThread()> _
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: Example.exe DOCUMENT METADATA.xml")
            Return 2
        End If
        Dim oApp As New Microsoft.Office.Interop.Word.Application
        Dim oWordDoc As Microsoft.Office.Interop.Word.Document = oApp.Documents.Open(args(0))
        Dim sMetadata As String = IO.File.ReadAllText(args(1))

        Console.WriteLine("1. Open")
        Dim oDoc As ITextDocument = WordDocument.CreateDocument(oWordDoc, sMetadata, Nothing)
        Dim oWord As WordDocument = CType(oDoc, WordDocument)
        For Each oArea As WordArea In oWord.AllAreas
            Console.WriteLine("   area {0} {1} {2}-{3} '{4}'", oArea.Id, oArea.Type, oArea.StartPosition, oArea.EndPosition, oArea.Range.Text)
        Next
        Try
            WordDocument.CreateDocument(oWordDoc, "<ArrayOfAreaData><AreaData>", Nothing)
        Catch ex As Exception
            Console.WriteLine("   bad metadata refused: {0}", ex.Message)
        End Try
        Console.WriteLine("2. Find areas")
        Dim oFirst As WordDictationArea = CType(oDoc.GetArea(1), WordDictationArea)
        Console.WriteLine("   GetArea(1): {0}, GetArea(99): {1}", oFirst.Range.Text, If(oDoc.GetArea(99) Is Nothing, "Nothing", "found"))
        Dim iCount As Integer = 0
        For Each oArea As WordArea In oWord.GetAreas(oWord.WordDoc.Range(0, 30), AreaType.Dictation, False)
            iCount += 1
        Next
        Console.WriteLine("   dictation areas in 0-30: {0}", iCount)
        oWord.WordDoc.ActiveWindow.Selection.SetRange(40, 40)
        Dim ePos As CursorPosition
        Dim oCurrent As IArea = oDoc.GetCurrentArea(ePos)
        Console.WriteLine("   current area at 40: {0} ({1}); relative to area 1: {2}; valid: {3}", oCurrent.Id, ePos, oDoc.GetRelativeCursorPos(1), oDoc.IsCursorInValidArea())

        Console.WriteLine("3. Dictation areas")
        Dim oSecond As WordDictationArea = CType(oDoc.GetArea(2), WordDictationArea)
        oSecond.SetText("no acute findings.")
        Console.WriteLine("   SetText: '{0}', Length {1}", oSecond.Range.Text, oSecond.Length)
        oSecond.SetTextFromTo("chronic", 3, 8)
        Dim oSplit As ISplitInfo = Nothing
        Console.WriteLine("   SetTextFromTo: '{0}'", oSecond.GetText(oSplit))
        oSecond.SelectFromTo(3, 10)
        Dim iStart, iEnd As Integer, bBefore As Boolean
        oSecond.GetSelection(iStart, iEnd, bBefore)
        Console.WriteLine("   selection {0}-{1}, SelectionStart {2}, SelectionEnd {3}", iStart, iEnd, oSecond.SelectionStart, oSecond.SelectionEnd)
        oWord.WordDoc.ActiveWindow.Selection.SetRange(0, 0)
        oFirst.GetSelection(iStart, iEnd, bBefore)
        Console.WriteLine("   cursor outside area 1: {0}-{1}, before it: {2}", iStart, iEnd, bBefore)
        Console.WriteLine("4. Autotexts")
        Dim oAutotext As WordAutotextArea = CType(oDoc.GetArea(3), WordAutotextArea)
        oAutotext.SetAutotextFromString("review in clinic.", False, False)
        Console.WriteLine("   from string: '{0}'", oAutotext.Range.Text)
        oAutotext.SetAutotext(IO.Path.Combine(IO.Path.GetDirectoryName(args(0)), "autotext.rtf"), Nothing, "", False, False)
        Console.WriteLine("   from file: '{0}'", oAutotext.Range.Text)
        oWord.VisualisationGuard.Check()
        Console.WriteLine("   after Check: still an area: {0}", oAutotext.Exists)
        AutotextFromMemory(oApp, oWord, oAutotext, IO.Path.GetDirectoryName(args(0)))
        JumpPoints(oWord)
        BitmapAndHybrid(oWord, IO.Path.GetDirectoryName(args(0)))
        Return 0
    End Function

    Private Sub AutotextFromMemory(ByVal oApp As Microsoft.Office.Interop.Word.Application, ByVal oWord As WordDocument, ByVal oAutotext As WordAutotextArea, ByVal sFolder As String)
        Dim oSource As ITextDocument = WordDocument.CreateDocument(oApp.Documents.Open(IO.Path.Combine(sFolder, "autotext.rtf")), "", Nothing)
        Dim abData() As Byte = Nothing, abMeta() As Byte = Nothing
        oSource.SaveToMemory(abData, abMeta)
        oAutotext.SetAutotextFromMemory(abData, abMeta, False, False)
        Console.WriteLine("   from memory ({0} bytes): '{1}', highlight {2}", abData.Length, oAutotext.Range.Text, oAutotext.Range.HighlightColorIndex)
        oAutotext.SetAutotextFromString("", False, False)
        Console.WriteLine("   empty string changes nothing: '{0}'", oAutotext.Range.Text)
        oAutotext.Range.Characters.First.Text = "c"
        Dim iStart As Integer = oAutotext.StartPosition, iEnd As Integer = oAutotext.EndPosition
        oAutotext.CheckHighlighting()
        Console.WriteLine("   edited autotext becomes text: highlight {0}, still an area: {1}", oWord.WordDoc.Range(iStart, iEnd).HighlightColorIndex, oAutotext.Exists)
    End Sub

    Private Sub JumpPoints(ByVal oWord As WordDocument)
        Console.WriteLine("5. Jump points")
        Dim oJump As WordJumpPoint = CType(oWord.GetArea(4), WordJumpPoint)
        oJump.GoTo()
        Dim oSel As Microsoft.Office.Interop.Word.Selection = oWord.WordDoc.ActiveWindow.Selection
        Console.WriteLine("   GoTo selects '{0}' ({1}-{2}); text '{3}', changed: {4}", oSel.Range.Text, oSel.Start, oSel.End, oJump.GetText(), oJump.HasChanged)
        oSel.Range.Text = "telephone call"
        Console.WriteLine("   after dictation: '{0}', changed: {1}", oJump.GetText(), oJump.HasChanged)
        oJump.GoTo()
        Console.WriteLine("   GoTo on a changed jump point puts the cursor at {0}", oSel.Start)
        oJump.CleanupJPFields(False)
        Console.WriteLine("   CleanupJPFields with no fields keeps '{0}'", oWord.WordDoc.Range(oJump.Range.Start, oJump.Range.End).Text)
    End Sub

    Private Sub BitmapAndHybrid(ByVal oWord As WordDocument, ByVal sFolder As String)
        Console.WriteLine("6. Bitmap and hybrid areas")
        Dim oSplit As ISplitInfo = Nothing, oDeletion As IDeletionInfo = Nothing
        Dim oBitmap As WordBitmapArea = CType(oWord.InsertAreaAt(AreaType.BitmapArea, oWord.GetArea(1).Range.Start + 5, oSplit, oDeletion), WordBitmapArea)
        Console.WriteLine("   bitmap area {0} inserted, area 1 split into {1}", oBitmap.Id, If(oSplit Is Nothing, "nothing", String.Join(",", oSplit.NewAreaIds)))
        Try
            oBitmap.SetBitmap(IO.Path.Combine(sFolder, "missing.bmp"))
        Catch ex As IO.FileNotFoundException
            Console.WriteLine("   missing bitmap refused: {0}", ex.Message)
        End Try
        oBitmap.SetBitmap(IO.Path.Combine(sFolder, "sign.bmp"))
        Console.WriteLine("   SetBitmap: area {0}-{1}, inline shapes {2}", oBitmap.StartPosition, oBitmap.EndPosition, oBitmap.Range.InlineShapes.Count)
        Dim oSecond As WordArea = oWord.GetArea(2)
        oWord.WordDoc.ActiveWindow.Selection.SetRange(oSecond.Range.Start + 3, oSecond.Range.Start + 10)
        Dim oLeft As ISplitInfo = Nothing, oRight As ISplitInfo = Nothing
        Dim oHybrid As IHybridArea = oWord.CreateAreaFromSelection(oLeft, oRight)
        Console.WriteLine("   hybrid area {0} over '{1}'", oHybrid.Id, CType(oHybrid, WordArea).Range.Text)
        For Each oArea As WordArea In oWord.AllAreas(True)
            Console.WriteLine("   area {0} {1} {2}-{3}", oArea.Id, oArea.Type, oArea.StartPosition, oArea.EndPosition)
        Next
    End Sub

End Module
