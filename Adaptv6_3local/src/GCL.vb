''' <summary>
''' Resolves a generator, a connection and a load by exact, case-sensitive name in the
''' architecture's shared instance pool. When several instances share a name, the last one wins; a
''' name with no match leaves its field Nothing.
''' </summary>
Public Class GCL
    Public _generator As PComponentInst = Nothing
    Public _connection As PComponentInst = Nothing
    Public _load As PComponentInst = Nothing
    Public Sub New(ByRef arch As Architecture, ByVal gen As String, ByVal conn As String, ByVal ld As String)
        For Each compInst As PComponentInst In arch._componentInsts._componentInsts
            If (String.Equals(compInst.Name, gen)) Then
                _generator = compInst
            End If
            If (String.Equals(conn, compInst.Name)) Then
                _connection = compInst
            End If
            If (String.Equals(ld, compInst.Name)) Then
                _load = compInst
            End If
        Next
    End Sub
End Class
