''' <summary>
''' A parameter's name, data type text and an optional description.
''' </summary>
Public Class Param
    Public _name As String
    Public _description As String
    Public _dataType As String
    Public Sub New(ByVal paramName As String, ByVal dataType As String)
        _name = paramName
        _dataType = dataType
    End Sub
End Class
