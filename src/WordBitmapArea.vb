' Area whose content is replaced by a picture loaded from a file and embedded in the document. The
' area is then marked again around the picture, and it reports its type as a bitmap area.
Imports TalleRia.InterActive.Editor.TextInterface
Imports TalleRia.InterActive.Editor.Internal
Imports TalleRia.InterActive.Internal

''' --------------------------------------------------------------------------------
''' <summary>
''' Bookmark-specific implementation
''' </summary>
''' --------------------------------------------------------------------------------
Public Class WordBitmapArea
  Inherits WordArea
  Implements IBitmapArea

#Region "IiaBitmapArea Interfaces"
  ''' <summary>
  ''' A missing file causes a FileNotFoundException before the document is touched. Any error is
  ''' logged and then rethrown to the caller.
  ''' </summary>
  Public Sub SetBitmap(ByVal bitmapFile As String) Implements IBitmapArea.SetBitmap
    Using _log As New SmIaWordDocumentLog("WordBitmapArea", "SetBitmap", _
      bitmapFile)

      Try
        Dim fileInfo As New System.IO.FileInfo(bitmapFile)
        If Not fileInfo.Exists Then
          Throw New System.IO.FileNotFoundException("Bitmap file doesn't exist", bitmapFile)
        End If

        Dim range As Microsoft.Office.Interop.Word.Range = Me.Range()
        ' Clearing the text leaves the range collapsed at the area's start, which both the
        ' selection test and AddPicture rely on.
        range.Text = "" ' clear range

        ' handle special case of pasting into "No Selection"
        Dim bInsertAtSelection As Boolean = (range.Start = Me.IaDoc.SelectionRange.Start AndAlso _
          Me.IaDoc.SelectionRange.Start = Me.IaDoc.SelectionRange.End)
        ' With LinkToFile False and SaveWithDocument True the image is stored in the document
        ' instead of being linked. The area's bookmark is then put over the picture.
        Dim inlineShape As Microsoft.Office.Interop.Word.InlineShape = _
          range.InlineShapes.AddPicture(bitmapFile, False, True, WordHelper.ToObj(range))
        Me.AdjustBookmarks(inlineShape.Range, Me.BookmarkName, "", False)

        If bInsertAtSelection Then
          ' in Special Case of No Selection, move cursor to the end of inserted char
          range = Me.Range
          range.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseEnd)
          range.Select()
        End If

      Catch ex As System.Exception
        SmIaWordDocumentLog.Trace("WordBitmapArea", "SetBitmap", ex.ToString(), SmIaErrorLevel.Error)
        Throw
      End Try
    End Using

  End Sub
#End Region

  Public Overrides ReadOnly Property Type() As TalleRia.InterActive.Editor.TextInterface.AreaType
    Get
      Return AreaType.BitmapArea
    End Get
  End Property

End Class
