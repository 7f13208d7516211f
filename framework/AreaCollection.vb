' The areas of a document, by list and by id, and filtered views of them that share the same
' containers. OptimizedRanges merges overlapping ranges and lists the gaps between them.
Imports TalleRia.InterActive.Editor.TextInterface

Namespace TalleRia.InterActive.Editor.Internal

    ''' <summary>
    ''' Keeps each area twice: areaList in the order of Add and areaTable by id. Add and Delete
    ''' change both, so a lookup by id and an enumeration over the list see the same areas.
    ''' </summary>
    Public MustInherit Class AreaCollection
        Implements IAreaCollection

        Protected Friend areaList As New ArrayList
        Protected Friend areaTable As New Hashtable
        Private m_oDocument As TextDocument
        ''' <summary>
        ''' The default view lets all area types through, with no restriction to the selection, no
        ''' expand direction, enclosing areas kept and no further options.
        ''' </summary>
        Private m_oFilterOptions As New AreaFilterOptions(AreaType.All, False, False, Direction.Undefined, False, Nothing)

        Public Overridable Sub Initialize(ByVal doc As TextDocument)
            m_oDocument = doc
        End Sub

        Public ReadOnly Property Document() As TextDocument
            Get
                Return m_oDocument
            End Get
        End Property

        Public Property FilterOptions() As AreaFilterOptions
            Get
                Return m_oFilterOptions
            End Get
            Set(ByVal value As AreaFilterOptions)
                m_oFilterOptions = value
            End Set
        End Property

        Public Overridable Sub Add(ByVal area As Area)
            areaList.Add(area)
            ' An area whose id is already present replaces the table entry but is appended to the
            ' list again, so the list then holds both areas and the table only the new one.
            areaTable(area.Id) = area
        End Sub

        Public Overridable Sub Delete(ByVal area As Area)
            ' ArrayList.Remove drops only the first matching entry and Hashtable.Remove ignores a
            ' missing key, so deleting an area that is not in the collection does nothing.
            areaList.Remove(area)
            areaTable.Remove(area.Id)
        End Sub

        ''' <summary>A view with other filter options over the same containers.</summary>
        Public MustOverride Function GetSlave(ByVal options As AreaFilterOptions) As AreaCollection

        ''' <summary>The areas that the filter options let through.</summary>
        Public MustOverride Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator

        Public Class AreaFilterOptions
            Private ReadOnly m_eAreaTypes As AreaType
            Private ReadOnly m_bRestrictToSelection As Boolean
            Private ReadOnly m_eExpandDirection As Direction
            Private ReadOnly m_bExcludeEnclosingAreas As Boolean
            Private ReadOnly m_oFurtherOptions As Object

            Public Sub New(ByVal areaTypes As AreaType, ByVal restrictToSelection As Boolean, ByVal sorted As Boolean, ByVal expandDirection As Direction, ByVal excludeEnclosingAreas As Boolean, ByVal furtherOptions As Object)
                m_eAreaTypes = areaTypes
                m_bRestrictToSelection = restrictToSelection
                m_eExpandDirection = expandDirection
                m_bExcludeEnclosingAreas = excludeEnclosingAreas
                m_oFurtherOptions = furtherOptions
            End Sub

            Public ReadOnly Property AreaTypes() As AreaType
                Get
                    Return m_eAreaTypes
                End Get
            End Property

            Public ReadOnly Property RestrictToSelection() As Boolean
                Get
                    Return m_bRestrictToSelection
                End Get
            End Property

            Public ReadOnly Property ExpandDirection() As Direction
                Get
                    Return m_eExpandDirection
                End Get
            End Property

            Public ReadOnly Property ExcludeEnclosingAreas() As Boolean
                Get
                    Return m_bExcludeEnclosingAreas
                End Get
            End Property

            ''' <summary>A further restriction that the derived collection reads, such as a range.</summary>
            Public ReadOnly Property FurtherOptions() As Object
                Get
                    Return m_oFurtherOptions
                End Get
            End Property
        End Class
    End Class

End Namespace

Namespace TalleRia.InterActive.Internal

    ''' <summary>Ranges kept sorted, overlapping or touching ones merged into one.</summary>
    Public Class OptimizedRanges
        Implements IEnumerable

        Public Class Range
            Public Start As Integer
            Public [End] As Integer

            Public Sub New(ByVal iStart As Integer, ByVal iEnd As Integer)
                Start = iStart
                [End] = iEnd
            End Sub
        End Class

        Private ReadOnly m_oRanges As New List(Of Range)

        ''' <summary>
        ''' Merges the new range with every stored range that overlaps or touches it, then inserts
        ''' the result in order of Start. With [0,5] and [10,15] stored, adding [4,11] leaves only
        ''' [0,15]; adding [5,8] to [0,5] gives [0,8], since touching counts.
        ''' </summary>
        Public Sub AddRange(ByVal iStart As Integer, ByVal iEnd As Integer)
            Dim oNew As New Range(iStart, iEnd)
            Dim i As Integer = 0
            While i < m_oRanges.Count
                Dim oOld As Range = m_oRanges(i)
                If oOld.Start <= oNew.End AndAlso oOld.End >= oNew.Start Then
                    oNew.Start = Math.Min(oNew.Start, oOld.Start)
                    oNew.End = Math.Max(oNew.End, oOld.End)
                    ' i is not advanced, because the next range moves into position i and must
                    ' still be compared with the grown range.
                    m_oRanges.RemoveAt(i)
                Else
                    i += 1
                End If
            End While
            i = 0
            ' Inserts before the first range that starts at or after the new one, which keeps the
            ' list sorted by Start.
            While i < m_oRanges.Count AndAlso m_oRanges(i).Start < oNew.Start
                i += 1
            End While
            m_oRanges.Insert(i, oNew)
        End Sub

        ''' <summary>The non-empty parts of iStart..iEnd that no range covers.</summary>
        Public Function GetWhiteSpaces(ByVal iStart As Integer, ByVal iEnd As Integer) As IEnumerable
            ' Walks the sorted ranges and collects each part between iPos and the next range's
            ' start. With [2,4] and [6,9] stored, iStart 0 and iEnd 10 give [0,2], [4,6] and
            ' [9,10]; with iStart not below iEnd the result is empty.
            Dim oGaps As New ArrayList
            Dim iPos As Integer = iStart
            For Each oRange As Range In m_oRanges
                ' Ranges are sorted by Start, so no range after this one can reach into
                ' iStart..iEnd.
                If oRange.Start >= iEnd Then Exit For
                If oRange.Start > iPos Then
                    oGaps.Add(New Range(iPos, oRange.Start))
                End If
                ' Math.Max keeps iPos from moving back when a range ends before iStart.
                iPos = Math.Max(iPos, oRange.End)
            Next
            If iPos < iEnd Then
                oGaps.Add(New Range(iPos, iEnd))
            End If
            Return oGaps
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Enumerates the live list, sorted by Start, with no two ranges overlapping or
            ' touching.
            Return m_oRanges.GetEnumerator()
        End Function
    End Class

End Namespace
