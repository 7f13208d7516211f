' Range arithmetic and text helpers shared by the document classes, and the clipboard copy that
' lets a document put back what the user had on the clipboard.
Imports System.Windows.Forms

Namespace TalleRia.InterActive.Internal

    ''' <summary>Where a first range lies relative to a second one.</summary>
    Public Enum RelativePosition
        Before
        After
        ''' <summary>The first range lies wholly inside the second.</summary>
        Embedded
        ''' <summary>The first range starts inside the second and ends after it.</summary>
        EmbeddedStart
        ''' <summary>The first range starts before the second and ends inside it.</summary>
        EmbeddedEnd
        ''' <summary>The first range reaches over both ends of the second.</summary>
        Enclosing
    End Enum

    Public NotInheritable Class Helper

        ''' <summary>
        ''' Writes the overlap of two ranges into iStart and iEnd and returns its length, 0 for
        ''' ranges that only touch; -1 means no overlap, and the ByRef values stay as they were.
        ''' </summary>
        Public Shared Function Intersection(ByVal iStart1 As Integer, ByVal iEnd1 As Integer, ByVal iStart2 As Integer, ByVal iEnd2 As Integer, ByRef iStart As Integer, ByRef iEnd As Integer) As Integer
            Dim iFrom As Integer = Math.Max(iStart1, iStart2)
            Dim iTo As Integer = Math.Min(iEnd1, iEnd2)
            If iFrom > iTo Then
                Return -1
            End If
            iStart = iFrom
            iEnd = iTo
            Return iTo - iFrom
        End Function

        ''' <summary>True when the first range lies inside the second or equals it.</summary>
        Public Shared Function IsEmbeddedOrEqual(ByVal iStart1 As Integer, ByVal iEnd1 As Integer, ByVal iStart2 As Integer, ByVal iEnd2 As Integer) As Boolean
            Return iStart1 >= iStart2 AndAlso iEnd1 <= iEnd2
        End Function

        Public Shared Function GetRelativePosition(ByVal iStart1 As Integer, ByVal iEnd1 As Integer, ByVal iStart2 As Integer, ByVal iEnd2 As Integer) As RelativePosition
            If IsEmbeddedOrEqual(iStart1, iEnd1, iStart2, iEnd2) Then
                Return RelativePosition.Embedded
            ElseIf iEnd1 <= iStart2 Then
                Return RelativePosition.Before
            ElseIf iStart1 >= iEnd2 Then
                Return RelativePosition.After
            ElseIf iStart1 >= iStart2 Then
                Return RelativePosition.EmbeddedStart
            ElseIf iEnd1 <= iEnd2 Then
                Return RelativePosition.EmbeddedEnd
            Else
                Return RelativePosition.Enclosing
            End If
        End Function

        ''' <summary>The text between the first and the last double quote; empty without two quotes.</summary>
        Public Shared Function GetContentBetweenQuotas(ByVal text As String) As String
            If text Is Nothing Then Return String.Empty
            Dim iFirst As Integer = text.IndexOf(""""c)
            Dim iLast As Integer = text.LastIndexOf(""""c)
            If iFirst < 0 OrElse iLast <= iFirst Then
                Return String.Empty
            End If
            Return text.Substring(iFirst + 1, iLast - iFirst - 1)
        End Function
    End Class

    ''' <summary>Copies the clipboard's content so that it can be put back later.</summary>
    Public NotInheritable Class DataObjectSerializer

        ''' <summary>A copy of every format on the clipboard, or Nothing for an empty clipboard.</summary>
        Public Shared Function DataObjectFromClipboard() As IDataObject
            Dim oSource As IDataObject = Clipboard.GetDataObject()
            If oSource Is Nothing Then Return Nothing
            Dim oCopy As New DataObject
            For Each sFormat As String In oSource.GetFormats(False)
                Dim oData As Object = oSource.GetData(sFormat, False)
                If oData IsNot Nothing Then
                    oCopy.SetData(sFormat, False, oData)
                End If
            Next
            Return oCopy
        End Function

        Public Shared Sub DataObjectToClipboard(ByVal data As IDataObject)
            Clipboard.SetDataObject(data, True)
        End Sub
    End Class

End Namespace
