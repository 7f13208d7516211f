' Indexes areas by bookmark name alongside the base list and table, and orders Word bookmarks. Add
' and Delete keep the name index in step with the base containers. GetSlave hands out collections
' with other filter options that share all three containers, so a change through one shows in
' every one. SortingBookmarkComparer puts a later end first, puts zero-length bookmarks first and
' breaks ties by name.
Imports System.Runtime.InteropServices.Marshal
Imports MsWord = Microsoft.Office.Interop.Word

Public Class WordAreaCollection
    Inherits AreaCollection

    Private m_oAreasByBookmarkName As Hashtable = New Hashtable

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Enumeration goes through WordAreaEnumerator with this collection's filter options, so a
    ''' slave enumerates only its filtered view.
    ''' </summary>
    Public Overrides Function GetEnumerator() As IEnumerator
        SmIaWordDocumentLog.MethodTrace("WordAreaCollection", "GetEnumerator")

        Dim oEnum As WordAreaEnumerator = New WordAreaEnumerator
        oEnum.Initialize(Me, Me.FilterOptions())
        Return oEnum
    End Function

    ''' <summary>
    ''' A new collection for the same document; it shares, not copies, the list, the table and
    ''' the name index.
    ''' </summary>
    Public Overrides Function GetSlave(ByVal options As AreaCollection.AreaFilterOptions) As AreaCollection
        SmIaWordDocumentLog.MethodTrace("WordAreaCollection", "GetSlave")

        Dim xRet As WordAreaCollection = CType(New WordFactory().NewAreaCollection(Me.Document), WordAreaCollection)
        xRet.FilterOptions = options

        xRet.areaList = Me.areaList
        xRet.areaTable = Me.areaTable
        xRet.m_oAreasByBookmarkName = m_oAreasByBookmarkName

        Return xRet
    End Function

    ''' <summary>
    ''' The base add runs first; Hashtable.Add then throws on a bookmark name already present,
    ''' when the base containers already hold the area.
    ''' </summary>
    Public Overrides Sub Add(ByVal area As Area)
        SmIaWordDocumentLog.MethodTrace("WordAreaCollection", "Add")

        Dim wordArea As WordArea = CType(area, WordArea)
        MyBase.Add(area)

        Me.m_oAreasByBookmarkName.Add(wordArea.BookmarkName, area)

    End Sub

    ''' <summary>
    ''' Clearing empties every slave too, since the containers are shared.
    ''' </summary>
    Public Sub Clear()
        SmIaWordDocumentLog.MethodTrace("WordAreaCollection", "Clear")

        areaTable.Clear()
        areaList.Clear()
        Me.m_oAreasByBookmarkName.Clear()
    End Sub

    Public Overrides Sub Delete(ByVal area As Area)
        SmIaWordDocumentLog.MethodTrace("WordAreaCollection", "Delete")

        Dim wordArea As WordArea = CType(area, WordArea)
        ' The key is the area's current bookmark name, so it must still equal the name the
        ' area had when it was added; Hashtable.Remove ignores a missing key.
        Me.m_oAreasByBookmarkName.Remove(wordArea.BookmarkName)
        MyBase.Delete(area)
    End Sub


    Public Function AreaByBookmarkName(ByVal sBookmarkName As String) As WordArea
        SmIaWordDocumentLog.MethodTrace("WordAreaCollection", "AreaByBookmarkName", sBookmarkName)

        ' Hashtable returns Nothing for an unknown name, so the result is Nothing and no
        ' exception is thrown.
        Return CType(Me.m_oAreasByBookmarkName.Item(sBookmarkName), WordArea)
    End Function

End Class


#Region "SortingBookmarkComparer"
'''****************************************************************************
'''<summary>
'''This class is used to sort the bookmarks in a word document so that
'''the have the same order as Word has. To do this, we compare them using Collection.Sort(IComparer)
'''it has to return 0 if x=y, <0 if x < y, and >0 if x > y
'''in Word, the bookmarks are ordered like this: start asc, end desc
'''(compare Word.Application.Bookmanks.Sort and SortType and _SortOrder enum)
'''But most importantly we cannot say that a bookmark is >0 or <0 than an other, as bookmarks
'''may intersect   o-----------co----------c o------c where first is <0 second, the latter is >0 first
'''and first is <0 third, but second is >0 third, only one holds true
'''So we have to reverse that sorting order that Word has to achieve that Word also retains this order when
'''it is assigned by us
'''</summary>
'''****************************************************************************
<System.Runtime.InteropServices.ComVisible(False)> Public Class SortingBookmarkComparer
    Implements IComparer

    '''****************************************************************************
    '''<summary>
    '''This function does the comparison. If start and end are equal,
    '''the bookmark names are compared. Otherwise a zero length bookmark
    '''comes before one that is not, and else the bookmark with the higher end is earlier.
    '''</summary>
    '''****************************************************************************
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim bm1 As MsWord.Bookmark = CType(x, MsWord.Bookmark)
        Dim bm2 As MsWord.Bookmark = CType(y, MsWord.Bookmark)
        Dim ret As Integer
        ' Equal spans are ordered by name, so identical spans still get a fixed order.
        If bm1.Start = bm2.Start AndAlso bm1.End = bm2.End Then
            'the Use of CompareTo will do a case-sensitive comparison
            ret = bm1.Name.CompareTo(bm2.Name)
        ElseIf bm1.Start = bm1.End AndAlso bm2.Start <> bm2.End Then
            ' A zero-length x sorts before a y that is not zero-length; two zero-length
            ' bookmarks fall through to the end comparison below.
            ret = -1
        ElseIf bm2.Start = bm2.End AndAlso bm1.Start <> bm1.End Then
            ret = 1
        Else
            ' Otherwise the later end sorts first and starts are ignored: x at 10-50 against y
            ' at 20-30 compares 30 with 50, a negative result, so x comes first.
            ret = bm2.End.CompareTo(bm1.End)
        End If
        Return ret
    End Function

End Class
#End Region
