' Reads, creates, changes and deletes Word document properties through late binding, so containers
' and items are handled as plain Object. SmIaWordDocumentProperties looks up or adds an item in a
' container, and SmIaWordDocumentProperty reads, writes or deletes a single item obtained from
' there. Every call goes through Type.InvokeMember on the object's runtime type, which for a COM
' object dispatches by member name.
Imports System.Reflection
Imports Office = Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports TalleRia.InterActive.Editor

' Access to the document properties goes through late binding
<ComVisible(False)>
Public Class SmIaWordDocumentProperties
	Public Sub New()
		MyBase.New()
	End Sub


	''' <summary>Retrieves an item in the property container via late binding</summary>
	''' <param name="name">The name of the document property</param>
	''' <param name="docProps">The property container (may not be null)</param>
	''' <returns>The document property if the name is found. Throws an exception if the item cannot be found.</returns>
	Public Shared Function Item(ByVal name As String, ByVal docProps As Object) As Object
		' Item is invoked as a property getter with the name as its argument; because a
		' missing name throws, callers that only probe for a property must catch the
		' exception.
		Return docProps.GetType().InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, Nothing, docProps, New Object() {name})
	End Function

	''' <summary>Adds an item with a defined value to the item container.</summary>
	''' <param name="name">The name of the document property.</param>
	''' <param name="value">The value of the document property.</param>
	''' <param name="docProps">The property container for the document (may not be null).</param>
	''' <returns>The document property.</returns>
	Public Shared Function Add(ByVal name As String, ByVal value As String, ByVal docProps As Object) As Object
		' The arguments follow Add's order of name, LinkToContent, type and value, so every
		' property added here is a string stored in the document rather than linked to its
		' content.
		Dim argList As Object() = New Object() {name, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, value}
		Return docProps.GetType().InvokeMember("Add", System.Reflection.BindingFlags.InvokeMethod, Nothing, docProps, argList)
	End Function
End Class

' Access to a document property goes through late binding
<ComVisible(False)>
Public Class SmIaWordDocumentProperty
	Public Sub New()
		MyBase.New()
	End Sub


	''' <summary>The value of the document property.</summary>
	''' <param name="docProp">The document property item (may not be null).</param>
	Public Shared Property Value(ByVal docProp As Object) As String
		Get
			' A non-string value such as a number or date comes back through ToString, and so in
			' the current culture's format; a Nothing value throws at ToString.
			Return docProp.GetType().InvokeMember("Value", System.Reflection.BindingFlags.GetProperty, Nothing, docProp, New Object() {}).ToString()
		End Get
		Set(ByVal value As String)
			' The value is always passed as a String, whatever type the property was declared
			' with.
			docProp.GetType().InvokeMember("Value", System.Reflection.BindingFlags.SetProperty, Nothing, docProp, New Object() {value})
		End Set
	End Property


	''' <summary>Deletes the property.</summary>
	''' <param name="docProp">The document property (may not be null)</param>
	Public Shared Sub Delete(ByVal docProp As Object)
		' Passing Nothing as the argument array invokes Delete with no arguments.
		docProp.GetType().InvokeMember("Delete", System.Reflection.BindingFlags.InvokeMethod, Nothing, docProp, Nothing)
	End Sub
End Class
