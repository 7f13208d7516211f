' Logging wrapper that fixes the module name "Editor.WordDoc" for every entry written through the
' TextDocumentLog base. An instance created at the start of a method and disposed in Finally
' brackets that call.
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Public Class SmIaWordDocumentLog
	Inherits TextDocumentLog

	Private Shared ms_sModuleName As String = "Editor.WordDoc"

	Public Sub New(ByVal className As String, ByVal method As String, ByVal ParamArray paramList() As Object)
		MyBase.New(ms_sModuleName, className, method, paramList)
	End Sub

	''' <summary>
	''' Shadows hides the base members of the same name, so calls made through this class always
	''' pass the fixed module name.
	''' </summary>
	Friend Shared Shadows Sub MethodTrace(ByVal className As String, ByVal method As String, ByVal ParamArray paramList() As Object)
		TextDocumentLog.MethodTrace(ms_sModuleName, className, method, paramList)
	End Sub

	Friend Shared Shadows Sub Trace(ByVal className As String, ByVal method As String, ByVal text As String, ByVal level As SmIaErrorLevel)
		TextDocumentLog.Trace(ms_sModuleName, method, text, level)
	End Sub
End Class
