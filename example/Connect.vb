' The COM add-in that Word would load: its object builds the editor's document for a Word document.
Imports System.Runtime.InteropServices

<ProgId("SmIaWordDocumentAddin.Connect")> _
Public Class Connect
    Implements IDocumentFactory

    Public Function NewDocument(ByVal aWordDoc As Object, ByVal metadata As Object) As ITextDocument Implements IDocumentFactory.NewDocument
        Dim oDoc As New WordDocument
        oDoc.Initialize(aWordDoc, metadata)
        Return oDoc
    End Function
End Class
