''' <summary>
''' Pool of component instances that GCL name lookups search; List returns the live list, not a
''' copy.
''' </summary>
Public Class SharedCompInsts
    Public _componentInsts As New List(Of PComponentInst)
    Public Sub New()
    End Sub
    Public Sub Add(ByRef compinst As PComponentInst)
        _componentInsts.Add(compinst)
    End Sub
    Public Function Count() As UInt32
        Return _componentInsts.Count
    End Function
    Public Function List() As List(Of PComponentInst)
        Return _componentInsts
    End Function
End Class
