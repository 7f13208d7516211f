' Shared helpers for the Word document code. They box values as Object for interop, read range
' text around all-caps formatting and form protection, replace text, resolve a position argument
' to a range, and list the fields inside a range. They also copy font settings between Word fonts
' and FontData, parse numbers, and locate the client installation. No state is kept; each member
' works only on the objects passed in, and font copying and lookup report through the private Log.
Imports W = Microsoft.Office.Interop.Word
Imports System.IO
Imports TalleRia.InterActive.Editor.Internal
Imports TalleRia.InterActive.Internal

Friend Class WordHelper

    ''' <summary>
    ''' These ByRef overloads return the argument boxed as Object, for Word interop parameters
    ''' that are typed as Object.
    ''' </summary>
    Public Shared Function ToObj(ByRef obj As String) As Object
        Return obj
    End Function
    Public Shared Function ToObj(ByRef obj As W.Range) As Object
        Return obj
    End Function
    Public Shared Function ToObj(ByRef obj As System.Int32) As Object
        Return obj
    End Function

    ''' <summary>
    ''' Makes later Text reads on this range skip hidden text and field codes, so the text read
    ''' matches what is displayed.
    ''' </summary>
    Public Shared Sub PrepareRange(ByVal oRng As W.Range)
        oRng.TextRetrievalMode.IncludeHiddenText = False
        oRng.TextRetrievalMode.IncludeFieldCodes = False
    End Sub

    Public Shared Function FieldToString(ByVal oFld As W.Field) As String
        ' Code.Start is where the field code text begins, one past the opening field marker
        ' (see GetWordFieldStart).
        Return String.Format("'{0}' pos:{1}", oFld.Code.Text, oFld.Code.Start)
    End Function

    ''' <summary>
    ''' Reads the text as stored rather than as displayed in capitals: it clears AllCaps, reads
    ''' the text, then calls Document.Undo. Any non-zero AllCaps value triggers this. The Undo
    ''' removes the most recent action on the document, so no other edit may come between the
    ''' format change and the Undo.
    ''' </summary>
    Public Shared Function AntiAllCapsGetText(ByVal oRng As W.Range) As String
        Dim bUndo As Boolean = (oRng.Font.AllCaps <> 0)
        If bUndo Then
            oRng.Font.AllCaps = 0
        End If
        Dim txt As String = oRng.Text
        If bUndo Then
            DirectCast(oRng.Parent, W.Document).Undo()
        End If
        Return txt
    End Function

    ''' <summary>
    ''' Collects the range's text section by section, lifting form protection on each protected
    ''' section while reading it and restoring the protection afterwards.
    ''' </summary>
    Public Shared Function AntiProtectionGetText(ByVal oRng As W.Range) As String
        Dim sText As New System.Text.StringBuilder, iCnt As Integer = oRng.Sections.Count
        Dim cnt As Integer = 0 ' section
        For Each sect As W.Section In oRng.Sections
            cnt += 1
            Dim protection As Boolean = False
            If sect.ProtectedForForms Then
                Try
                    ' If protection cannot be lifted, the error is swallowed and the section
                    ' is read as is; protection stays False, so nothing is reapplied for that
                    ' section.
                    sect.ProtectedForForms = False
                    protection = True
                Catch ex As Exception
                End Try
            End If
            Dim r As W.Range = sect.Range
            ' The first section is clipped to start at oRng.Start and the last section to end
            ' at oRng.End, while middle sections contribute their full text; with a single
            ' section both clips apply, so range 5..40 inside section 0..100 yields the text
            ' of 5..40.
            If cnt = 1 Then
                r.Start = oRng.Start
            End If
            If cnt = iCnt Then
                r.End = oRng.End
            End If
            sText.Append(r.Text)
            If protection Then
                sect.ProtectedForForms = True
            End If
        Next sect
        Return sText.ToString
    End Function

    Public Shared Sub SetTextOfRange(ByVal oRng As W.Range, ByVal sText As String)
        With DirectCast(oRng.Parent, W.Document).ActiveWindow.Selection
            ' When oRng exactly matches the current selection, the text is typed at the
            ' selection and oRng's end is moved to the new insertion point; for example, an
            ' empty range at 50:50 becomes 50:53 after typing "abc". Otherwise the range text
            ' is replaced directly and the selection is left alone.
            If oRng.Start = .Range.Start And oRng.End = .Range.End Then
                ' set oRng on current insertion point
                .TypeText(sText)
                oRng.End = .Range.End
            Else
                oRng.Text = sText
            End If
        End With
    End Sub

    ''' <summary>
    ''' Accepts Nothing (the current selection), a Word Range (returned unchanged), a number (a
    ''' collapsed range at that position) or anything else, which is taken as a bookmark name;
    ''' for example, pos = 120 gives GetRange(120, 120).
    ''' </summary>
    Public Shared Function PosToRange(ByVal iaDoc As WordDocument, ByVal pos As Object) As W.Range
        If pos Is Nothing Then
            Return iaDoc.SelectionRange
        Else
            Dim rng As W.Range = Nothing
            Try
                ' A failed cast is swallowed so that non-range arguments fall through to the
                ' numeric and bookmark cases.
                rng = DirectCast(pos, W.Range)
            Catch
            End Try
            If rng Is Nothing Then
                ' invalid cast? (for ex - _Default)
                If IsNumeric(pos) Then
                    Return iaDoc.GetRange(CInt(pos), CInt(pos))
                Else ' arg is asumed to be a bookmark
                    Return iaDoc.GetBmk(CStr(pos)).Range
                End If
            Else
                Return rng
            End If
        End If
    End Function

    ''' <summary>
    ''' Keeps only the fields whose full extent, markers included, lies between oRng.Start and
    ''' oRng.End.
    ''' </summary>
    Public Shared Function GetWordFields(ByVal oRng As W.Range) As Collection
        Dim fcoll As New Collection
        For Each oFld As W.Field In oRng.Fields
            If GetWordFieldStart(oFld) >= oRng.Start And GetWordFieldEnd(oFld) <= oRng.End Then
                fcoll.Add(oFld)
            End If
        Next
        Return fcoll
    End Function
    Public Shared Function GetWordFieldStart(ByVal oFld As W.Field) As Integer
        ' The field code begins one character after the opening field marker, so subtracting 1
        ' gives the marker's own position.
        Return oFld.Code.Start - 1
    End Function
    Public Shared Function GetWordFieldEnd(ByVal oFld As W.Field) As Integer
        ' For example, a Result.End of 80 gives 81 for an ordinary field and 80 for an add-in
        ' field.
        If oFld.Type = W.WdFieldType.wdFieldAddin Then
            ' apparently ^f fields are adjacent 
            Return oFld.Result.End
        Else
            ' 2 for both markers (in & out)
            Return oFld.Result.End + 1
        End If
    End Function

    ''' <summary> Sets the font properties on the font of the current ActiveWindow.Selection object.
    ''' Changing the font may result in far unintended operations! </summary>
    ''' <param name="oFnt">The FontData object (may be null - under Office 2007!). 
    ''' A reference to an invalid FontData object will be ignored (i.e. if oFnt contains an invalid font).</param>
    ''' <param name="doc">The instance of the Word runtime.</param>
    Public Shared Sub SetSelectionFont(ByVal oFnt As FontData, ByVal doc As W.Document)
        ' String.Format applies FontData.ToString to oFnt, or formats it as empty text when
        ' oFnt is Nothing.
        Log(SmIaErrorLevel.Normal, String.Format("SetSelectionFont({0})", oFnt))
        SetFontData(oFnt, doc.ActiveWindow.Selection.Font)
    End Sub

    ''' <summary> Sets the font properties on the font of the current text
    ''' Changing the font may result in far unintended operations! </summary>
    ''' <param name="oFnt">The FontData object (may be null - under Office 2007!). 
    ''' A reference to an invalid FontData object will be ignored (i.e. if oFnt contains an invalid font).</param>
    ''' <param name="oTargetFont">The Word Font-object.</param>
    Public Shared Sub SetFontData(ByVal oFnt As FontData, ByVal oTargetFont As W.Font)
        Log(SmIaErrorLevel.Normal, "SetFontData")
        If oFnt Is Nothing Then
            Log(SmIaErrorLevel.Warning, "Passed null reference (oFnt) to SetSelectionFont. Ignoring this...")
            Exit Sub
        End If
        ' An empty name, or a size outside 0..200, leaves the target font untouched; for
        ' example, Size 250 is logged and skipped.
        If Len(oFnt.Name) = 0 OrElse oFnt.Size > 200 OrElse oFnt.Size < 0 Then
            Log(SmIaErrorLevel.Exception, String.Format("Passed an invalid font to SetSelectionFont. Ignoring this, otherwise word would freeze (FontName:'{0}' FontSize:{1})", oFnt.Name, oFnt.Size))
            Exit Sub
        End If
        Log(SmIaErrorLevel.Normal, "SetSelectionFont")
        Dim sFntName As String = String.Empty
        Try
            With oTargetFont
                ' Properties are set one at a time, and a failure on any of them aborts the
                ' rest and is logged. Scaling has its own handler and never aborts, so the
                ' target font can end up partly changed.
                sFntName = oFnt.Name
                .Name = sFntName
                .AllCaps = oFnt.AllCaps
                .Animation = oFnt.Animation
                .Bold = oFnt.Bold
                .Color = oFnt.Color
                .ColorIndex = oFnt.ColorIndex
                .Emboss = oFnt.Emboss
                .Engrave = oFnt.Engrave
                .Italic = oFnt.Italic
                .Position = oFnt.Position
                .Shadow = oFnt.Shadow
                .Size = oFnt.Size
                .SmallCaps = oFnt.SmallCaps
                .Spacing = oFnt.Spacing
                .StrikeThrough = oFnt.StrikeThrough
                .Subscript = oFnt.Subscript
                .Superscript = oFnt.Superscript
                .Underline = oFnt.Underline
                .UnderlineColor = oFnt.UnderlineColor
                Try
                    .Scaling = oFnt.Scaling
                Catch ex As Exception
                    Log(SmIaErrorLevel.Exception, String.Format("Error setting the scaling of font {0} (size:{1}) to {2}", sFntName, oFnt.Size, oFnt.Scaling))
                End Try
            End With
        Catch e As Exception
            Log(SmIaErrorLevel.Exception, String.Format("Error in SetSelectionFont (Font: {0}, Exception: {1})", sFntName, e))
        End Try
        Log(SmIaErrorLevel.Normal, "SetSelectionFont EXIT")
    End Sub

    ''' <summary> Retrieves the font properties of the font of the current ActiveWindow.selection.Font object. </summary>
    ''' <param name="doc">The instance of the Word runtime.</param>
    ''' <returns>The FontData object. </returns>
    Public Shared Function GetSelectionFont(ByVal doc As W.Document) As FontData
        Log(SmIaErrorLevel.Normal, "GetSelectionFont")
        Return GetFontData(doc.ActiveWindow.Selection.Font)
    End Function

    ''' <summary> Retrieves the font properties of the font of the current oWordFont Font object. </summary>
    ''' <param name="oWordFont">The Word Font object</param>
    ''' <returns>The FontData object. </returns>
    Public Shared Function GetFontData(ByVal oWordFont As W.Font) As FontData
        Log(SmIaErrorLevel.Normal, "GetFontData")
        ' If any read throws, the error is logged and Nothing is returned rather than a partly
        ' filled snapshot; passing that Nothing to SetFontData then changes nothing.
        Dim oFnt As New FontData
        Dim sFntName As String = String.Empty
        Try
            With oWordFont
                ' Size and Name are read first so that both error messages can report them.
                oFnt.Size = .Size
                sFntName = .Name
                oFnt.Name = sFntName
                oFnt.AllCaps = .AllCaps
                oFnt.Animation = .Animation
                oFnt.Bold = .Bold
                oFnt.Color = .Color
                oFnt.ColorIndex = .ColorIndex
                oFnt.Emboss = .Emboss
                oFnt.Engrave = .Engrave
                oFnt.Italic = .Italic
                oFnt.Position = .Position
                oFnt.Shadow = .Shadow
                oFnt.SmallCaps = .SmallCaps
                oFnt.Spacing = .Spacing
                oFnt.StrikeThrough = .StrikeThrough
                oFnt.Subscript = .Subscript
                oFnt.Superscript = .Superscript
                oFnt.Underline = .Underline
                oFnt.UnderlineColor = .UnderlineColor
                ' A failed Scaling read leaves Scaling at 0, and the snapshot is still
                ' returned.
                Try
                    oFnt.Scaling = .Scaling
                Catch ex As Exception
                    Log(SmIaErrorLevel.Exception, String.Format("Error setting the scaling of font {0} (size:{1}) to {2} (Exception: {3})", sFntName, oFnt.Size, oFnt.Scaling, ex))
                End Try
            End With
            Log(SmIaErrorLevel.Normal, "GetSelectionFont EXIT")
            Return oFnt
        Catch e As Exception
            Log(SmIaErrorLevel.Exception, String.Format("Error in GetSelectionFont (Font: {0}, Exception: {1})", sFntName, e))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Every entry carries "WordHelper" as its method name.
    ''' </summary>
    Private Shared Sub Log(ByVal enLogLevel As SmIaErrorLevel, ByVal str As String)
        SmIaWordDocumentLog.Trace("SmIaWordDocument", "WordHelper", str, enLogLevel)
    End Sub

    ''' <summary>
    ''' Treats a comma as a decimal point and keeps only the part before the first separator:
    ''' "12,7" gives 12, "-3.9" gives -3, and "1,234.5" gives 1. Empty input, or ".5", returns
    ''' 0; text that is not an integer before the separator makes Integer.Parse throw, and
    ''' Nothing throws at Replace.
    ''' </summary>
    Public Shared Function ConvertStringToNumber(ByVal sInput As String) As Integer
        Dim iResult As Integer = 0
        sInput = sInput.Replace(",", ".")
        If sInput.Contains(".") Then
            sInput = sInput.Substring(0, sInput.IndexOf("."))
        End If
        If Not String.IsNullOrEmpty(sInput) Then
            iResult = Integer.Parse(sInput)
        End If
        Return iResult
    End Function

    ''' <summary>
    ''' Searches three folders in order for TalleRia.InterActive.dat and returns the first
    ''' folder that contains it, or Nothing when none does.
    ''' </summary>
    Public Shared Function ManifestLookup() As String
        Log(SmIaErrorLevel.Normal, "ManifestLookup ENTER")

        ' try the self-assembly codebase
        Dim sPath As String = System.Reflection.Assembly.GetAssembly(GetType(WordDocument)).CodeBase
        ' CodeBase is a file URI; LocalPath turns it into a file-system path before the
        ' directory is taken.
        Dim uriCodeBase As New Uri(sPath)
        sPath = uriCodeBase.LocalPath
        If Not String.IsNullOrEmpty(sPath) Then
            sPath = System.IO.Path.GetDirectoryName(sPath)
            If File.Exists(Path.Combine(sPath, "TalleRia.InterActive.dat")) Then
                Log(SmIaErrorLevel.Normal, "found IA client in assembly codebase")
                Return sPath
            End If
        End If
        Log(SmIaErrorLevel.Normal, "IA client not found in: " & sPath)

        ' try the subfolder of the current process path
        sPath = Path.GetDirectoryName(Process.GetCurrentProcess.MainModule.FileName)
        If Not String.IsNullOrEmpty(sPath) Then
            sPath = Path.Combine(sPath, "TalleRia.InterActive")
            If File.Exists(Path.Combine(sPath, "TalleRia.InterActive.dat")) Then
                Log(SmIaErrorLevel.Normal, "found IA client in current process path")
                Return sPath
            End If
        End If
        Log(SmIaErrorLevel.Normal, "IA client not found in: " & sPath)

        ' try the location of this assembly
        sPath = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        If Not String.IsNullOrEmpty(sPath) AndAlso File.Exists(Path.Combine(sPath, "TalleRia.InterActive.dat")) Then
            Log(SmIaErrorLevel.Normal, "found IA client in current assembly location")
            Return sPath
        End If
        Log(SmIaErrorLevel.Normal, "IA client not found in: " & sPath)
        Log(SmIaErrorLevel.Normal, "ManifestLookup EXIT")
        Return Nothing
    End Function

End Class
