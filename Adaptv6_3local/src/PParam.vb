''' <summary>
''' Parameter type, built exactly like Param from a name and a data type.
''' </summary>
Public Class PParam
    Inherits Param
    Public Sub New(ByVal paramName As String, ByVal dataType As String)
        MyBase.new(paramName, dataType)
    End Sub
End Class
