''' <summary>
''' Modeling Language as found in tinyCSL
''' </summary>
''' <remarks></remarks>
Public Class Contract

    Public _name As String
    Public _paramList As New List(Of PParam)
    Public _assumptions As New List(Of Rule)
    Public _guarantees As New List(Of Rule)
End Class


''' <summary>
''' Component adds nothing to Contract; Platform fills its name, parameters, assumptions and
''' guarantees.
''' </summary>
Public Class Component
    Inherits Contract

    Public Sub New()
        MyBase.New
    End Sub


End Class
