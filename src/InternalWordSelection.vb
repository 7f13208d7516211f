' Stores and restores the Word selection span for the dictation editor through the WordDocument
' wrapper. Store copies the live selection's start and end into a reused IaSelectionRange. Restore
' reselects that span without activating the window, and HasSelectionChanged compares it with the
' live selection. ForceSelectionChanged sets a flag that makes HasSelectionChanged report a change
' until the next Store or Restore clears it. HasSelectionChanged throws if Store has never run.
' Every overridden method logs entry through a SmIaWordDocumentLog that is disposed in Finally,
' and it traces and rethrows any exception.
Imports TalleRia.InterActive.Editor.TextInterface
Imports O = Microsoft.Office.Interop.Word
Imports TalleRia.InterActive.Internal

Public Class InternalWordSelection
	Inherits TextSelection

	Private m_bForceSelectionChanged As Boolean

	Private m_doc As WordDocument
	Public Sub New(ByVal doc As WordDocument)
		m_doc = doc
	End Sub

	Private m_oStoredSelectionRange As IaSelectionRange
	' \ref Store
	Public Overrides Sub Store()
		Dim cLog As New SmIaWordDocumentLog("InternalWordSelection", "Store")
		Try
			Me.m_bForceSelectionChanged = False
			' The range object is created once and then overwritten on each Store, so it
			' always holds the span from the latest call.
			If m_oStoredSelectionRange Is Nothing Then
				m_oStoredSelectionRange = New IaSelectionRange
			End If
			Me.m_oStoredSelectionRange.Start = Me.m_doc.SelectionRange.Start
			Me.m_oStoredSelectionRange.End = Me.m_doc.SelectionRange.End
			SmIaWordDocumentLog.Trace("InternalWordSelection", "Store", Me.m_oStoredSelectionRange.Start & ":" & Me.m_oStoredSelectionRange.End, SmIaErrorLevel.Normal)
		Catch e As Exception
			SmIaWordDocumentLog.Trace("InternalWordSelection", "Store", e.ToString, SmIaErrorLevel.Exception)
			Throw
		Finally
			cLog.Dispose()
		End Try
	End Sub

	' \ref Restore
	Public Overrides Sub Restore()
		Dim cLog As New SmIaWordDocumentLog("InternalWordSelection", "Restore")
		Try
			Me.m_bForceSelectionChanged = False
			If Me.m_oStoredSelectionRange Is Nothing Then
				Exit Sub
			End If
			' A collapsed span such as 12:12 is not reselected; only a real selection such as
			' 12:20 is restored.
			If Me.m_oStoredSelectionRange.Start <> Me.m_oStoredSelectionRange.End Then
				Dim rng As O.Range = m_doc.GetRange(Me.m_oStoredSelectionRange.Start, Me.m_oStoredSelectionRange.End)
				m_doc.SelectNoActivate(rng)
				SmIaWordDocumentLog.Trace("InternalWordSelection", "Restore", Me.m_oStoredSelectionRange.Start & ":" & Me.m_oStoredSelectionRange.End, SmIaErrorLevel.Normal)
			End If
		Catch e As Exception
			SmIaWordDocumentLog.Trace("InternalWordSelection", "Restore", e.ToString, SmIaErrorLevel.Exception)
			Throw
		Finally
			cLog.Dispose()
		End Try
	End Sub

	' \ref HasSelectionChanged 
	Public Overrides Function HasSelectionChanged() As Boolean
		Dim cLog As New SmIaWordDocumentLog("InternalWordSelection", "HasSelectionChanged")
		Try
			If Me.m_oStoredSelectionRange Is Nothing Then
				Throw New IaException("HasSelectionChanged has been called without first calling StoreSelection")
			End If
			If m_bForceSelectionChanged Then
				Return True
			Else
				Dim range As O.Range = m_doc.SelectionRange
				' A move of either endpoint counts as a change; for example, a stored span of
				' 10:15 against a live span of 10:18 returns True.
				Return ((Me.m_oStoredSelectionRange.Start <> range.Start) OrElse (Me.m_oStoredSelectionRange.End <> range.End))
			End If
		Catch e As Exception
			SmIaWordDocumentLog.Trace("InternalWordSelection", "HasSelectionChanged", e.ToString, SmIaErrorLevel.Exception)
			Throw
		Finally
			cLog.Dispose()
		End Try
	End Function

	Public Sub ForceSelectionChanged()
		m_bForceSelectionChanged = True
	End Sub

End Class
