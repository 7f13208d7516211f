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
        Return 0
    End Function

End Module
