' Stands in for Office, the host of Word that no machine here has: custom document
' properties, which the library reaches late-bound, and the COM add-ins of the application.
Namespace Microsoft.Office.Core

    Public Enum MsoDocProperties
        msoPropertyTypeString = 4
    End Enum

    Public Class DocumentProperty
        Private ReadOnly m_owner As DocumentProperties

        Friend Sub New(ByVal owner As DocumentProperties, ByVal name As String, ByVal value As Object)
            m_owner = owner
            Me.Name = name
            Me.Value = value
        End Sub

        Public ReadOnly Property Name As String
        Public Property Value As Object

        Public Sub Delete()
            m_owner.List.Remove(Me)
        End Sub
    End Class

    Public Class DocumentProperties
        Friend ReadOnly List As New List(Of DocumentProperty)

        Private Function Find(ByVal name As String) As DocumentProperty
            Return List.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ' A name that the document does not have throws.
        Default Public ReadOnly Property Item(ByVal Index As Object) As DocumentProperty
            Get
                Dim p As DocumentProperty = Find(CStr(Index))
                If p Is Nothing Then Throw New ArgumentException("Invalid procedure call or argument: " & CStr(Index))
                Return p
            End Get
        End Property

        ' A name that is taken already throws.
        Public Function Add(ByVal Name As String, ByVal LinkToContent As Boolean, ByVal Type As MsoDocProperties, ByVal Value As Object) As DocumentProperty
            If Find(Name) IsNot Nothing Then Throw New ArgumentException("The property already exists: " & Name)
            Dim p As New DocumentProperty(Me, Name, Value)
            List.Add(p)
            Return p
        End Function
    End Class

    Public Class COMAddIn
        Friend Sub New(ByVal obj As Object)
            Me.Object = obj
        End Sub

        Public Property Connect As Boolean
        Public ReadOnly Property [Object] As Object
    End Class

    ' The add-ins are the program's classes: an add-in is found by the ProgId or full name
    ' of a class that CreateObject can make, and made once.
    Public Class COMAddIns
        Private ReadOnly m_made As New Dictionary(Of String, COMAddIn)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal Index As Object) As COMAddIn
            Get
                Dim name As String = CStr(Index)
                Dim a As COMAddIn = Nothing
                If Not m_made.TryGetValue(name, a) Then
                    Dim obj As Object
                    Try
                        obj = CreateObject(name)
                    Catch ex As Exception
                        Throw New System.Runtime.InteropServices.COMException("No add-in answers to " & name, ex)
                    End Try
                    a = New COMAddIn(obj)
                    m_made(name) = a
                End If
                Return a
            End Get
        End Property

        ' Word would read the registered add-ins again; the program's classes do not change.
        Public Sub Update()
        End Sub
    End Class

End Namespace
