' A periodic check that walks the document's autotext and jump-point areas. For each autotext it
' lets the autotext decide whether it was edited and must lose its highlight. For each jump point
' that has changed, it cleans up the jump point's fields. It also supplies the highlight colour
' that WordAutotextArea reads when highlighting.
Imports TalleRia.InterActive.Editor.TextInterface
Imports TalleRia.InterActive.Editor.Internal
Imports TalleRia.InterActive.Internal

Public Class WordVisualisationGuard
    Inherits VisualisationGuard

#Region "Constructors"


    Public Sub New()
        ' Default colour index that WordAutotextArea.Highlight casts to a Word highlight
        ' colour.
        AutotextHighlightColor = Microsoft.Office.Interop.Word.WdColorIndex.wdGreen
    End Sub


#End Region

#Region "Properties"

    Private ReadOnly Property IaWordDocument() As WordDocument
        Get
            Return CType(Document, WordDocument)
        End Get
    End Property

    Public Overrides Property CheckWholeDocument() As Boolean
        Get
            Return checkDocument
        End Get
        Set(ByVal value As Boolean)
            checkDocument = value
        End Set
    End Property

    Private checkDocument As Boolean

#End Region

#Region "Methods"

    ''' <summary>
    ''' Processes all areas in which corrections are done.
    ''' </summary>
    Public Overrides Sub Check()
        ' A disabled guard returns immediately. While the document is changing the check is
        ' skipped, so Word is never queried in the middle of an edit.
        Try
            If Not Enabled Then
                Return
            End If

            ' The running flag is set before the changing test and is reset in Finally on
            ' every exit path.
            running = True
            If IaWordDocument.IsChanging Then
                Log(SmIaErrorLevel.VERBOSE, "CheckAutotexts (document is currently changing, so this check is skipped)")
                Return
            End If
            Log(SmIaErrorLevel.VERBOSE, "CheckAutotexts")

            Dim oArea As WordArea


            ' Process all autotexts and jump points
            For Each oArea In Document.GetAreas(AreaType.Autotext Or AreaType.SpeechRelatedAutotext Or AreaType.JumpPoint, False)
                If oArea.Type = AreaType.Autotext Or _
                   oArea.Type = AreaType.SpeechRelatedAutotext Then

                    Dim oAutoText As WordAutotextArea = CType(oArea, WordAutotextArea)
                    oAutoText.CheckHighlighting()

                ElseIf oArea.Type = AreaType.JumpPoint Then

                    Dim oJumpPoint As WordJumpPoint = CType(oArea, WordJumpPoint)
                    ' Only changed jump points are cleaned up.
                    If oJumpPoint.HasChanged Then
                        oJumpPoint.CleanupJPFields(True)
                    End If
                End If
            Next

            Log(SmIaErrorLevel.VERBOSE, "CheckAutotexts EXIT")
        Catch ex As Runtime.InteropServices.COMException
            ' Every COMException ends the check without being rethrown, but only this code is
            ' logged, as a modal dialog blocking access. Other exceptions are logged as
            ' warnings and rethrown.
            If ex.ErrorCode = &H8001010A Then
                Log(SmIaErrorLevel.Info, "A modal dialog is open - visguard cannot check document until dialog is closed.")
            End If
        Catch ex As Exception
            Log(SmIaErrorLevel.Warning, "An exception occurred in Check: " & ex.ToString())
            Throw
        Finally
            running = False
        End Try
    End Sub

    Private Sub Log(ByVal logLevel As SmIaErrorLevel, ByVal str As String)
        SmIaWordDocumentLog.Trace("SmIaWordDocument", "VisualisationGuard", str, logLevel)
    End Sub
#End Region

End Class
