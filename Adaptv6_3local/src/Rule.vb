''' <summary>
''' Holds a rule as one constraint string.
''' </summary>
Public Class Rule
    Public constraint As String = ""
    Public Sub New(ByVal constr As String)
        constraint = constr
    End Sub
End Class
