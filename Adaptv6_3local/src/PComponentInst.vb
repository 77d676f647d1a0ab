''' <summary>
''' One named use of a component type together with its parameter values. Cost finds the first
''' parameter named exactly cost and converts its leading numeric text, returning 0 when there is
''' none. FindParamValue returns the first value whose parameter name matches exactly, or an empty
''' string.
''' </summary>
Public Class PComponentInst
    Public Name As String
    Public ComponentType As PComponent
    Public ParamList As New List(Of PParamInst)
    Public Sub New(ByVal compName As String, ByRef compType As PComponent)
        Name = compName
        ComponentType = compType
    End Sub
    Public Sub AddParam(ByRef pparam As PParamInst)
        ParamList.Add(pparam)
    End Sub
    Public Function Cost() As UInt32
        For Each param As PParamInst In ParamList
            If String.Equals(param._paramType._name, "cost") Then
                Return Val(param.ParamValue)
            End If
        Next
        Return 0
    End Function
    Public Function FindParamValue(ByVal paramName As String) As String
        For Each pInst As PParamInst In ParamList
            If pInst.ParamType._name.Equals(paramName) Then
                Return pInst.ParamValue
            End If
        Next
        Return ""
    End Function

End Class
