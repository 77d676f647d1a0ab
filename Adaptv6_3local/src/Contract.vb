''' <summary>
''' Holds a name, parameter types, and assumption and guarantee rule lists.
''' </summary>
Public Class Contract
    Public _name As String
    Public _paramList As New List(Of PParam)
    Public _assumptions As New List(Of Rule)
    Public _guarantees As New List(Of Rule)
End Class
