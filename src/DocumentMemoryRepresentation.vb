''' <summary>
''' The documents memory representation.
''' </summary>
<Serializable()> _
Public Class DocumentMemoryRepresentation
    ''' <summary>
    ''' The version of this DocumentMemoryRepresentation class.
    ''' </summary>
    Public Version As Integer = 1

    ''' <summary>
    ''' The text of the document.
    ''' </summary>
    Public DataElements() As RangeDataElement

    ''' <summary>
    ''' The attributes of the areas.
    ''' </summary>
    Public AreaAttributes() As AreaAttribute
End Class
