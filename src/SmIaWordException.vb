' Exception type for Word library errors; its constructors pass an integer, a message, or both
' straight through to IaException.
''' <summary> Can be thrown in case of an error in the Word library </summary>
<Runtime.InteropServices.ComVisible(False)> _
Public Class SmIaWordException
	Inherits TalleRia.InterActive.Internal.IaException

	Public Sub New(ByVal i As Integer)
		MyBase.New(i)
	End Sub

	Public Sub New(ByVal s As String)
		MyBase.New(s)
	End Sub

	Public Sub New(ByVal i As Integer, ByVal s As String)
		MyBase.New(i, s)
	End Sub

End Class
