' Word area class for hybrid areas. It reports AreaType.HybridArea, inherits all other behaviour
' from WordArea, and its private Log tags each entry with the area's bookmark name.
Imports TalleRia.InterActive.Editor.TextInterface
Imports TalleRia.InterActive.Internal
Imports W = Microsoft.Office.Interop.Word

Public Class WordHybridArea
	Inherits WordArea
	Implements IHybridArea

	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' WordFactory creates this class for AreaType.HybridArea, which matches the value returned
	''' here.
	''' </summary>
	Public Overrides ReadOnly Property Type() As TalleRia.InterActive.Editor.TextInterface.AreaType
		Get
			Return AreaType.HybridArea
		End Get
	End Property

	Private Sub Log(ByVal enLogLevel As SmIaErrorLevel, ByVal str As String)
		SmIaWordDocumentLog.Trace("SmIaWordDocument", "WordHybridArea(" & Me.BookmarkName & ")", str, enLogLevel)
	End Sub

End Class
