' Holds a selection as a start and end pair with plain get and set properties. Both values begin
' at -1, the same value GetSelection reports when the cursor lies outside the area. The setters
' store values without checks, so callers must keep Start no greater than End themselves.
''' <summary>
''' Virtual implementation for IDictationArea.Selection() 
''' </summary>
Public Class IaSelectionRange
    ''' <summary>
    ''' Initializes the IaSelectionRange.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Returns the begin of the selection.
    ''' </summary>
    Public Property Start() As Integer
        Get
            Return m_iStart
        End Get
        Set
            m_iStart = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the end of the selection.
    ''' </summary>
    Public Property [End]() As Integer
        Get
            Return m_iEnd
        End Get
        Set
            m_iEnd = Value
        End Set
    End Property
    ''' <summary>
    ''' Class member for <see cref="Start"/>.
    ''' </summary>
    Private m_iStart As Integer = -1
    ''' <summary>
    ''' Class member for <see cref="End"/>.
    ''' </summary>
    Private m_iEnd As Integer = -1
End Class
