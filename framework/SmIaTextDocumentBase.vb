' Root of the document classes: the visualisation guard that the factory builds, and the shared
' conversions for the stored format strings and attribute keys.
Imports TalleRia.InterActive.Editor.TextInterface

Namespace TalleRia.InterActive.Editor.Internal

    Public MustInherit Class SmIaTextDocumentBase

        ''' <summary>The attribute whose value is the text of a jump point.</summary>
        Public Const JumpPointTextAttribute As String = "Text"

        Private m_oVisualisationGuard As VisualisationGuard

        Public MustOverride Function GetFactory() As Factory

        ''' <summary>Built by the factory on first use.</summary>
        Public ReadOnly Property VisualisationGuard() As VisualisationGuard
            Get
                If m_oVisualisationGuard Is Nothing Then
                    m_oVisualisationGuard = GetFactory().NewVisualisationGuard(DirectCast(Me, TextDocument))
                End If
                Return m_oVisualisationGuard
            End Get
        End Property

        Public Shared Function IsAttributeKey(ByVal key As String) As Boolean
            Return String.Equals(key, JumpPointTextAttribute, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Each character as four hex digits: "Ab" gives "00410062".</summary>
        Public Shared Function StringToHexString(ByVal text As String) As String
            If text Is Nothing Then Return String.Empty
            Dim sb As New System.Text.StringBuilder(text.Length * 4)
            For Each ch As Char In text
                sb.Append(AscW(ch).ToString("X4"))
            Next
            Return sb.ToString()
        End Function

        Public Shared Function HexStringToString(ByVal hex As String) As String
            If hex Is Nothing Then Return String.Empty
            Dim sb As New System.Text.StringBuilder(hex.Length \ 4)
            For i As Integer = 0 To hex.Length - 4 Step 4
                sb.Append(ChrW(Convert.ToInt32(hex.Substring(i, 4), 16)))
            Next
            Return sb.ToString()
        End Function
    End Class

End Namespace
