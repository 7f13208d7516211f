' Holds one hidden area: public id, visibility, start, end and bookmark fields, the range data
' passed at construction, and a list of child areas whose positions are relative to this area.
Friend Class HiddenArea

	Public m_id As Integer
	Public m_bVisible As Boolean
	Public m_iStart, m_iEnd As Integer
	Public m_sBookmarkName As String

	''' <summary>
	''' Sets only the id, bookmark and range data; m_iStart, m_iEnd and m_bVisible keep 0, 0 and
	''' False until a caller assigns them.
	''' </summary>
	Public Sub New(ByVal id As Integer, ByVal bmk As String, ByVal rangeData As RangeDataElement)
		m_id = id
		m_sBookmarkName = bmk
		m_oRangeData = rangeData
	End Sub

	''' <summary>
	''' Starts as an empty list, so ChildAreas is Nothing only if a caller assigns Nothing
	''' through the setter.
	''' </summary>
	Private m_oChildAreas As New ArrayList
	''' <summary> The Ranges of all ChildAreas are relative to their HiddenArea </summary>
	Public Property ChildAreas() As ArrayList
		Get
			Return Me.m_oChildAreas
		End Get
		Set(ByVal value As ArrayList)
			Me.m_oChildAreas = value
		End Set
	End Property

	Private m_oRangeData As RangeDataElement
	Public ReadOnly Property RangeData() As RangeDataElement
		Get
			Return Me.m_oRangeData
		End Get
	End Property

End Class
