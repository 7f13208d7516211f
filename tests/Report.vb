' Opens a report in the Word stand-in and hands it to the library as the example does: through
' WordDocument.CreateDocument, which finds the example's COM add-in class Connect.
Module Report

    ' Areas: dictation 1 "lungs clear.", dictation 2 "normal study.", autotext 3 "follow up.",
    ' jump point 4 "[...]".
    Public Const Text As String = "Findings: lungs clear. Impression: normal study. Plan: follow up. Next: [...]"
    Public Const Metadata As String = "<ArrayOfAreaData>" &
        "<AreaData><type>Dictation</type><id>1</id><from>10</from><to>22</to></AreaData>" &
        "<AreaData><type>Dictation</type><id>2</id><from>35</from><to>48</to></AreaData>" &
        "<AreaData><type>Autotext</type><id>3</id><from>55</from><to>65</to></AreaData>" &
        "<AreaData><type>JumpPoint</type><id>4</id><from>72</from><to>77</to></AreaData>" &
        "</ArrayOfAreaData>"

    Public ReadOnly App As New Microsoft.Office.Interop.Word.Application

    Public Function RtfFile(ByVal sText As String) As String
        Dim sFile As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(sFile, "{\rtf1 " & sText & "\par}")
        Return sFile
    End Function

    Public Function Open(Optional ByVal sText As String = Text, Optional ByVal sMetadata As String = Metadata) As WordDocument
        Return CType(WordDocument.CreateDocument(App.Documents.Open(RtfFile(sText)), sMetadata, Nothing), WordDocument)
    End Function

    Public Function Selection(ByVal oDoc As WordDocument) As Microsoft.Office.Interop.Word.Selection
        Return oDoc.WordDoc.ActiveWindow.Selection
    End Function

    Public Function Areas(ByVal oAreas As IEnumerable) As String
        Return String.Join(" ", oAreas.Cast(Of WordArea)().Select(Function(a) String.Format("{0}:{1}-{2}", a.Id, a.StartPosition, a.EndPosition)))
    End Function

End Module
