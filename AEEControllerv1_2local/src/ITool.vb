''' <summary>
''' The conversion tool: holds the component types that PComponent and SystemSpec look up by name.
''' </summary>
Public Class ITool
    Public _components As New List(Of PComponent)

    ''' <summary>
    ''' Returns the first type whose name matches ignoring case, or Nothing.
    ''' </summary>
    Public Function FindComponentType(ByVal compName As String) As PComponent
        For Each pcomp As PComponent In _components
            If (String.Compare(compName, pcomp._name, True) = 0) Then
                Return pcomp
            End If
        Next
        Return Nothing
    End Function

    Public Function FindPParamTypeByName(ByRef compi As PComponentInst, ByVal pname As String) As PParam
        Dim ithComp As PComponent = compi.ComponentType
        For Each param As PParam In ithComp._paramList
            If (String.Compare(param._name, pname, True) = 0) Then
                Return param
            End If
        Next
        Return Nothing
    End Function
End Class
