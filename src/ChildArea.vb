' Immutable record of one child area, holding its id, bookmark name, visibility flag, start
' position and length; the constructor sets every field once, and the getters expose all of them
' except the visibility flag.
Friend Class ChildArea

	Public ReadOnly Property Id() As Integer
		Get
			Return m_id
		End Get
	End Property

	Public ReadOnly Property Length() As Integer
		Get
			Return m_iLength
		End Get
	End Property

	''' <summary>
	''' Measured from the start of the enclosing hidden area, as HiddenArea.ChildAreas states,
	''' not from the start of the document.
	''' </summary>
	Public ReadOnly Property RelativeStartPosition() As Integer
		Get
			Return m_iRelativeStartPosition
		End Get
	End Property

	Public ReadOnly Property BookmarkName() As String
		Get
			Return m_sBookmarkName
		End Get
	End Property

	Private m_id As Integer
	Private m_bVisible As Boolean
	Private m_iRelativeStartPosition As Integer
	Private m_iLength As Integer
	Private m_sBookmarkName As String

	''' <summary>
	''' The argument order is id, bookmark, visibility, start, length, which is not the order in
	''' which the fields are declared.
	''' </summary>
	Public Sub New(ByVal id As Integer, ByVal bmk As String, ByVal visible As Boolean, ByVal startpos As Integer, ByVal length As Integer)
		m_id = id
		m_bVisible = visible
		m_iRelativeStartPosition = startpos
		m_iLength = length
		m_sBookmarkName = bmk
	End Sub

End Class
