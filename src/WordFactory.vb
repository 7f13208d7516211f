' Word-specific factory that builds the editor's areas, area collections and visualisation guards.
' Each object is created with its parameterless constructor and then bound to the given document
' by Initialize before it is returned. Every method logs its arguments on entry and traces and
' rethrows any exception.
Imports TalleRia.InterActive.Editor.TextInterface
Imports TalleRia.InterActive.Editor
Imports TalleRia.InterActive.Internal

<Serializable()> _
Friend Class WordFactory
	Inherits Factory

	Public Overrides Function NewArea(ByVal id As Integer, ByVal type As AreaType, ByVal doc As TextDocument, ByVal info As Object) As Area
		' ToString("G") logs the enum member's name rather than its number.
		Dim cLog As New SmIaWordDocumentLog("WordFactory", "NewArea", id, type.ToString("G"))
		Try
			Dim oArea As WordArea
			' Maps each AreaType to a Word area class; both autotext types share
			' WordAutotextArea and differ only in the SpeechRelated flag, which is set before
			' Initialize runs.
			Select Case type
				Case AreaType.Dictation
					oArea = New WordDictationArea
				Case AreaType.JumpPoint
					oArea = New WordJumpPoint
				Case AreaType.SpeechRelatedAutotext
					oArea = New WordAutotextArea
					DirectCast(oArea, WordAutotextArea).SpeechRelated = True
				Case AreaType.Autotext ' plain autotext
					oArea = New WordAutotextArea
					DirectCast(oArea, WordAutotextArea).SpeechRelated = False
				Case AreaType.BitmapArea
					oArea = New WordBitmapArea
				Case AreaType.HybridArea
					oArea = New WordHybridArea
				' Any other AreaType throws an IaException naming the type and this factory's
				' runtime type; the Catch below traces it and rethrows.
				Case Else
					Throw New IaException("AreaType " & type.ToString & " not supported by " & MyBase.GetType.ToString)
			End Select
			oArea.Initialize(doc, id, info)
			Return oArea
		Catch e As Exception
			SmIaWordDocumentLog.Trace("WordFactory", "NewArea", e.ToString, SmIaErrorLevel.Exception)
			Throw
		Finally
			cLog.Dispose()
		End Try
	End Function

	Public Overrides Function NewAreaCollection(ByVal doc As TextDocument) As AreaCollection
		Dim cLog As New SmIaWordDocumentLog("WordFactory", "NewAreaCollection", doc)
		Try
			Dim ac As New WordAreaCollection
			ac.Initialize(doc)
			Return ac
		Catch e As Exception
			SmIaWordDocumentLog.Trace("WordFactory", "NewAreaCollection", e.ToString, SmIaErrorLevel.Exception)
			Throw
		Finally
			cLog.Dispose()
		End Try
	End Function

	Public Overrides Function NewVisualisationGuard(ByVal doc As TextDocument) As VisualisationGuard
		Dim cLog As New SmIaWordDocumentLog("WordFactory", "NewVisualisationGuard", doc)
		Try
			Dim vg As New WordVisualisationGuard
			vg.Initialize(doc)
			Return vg
		Catch e As Exception
			SmIaWordDocumentLog.Trace("WordFactory", "NewVisualisationGuard", e.ToString, SmIaErrorLevel.Exception)
			Throw
		Finally
			cLog.Dispose()
		End Try
	End Function

End Class
